Imports System.Data.Common
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Lifetime
Imports SytaVan.CLN__STD

Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Turns the document currently loaded in dsShared into a new, unsaved document with the given
    ''' type, year, series, number, account and Bolla/Fattura type. It does this by rewriting the
    ''' loaded header and rows in memory. Every validation failure raises a remote event with a
    ''' translated message and returns False. True means the dataset now holds the new document: all
    ''' changes are accepted, the flags mark it as new, and the lock on the source document has been
    ''' removed.
    ''' </summary>
    Public Overridable Function DuplicaDoc(ByVal strNewTipork As String, ByVal nNewAnno As Integer, ByVal strNewSerie As String, ByVal lNewNumord As Integer, ByVal lNewConto As Integer, ByVal nNewTipobf As Integer) As Boolean
        Dim dttAnagra As New DataTable
        Dim dttTemp As New DataTable
        Dim bChangedConto As Boolean = False
        Dim strMess As String = ""
        Dim nIdx As Integer
        Dim bDiversiSoloSogg As Boolean = False
        ' The source key (type, year, series, number) is captured here before any rewrite. The
        ' later attachment duplication still needs the origin document after CambiaNumdoc has
        ' overwritten these header fields.
        Dim strTipork As String = dttET.Rows(0)("et_tipork").ToString
        Dim nAnno As Integer = NTSCInt(dttET.Rows(0)("et_anno"))
        Dim strSerie As String = dttET.Rows(0)("et_serie").ToString
        Dim lNumord As Integer = NTSCInt(dttET.Rows(0)("et_numdoc"))

        ' These hold the rows selected for removal by the optional R/# to H filters, and their
        ' CORPOTC detail rows.
        Dim rrDelRow() As DataRow = Nothing
        Dim rrDelRowDettaglio() As DataRow = Nothing
        Dim nRigDelRow As Integer = 0
        Dim nRigDelRowDettaglio As Integer = 0
        Dim strTiporkOrig As String = ""

        Try

            ' Loads the configuration blocks for the target type into dttAccconf before anything
            ' else is changed.
            oCleComm.AccconfGetBlocchi(strDittaCorrente, strNewTipork, dttAccconf)

            strTiporkOrig = NTSCStr(dttET.Rows(0)("et_tipork"))

            If dttET.Rows(0)("et_tipork").ToString = strNewTipork Then
                'almeno sulla testata per ora, ok
            ElseIf (dttET.Rows(0)("et_tipork").ToString = "Q" And (strNewTipork = "R" Or strNewTipork = "O" Or strNewTipork = "#")) Then
                'almeno sulla testata per ora, ok
            ElseIf ((dttET.Rows(0)("et_tipork").ToString = "R" Or dttET.Rows(0)("et_tipork").ToString = "#") And (strNewTipork = "O" Or strNewTipork = "H")) Then
                'almeno sulla testata per ora, ok
            Else
                ' Only three kinds of conversion get past the previous branches: same type to same
                ' type; Q to R, O or #; and R or # to O or H. Any other pair is rejected here
                ' before any state is touched.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128573002731562500, "ATTENZIONE: sono consentite solo le seguenti duplicazioni: " & vbCrLf & "Nuovo documento dello stesso tipo del documento di origine" & vbCrLf & "Da 'preventivo' solo 'Impegno cliente', 'Ordine fornitore', 'Impegno di commessa'" & vbCrLf & "DA 'Impegno cliente' o 'Impegno di commessa' solo 'Ordine fornitore', 'Ordine di produzione'")))
                Return False
            End If

            ' VB evaluates And before Or, so this reads as (Q to O) or (R/# to O or H). In those
            ' conversions, prices and commissions are later recalculated as if the account had
            ' changed, even when lNewConto equals the old account.
            If dttET.Rows(0)("et_tipork").ToString = "Q" And strNewTipork = "O" Or _
               (dttET.Rows(0)("et_tipork").ToString = "R" Or dttET.Rows(0)("et_tipork").ToString = "#") And (strNewTipork = "O" Or strNewTipork = "H") Then
                bChangedConto = True
            End If

            'Inizio altri controlli
            If dttET.Rows(0)("et_tipork").ToString = strNewTipork Or _
               dttET.Rows(0)("et_tipork").ToString = "Q" And strNewTipork <> "O" Or _
               (dttET.Rows(0)("et_tipork").ToString = "R" Or dttET.Rows(0)("et_tipork").ToString = "#") And strNewTipork <> "O" Or _
               (dttET.Rows(0)("et_tipork").ToString = "R" Or dttET.Rows(0)("et_tipork").ToString = "#") And strNewTipork <> "H" Then

                If lNewConto = 0 Then
                    lNewConto = NTSCInt(dttET.Rows(0)("et_conto"))
                End If

                If nNewTipobf = 0 Then
                    nNewTipobf = NTSCInt(dttET.Rows(0)("et_tipobf"))
                End If
            End If

            ' A zero account is still possible here, either from Q to O or from a source header
            ' whose et_conto is 0. It is rejected before any lookup.
            If lNewConto = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128602612713906250, "Indicare un conto cliente/fornitore valido")))
                Return False
            Else
                'verifico esistenza conto
                oCldGsor.ValCodiceDb(lNewConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dttAnagra, "", "", "")
                ' The ANAGRA lookup fills dttAnagra; an empty result means the account code does
                ' not exist.
                If dttAnagra.Rows.Count = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128605156510156250, "Codice conto |" & lNewConto.ToString & "| inesistente")))
                    Return False
                End If

                'non deve essere sottoconto
                If dttAnagra.Rows(0)("an_tipo").ToString = "S" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128602613721562500, "Il conto non può far parte dei sottoconti")))
                    Return False
                End If
                ' dttAnagra is reused for several unrelated lookups below, so it is cleared after
                ' each use to avoid reading stale rows.
                dttAnagra.Clear()
            End If

            If nNewTipobf = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128602614980781250, "Il tipo Bolla/Fattura per il nuovo documento deve essere diverso da 0")))
                Return False
            End If


            If strNewTipork = "H" AndAlso dttET.Rows(0)("et_tipork").ToString <> "H" Then
                ' Converting into H from another type requires the Bolla/Fattura type to exist in
                ' TABTPBF. If the lookup returns False, the method stops without a message of its
                ' own.
                If oCldGsor.ValCodiceDb(nNewTipobf.ToString, strDittaCorrente, "TABTPBF", "N", "", dttAnagra, "", "", "") = False Then
                    Return False
                End If

                ' For an H document, the Bolla/Fattura type must define a commitments warehouse
                ' (tb_tmagimp); zero is rejected.
                If NTSCInt(dttAnagra.Rows(0)("tb_tmagimp")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130748776195522794, "Il tipo Bolla/Fattura per il nuovo documento ha il 'Magazzino impegni' non impostato.")))

                    Return False
                End If

                dttAnagra.Clear()

            End If


            If lNewNumord <= 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128602615352968750, "Il numero per il nuovo documento deve essere maggiore di 0")))
                Return False
            End If


            ' A quote whose et_flevas is "S" may only be duplicated as another quote, never
            ' converted into an order or commitment.
            If dttET.Rows(0)("et_tipork").ToString = "Q" And strNewTipork <> "Q" And dttET.Rows(0)("et_flevas").ToString = "S" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128605129006718750, "Preventivo già evaso; impossibile utilizzarlo per creare un ordine o un impegno.")))
                Return False
            End If

            ' The target key must be free, otherwise saving would collide with an existing
            ' document.
            If oCldGsor.EsisteOrdine(strDittaCorrente, strNewTipork, nNewAnno, strNewSerie, lNewNumord) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128602616075000000, "Documento da creare già esistente")))
                Return False
            End If

            'valorizzo i riferimenti al preventivo che sono usati NTSDocumentEvasi
            'in NTSPagDocumEvasi che viene aperto da GSOR_Modi_Dati_Supplementari nella maschera di
            'inserimento dei dati supplementari e usato per leggere i documenti collegati fra di loro
            'tramite testata (es: se da un preventivo creo un impegno cliente, al suo interno di devono
            'leggere tutti gli impegni nati da questo preventivo)
            If dttET.Rows(0)("et_tipork").ToString = "Q" And Not strNewTipork = "Q" Then
                ' These fields remember which quote the new document comes from. Other code uses
                ' them to find documents linked through their header.
                bNuovoDaPrev = True
                strTipoPrev = "Q"
                nAnnoPrev = NTSCInt(dttET.Rows(0)("et_anno"))
                strSeriePrev = NTSCStr(dttET.Rows(0)("et_serie"))
                lNumPrev = NTSCInt(dttET.Rows(0)("et_numdoc"))
            End If

            ' From here on, the in-memory document is treated as new with a modified header.
            ' bInDuplicadoc tells other members that a duplication is running; it is reset both on
            ' normal exit and in Finally, so an early Return or an exception cannot leave it set.
            bNew = True
            bHasChangesET = True
            bInDuplicadoc = True
            strInDuplicadocTiporkOrig = strTipork

            'Tolgo il lock sul documento di origine
            DocumentLockRemove()

            ' For R to H, R to O and Q to O, the document date is never replaced. Every other
            ' conversion, including # to H, may take today's date if the company option allows it.
            If (strTipork = "R" And strNewTipork = "H" Or _
                 strTipork = "R" And strNewTipork = "O" Or _
                 strTipork = "Q" And strNewTipork = "O") Then
                'Non deve modificare la data alla destinaione iC IO e OF
            Else

                ' The business setting UsaDataOdiernaSuDuplica defaults to "0". Only a true value
                ' replaces et_datdoc, and ToShortDateString drops the time part, so the date is
                ' today at midnight.
                If CBool(oCldGsor.GetSettingBusDitt(strDittaCorrente, _
                                     "BSORGSOR", "OPZIONI", ".", _
                                     "UsaDataOdiernaSuDuplica", "0", _
                                     " ", "0")) Then
                    dsShared.Tables("TESTA").Rows(0)("et_datdoc") = _
                        NTSCDate(System.DateTime.Now.ToShortDateString)
                End If

            End If

            'caso in cui viene duplicato il documento senza variare il numero documento
            'occorre solo impostare di nuovo accessori, flag evr, campi param e righe non evase
            If dttET.Rows(0)("et_tipork").ToString = strNewTipork Then

                ' Same-type branch: the rows keep their content. Only the key is renumbered and
                ' the evasion state reset; then all changes are accepted so the rewritten data
                ' becomes the baseline of the new document.
                Me.CambiaNumdoc(dsShared, lNewNumord, strNewSerie, nNewAnno, False)
                dttET.Rows(0)("et_flevas") = "N"

                ApriOrdineSvuotaEvasoPrenotatoPmOfa(dsShared, strNewTipork)

                dsShared.AcceptChanges()

            Else

                ' When leaving type H, the H-only tables (commitments, activities, resource
                ' assignments and, with bModTCO, commitment details) are emptied so they do not
                ' travel into the new document.
                If dsShared.Tables("TESTA").Rows(0)("et_tipork").ToString = "H" And strNewTipork <> "H" Then

                    dsShared.Tables("CORPOIMP").Clear()
                    If bModTCO Then dsShared.Tables("CORPOIMPTC").Clear()
                    dsShared.Tables("ATTIVIT").Clear()
                    dsShared.Tables("ASSRIS").Clear()

                End If

                ' Accepting here makes the later Delete calls remove rows for good at the next
                ' AcceptChanges, instead of leaving them in the Deleted state.
                dsShared.AcceptChanges()

                If (dsShared.Tables("TESTA").Rows(0)("et_tipork").ToString = "R" Or _
                    dsShared.Tables("TESTA").Rows(0)("et_tipork").ToString = "#") And strNewTipork = "H" Then

                    If bDuplicaR2HEreditaRifImpCli Then

                        ' At this point the header still carries the source key, because
                        ' CambiaNumdoc runs only later. So et_annpar, et_alfpar and et_numpar
                        ' point back to the originating R or # document.
                        dsShared.Tables("TESTA").Rows(0)("et_annpar") = dsShared.Tables("TESTA").Rows(0)("et_anno")
                        dsShared.Tables("TESTA").Rows(0)("et_alfpar") = dsShared.Tables("TESTA").Rows(0)("et_serie")
                        dsShared.Tables("TESTA").Rows(0)("et_numpar") = dsShared.Tables("TESTA").Rows(0)("et_numdoc")

                    Else
                        dsShared.Tables("TESTA").Rows(0)("et_annpar") = 0
                        dsShared.Tables("TESTA").Rows(0)("et_alfpar") = " "
                        dsShared.Tables("TESTA").Rows(0)("et_numpar") = 0
                    End If

                    If bDuplicaR2HRagSocSuRiferim Then

                        oCldGsor.ValCodiceDb(NTSCInt(dsShared.Tables("TESTA").Rows(0)("et_conto")).ToString, strDittaCorrente, "ANAGRA", "N", "", dttAnagra, "", "", "")

                        ' The reference becomes the first and second description of the account
                        ' joined by a space, trimmed and cut to 50 characters. For example, "ALFA"
                        ' and "" give "ALFA", and "ALFA" and "BETA" give "ALFA BETA".
                        dsShared.Tables("TESTA").Rows(0)("et_riferim") = Left(Trim(NTSCStr(dttAnagra.Rows(0)("an_descr1")) & " " & NTSCStr(dttAnagra.Rows(0)("an_descr2"))), 50)

                        dttAnagra.Clear()

                    End If

                End If

                ' The register for the target type is read before et_tipork and the numbering are
                ' changed to the new values.
                LeggiRegistroDoc(strNewTipork)

                dsShared.Tables("TESTA").Rows(0)("et_tipork") = strNewTipork

                'ho messo strNewSerie e nNewAnno (03/07/2007)
                Me.CambiaNumdoc(dsShared, lNewNumord, strNewSerie, nNewAnno, False)

                ' bDocEmesso is true only for the target types R, Q, Y, X, V and #, and false for
                ' all others (for example O and H).
                Select Case strNewTipork
                    Case "R", "Q", "Y", "X", "V", "#"
                        bDocEmesso = True
                    Case Else
                        bDocEmesso = False
                End Select

                ' dttTemp keeps the new account's ANAGRA row for the rest of the method; the
                ' article description reload below reads its an_codling.
                oCldGsor.ValCodiceDb(NTSCStr(lNewConto), strDittaCorrente, "ANAGRA", "N", "", dttTemp, "", "", "")

                If NTSCInt(dsShared.Tables("TESTA").Rows(0)("et_conto")) <> lNewConto Then

                    oCldGsor.ValCodiceDb(NTSCStr(dsShared.Tables("TESTA").Rows(0)("et_conto")), strDittaCorrente, "ANAGRA", "N", "", dttAnagra, "", "", "")

                    ' bDiversiSoloSogg is set only when both accounts exist and their an_codling
                    ' values differ. A missing account on either side leaves it False, and that
                    ' skips the description reload.
                    If dttTemp.Rows.Count <> 0 And dttAnagra.Rows.Count <> 0 Then
                        If NTSCInt(dttTemp.Rows(0).Item("an_codling")) <> NTSCInt(dttAnagra.Rows(0).Item("an_codling")) Then
                            bDiversiSoloSogg = True
                        End If
                    End If

                    dsShared.Tables("TESTA").Rows(0)("et_conto") = lNewConto
                    bChangedConto = True

                End If

                If NTSCInt(dsShared.Tables("TESTA").Rows(0)("et_tipobf")) <> nNewTipobf Then
                    dsShared.Tables("TESTA").Rows(0)("et_tipobf") = nNewTipobf
                End If

                ' Confirmed, released and open flags start at "N" on the new header; the row flags
                ' are reset in the loop below.
                dsShared.Tables("TESTA").Rows(0)("et_confermato") = "N"
                dsShared.Tables("TESTA").Rows(0)("et_rilasciato") = "N"
                dsShared.Tables("TESTA").Rows(0)("et_aperto") = "N"

                ' These calls run the same handlers used when the user edits et_controp and
                ' et_codese, passing the current value as the proposed one, so that their side
                ' effects are reapplied to the rewritten header. Q to R skips them and keeps the
                ' quote's values.
                If Not (strNewTipork = "R" And strTipork = "Q") Then
                    BeforeColUpdate_TESTA_et_controp(dsShared.Tables("TESTA"), _
                        New DataColumnChangeEventArgs(dsShared.Tables("TESTA").Rows(0), _
                        dsShared.Tables("TESTA").Columns("et_controp"), _
                        (dsShared.Tables("TESTA").Rows(0).Item("et_controp"))))

                    BeforeColUpdate_TESTA_et_codese(dsShared.Tables("TESTA"), _
                        New DataColumnChangeEventArgs(dsShared.Tables("TESTA").Rows(0), _
                        dsShared.Tables("TESTA").Columns("et_codese"), _
                        (dsShared.Tables("TESTA").Rows(0).Item("et_codese"))))
                End If

                BeforeColUpdate_TESTA_et_listino(dsShared.Tables("TESTA"), _
                        New DataColumnChangeEventArgs(dsShared.Tables("TESTA").Rows(0), _
                        dsShared.Tables("TESTA").Columns("et_listino"), _
                        (dsShared.Tables("TESTA").Rows(0).Item("et_listino"))))

                ' Only H documents keep a commitments warehouse. For any other target it is forced
                ' to 0, so bTerzista is then computed on warehouse 0.
                If NTSCInt(dsShared.Tables("TESTA").Rows(0).Item("et_magimp")) <> 0 And strNewTipork <> "H" Then
                    dsShared.Tables("TESTA").Rows(0).Item("et_magimp") = 0
                End If

                bTerzista = False
                bTerzista = oCleComm.IsTerzista(strDittaCorrente, NTSCInt(dsShared.Tables("TESTA").Rows(0).Item("et_magimp")))

                ' Each row gets the same reset flags as the header. If bRiportaCommDaTestataDupl
                ' is set, each row also takes its job code from the header.
                For Each rRow As DataRow In dsShared.Tables("CORPO").Rows
                    rRow.Item("ec_confermato") = "N"
                    rRow.Item("ec_rilasciato") = "N"
                    rRow.Item("ec_aperto") = "N"

                    If bRiportaCommDaTestataDupl Then
                        rRow.Item("ec_commeca") = dttET.Rows(0).Item("et_commeca")
                        rRow.Item("ec_subcommeca") = dttET.Rows(0).Item("et_subcommeca")
                    End If

                    If NTSCStr(dttET.Rows(0).Item("et_tipork")) <> "Y" _
                        And NTSCStr(dttET.Rows(0).Item("et_tipork")) <> "U" Then

                        ' The supplier article code is recalculated from the article, the header
                        ' account in dttET and the serial number. This is skipped when dttET's
                        ' type is Y or U.
                        rRow.Item("xxo_codarfo") = oCleComm.TrovaCodarfoDaCodart(rRow.Item("ec_codart").ToString, NTSCInt(dttET.Rows(0)("et_conto")), strDittaCorrente, bBD_CodArfo, rRow.Item("ec_matric").ToString)
                    End If

                Next

                If (strTipork = "R" Or strTipork = "#") And strNewTipork = "H" And bDuplicaR2HSoloNonPrenot Then
                    ' This option keeps only rows that are not booked at balance: rows with
                    ' ec_flevapre = "S" are deleted. With bModTCO, their CORPOTC detail rows,
                    ' which share the same ec_riga, are deleted with them.
                    rrDelRow = dsShared.Tables("CORPO").Select("ec_flevapre = 'S'")

                    If rrDelRow.Length > 0 Then
                        For nRigDelRow = 0 To rrDelRow.Length - 1
                            If bModTCO Then
                                rrDelRowDettaglio = dsShared.Tables("CORPOTC").Select("ec_riga = " & NTSCInt(rrDelRow(nRigDelRow).Item("ec_riga")).ToString)

                                For nRigDelRowDettaglio = 0 To rrDelRowDettaglio.Length - 1
                                    rrDelRowDettaglio(nRigDelRowDettaglio).Delete()
                                Next

                            End If


                            rrDelRow(nRigDelRow).Delete()
                        Next
                    End If
                End If

                ' AcceptChanges physically removes the rows marked Deleted, so the next Select and
                ' the row count only see the rows that remain.
                dsShared.Tables("CORPO").AcceptChanges()

                If (strTipork = "R" Or strTipork = "#") And strNewTipork = "H" And bDuplicaR2HEscludiArtNoDiba Then

                    ' With this option, rows whose article has no bill of materials (xxo_coddb
                    ' null) are dropped, together with their detail rows.
                    rrDelRow = dsShared.Tables("CORPO").Select("xxo_coddb IS null")

                    If rrDelRow.Length > 0 Then
                        For nRigDelRow = 0 To rrDelRow.Length - 1

                            If bModTCO Then
                                rrDelRowDettaglio = dsShared.Tables("CORPOTC").Select("ec_riga = " & NTSCInt(rrDelRow(nRigDelRow).Item("ec_riga")).ToString)

                                For nRigDelRowDettaglio = 0 To rrDelRowDettaglio.Length - 1
                                    rrDelRowDettaglio(nRigDelRowDettaglio).Delete()
                                Next

                            End If

                            rrDelRow(nRigDelRow).Delete()
                        Next
                    End If
                End If

                dsShared.Tables("CORPO").AcceptChanges()

                If (strTipork = "R" Or strTipork = "#") And strNewTipork = "H" And bDuplicaR2HSoloArtGesComm Then

                    ' With this option, rows whose article is not job-managed (xxo_gescomm = "N")
                    ' are dropped, together with their detail rows.
                    rrDelRow = dsShared.Tables("CORPO").Select("xxo_gescomm = 'N'")

                    If rrDelRow.Length > 0 Then
                        For nRigDelRow = 0 To rrDelRow.Length - 1

                            If bModTCO Then
                                rrDelRowDettaglio = dsShared.Tables("CORPOTC").Select("ec_riga = " & NTSCInt(rrDelRow(nRigDelRow).Item("ec_riga")).ToString)

                                For nRigDelRowDettaglio = 0 To rrDelRowDettaglio.Length - 1
                                    rrDelRowDettaglio(nRigDelRowDettaglio).Delete()
                                Next

                            End If

                            rrDelRow(nRigDelRow).Delete()
                        Next
                    End If
                End If

                dsShared.Tables("CORPO").AcceptChanges()

                ' Detail-row deletions made in the three filters only become final here, once
                ' CORPOTC has accepted its changes.
                If dsShared.Tables.Contains("CORPOTC") Then dsShared.Tables("CORPOTC").AcceptChanges()

                'sembra svolgere la funzione di verificare se l'articolo e' codificato dal cliente/fornitore a cui appartiene l'articolo
                'originale
                If bDiversiSoloSogg Then
                    ' The article text is reloaded only for R/# to H, R/# to O and Q to O. In
                    ' those cases it is also required that the old and new accounts have different
                    ' an_codling values.
                    If (((strTipork = "R" Or strTipork = "#") And strNewTipork = "H" Or _
                          (strTipork = "R" Or strTipork = "#") And strNewTipork = "O") Or _
                          strTipork = "Q" And strNewTipork = "O") Then

                        With dsShared.Tables("CORPO")
                            For nIdx = 0 To .Rows.Count - 1
                                ' Codes "D" and "M" are skipped for the ARTICO lookup. On success,
                                ' the description comes from strMess and ec_note is replaced only
                                ' when the article has ar_pesoca equal to 0 and a non-blank
                                ' ar_note.
                                If (NTSCStr(.Rows(nIdx).Item("ec_codart")) <> "D") _
                                    And (NTSCStr(.Rows(nIdx).Item("ec_codart")) <> "M") Then

                                    If oCldGsor.ValCodiceDb(NTSCStr(.Rows(nIdx).Item("ec_codart")), _
                                                strDittaCorrente, "ARTICO", "S", _
                                                strMess, dttAnagra, "", "", "") = True Then

                                        .Rows(nIdx).Item("ec_descr") = strMess
                                        .Rows(nIdx).Item("ec_desint") = NTSCStr(dttAnagra.Rows(0).Item("ar_desint"))

                                        If NTSCDec(dttAnagra.Rows(0).Item("ar_pesoca")) = 0 And _
                                           NTSCStr(dttAnagra.Rows(0).Item("ar_note")).Trim <> "" Then

                                            .Rows(nIdx).Item("ec_note") = NTSCStr(dttAnagra.Rows(0).Item("ar_note"))

                                        End If
                                    End If
                                End If

                                ' If the new account has a non-zero an_codling, ARTVAL is looked
                                ' up with that code. A match overrides the description and
                                ' internal description just set from ARTICO.
                                If NTSCInt(dttTemp.Rows(0).Item("an_codling")) <> 0 Then

                                    If oCldGsor.ValCodiceDb(NTSCStr(.Rows(nIdx).Item("ec_codart")), _
                                                strDittaCorrente, "ARTVAL", "S", _
                                                strMess, dttAnagra, _
                                                NTSCStr(dttTemp.Rows(0).Item("an_codling")), "", "") = True Then

                                        .Rows(nIdx).Item("ec_descr") = strMess
                                        .Rows(nIdx).Item("ec_desint") = NTSCStr(dttAnagra.Rows(0).Item("ax_desint"))

                                    End If
                                End If

                                dttAnagra.Clear()
                                dttAnagra.Dispose()
                            Next
                        End With

                    End If
                End If

                dsShared.Tables("CORPO").AcceptChanges()
                If bModTCO Then dsShared.Tables("CORPOTC").AcceptChanges()

                ' An empty body stops the duplication. The message names the first active filter,
                ' checked in the order: not booked, bill of materials, job-managed. The generic
                ' message is used when no filter option is set.
                If dsShared.Tables("CORPO").Rows.Count = 0 Then

                    If Not bDuplicaR2HSoloNonPrenot And _
                        Not bDuplicaR2HEscludiArtNoDiba And _
                        Not bDuplicaR2HSoloArtGesComm Then

                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128605996136406250, "Attenzione! Non esistono righe da inserire nel documento di destinazione")))

                        Return False
                    ElseIf bDuplicaR2HSoloNonPrenot Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128605996677343750, "Attenzione! Non esistono righe non prenotate a saldo da inserire nel documento di destinazione")))
                        Return False
                    ElseIf bDuplicaR2HEscludiArtNoDiba Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128605997513125000, "Attenzione! Non esistono righe con articoli con Distinta Base da inserire nel documento di destinazione")))

                        Return False
                    ElseIf bDuplicaR2HSoloArtGesComm Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128605997809687500, "Attenzione! Non esistono righe con articoli gestiti a Commessa da inserire nel documento di destinazione")))

                        Return False

                    Else
                        Return False
                    End If
                End If
                dttET.Rows(0)("et_flevas") = "N"

                ApriOrdineSvuotaEvasoPrenotatoPmOfa(dsShared, strNewTipork)

                dsShared.AcceptChanges()

                'azzero i prezzi nel caso in cui sia cambiato il conto
                'copiato dal cll della maschera GSOR_Duplicadoc.sbp di PROFESSIONAL
                For i As Integer = 0 To dsShared.Tables("CORPO").Rows.Count - 1
                    ' When the account is considered changed, both commission fields are cleared
                    ' before the commercial conditions are recomputed for the row.
                    If bChangedConto Then
                        dsShared.Tables("CORPO").Rows(i)("ec_provv") = 0
                        dsShared.Tables("CORPO").Rows(i)("ec_provv2") = 0
                        dsShared.Tables("CORPO").AcceptChanges()
                    End If

                    ' GetMemDttArti loads the row's article into dttArti; the lines below read its
                    ' first row.
                    GetMemDttArti(dsShared.Tables("CORPO").Rows(i).Item("ec_codart").ToString)

                    ' Passing bChangedConto for all three flags means that the conditions are
                    ' recalculated only when the account changed.
                    SettaCondCommerciali(bChangedConto, _
                                         bChangedConto, _
                                         bChangedConto, _
                                         dsShared.Tables("CORPO").Rows(i), _
                                         NTSCInt(dttArti.Rows(0).Item("ar_clascon")), _
                                         nClscan, False)


                    ' A non-zero ar_numecr from the article overwrites the row's ec_codcena.
                    If NTSCInt(dttArti.Rows(0).Item("ar_numecr")) <> 0 Then
                        dsShared.Tables("CORPO").Rows(i).Item("ec_codcena") = _
                            dttArti.Rows(0).Item("ar_numecr")
                    End If

                    CalcolaLottox(dsShared.Tables("CORPO").Rows(i))
                Next

                If strNewTipork = "H" Then
                    For i As Integer = 0 To dsShared.Tables("CORPO").Rows.Count - 1
                        Dim rrTemp As DataRow = dsShared.Tables("CORPO").Rows(i)

                        ' For an H target, each row's components are written from its bill of
                        ' materials using the row's quantities, units, dates and job fields. The
                        ' account passed comes from dttET. ValorizzaProduzione then fills the
                        ' row's production values.
                        ScriviRigheDaDiba(dsShared.Tables("CORPO").Rows(i), NTSCStr(rrTemp.Item("ec_codart")), _
                                      NTSCInt(rrTemp.Item("ec_fase")), NTSCDec(rrTemp.Item("ec_quant")), _
                                      NTSCInt(dttET.Rows(0).Item("et_conto")), NTSCInt(rrTemp.Item("ec_commeca")), _
                                      NTSCStr(rrTemp.Item("ec_subcommeca")), NTSCInt(rrTemp.Item("ec_codcena")), _
                                      NTSCDate(rrTemp.Item("ec_datcons")), NTSCStr(rrTemp.Item("ec_codcfam")), _
                                      NTSCInt(rrTemp.Item("ec_perqta")), NTSCStr(rrTemp.Item("ec_umprz")), _
                                      NTSCStr(rrTemp.Item("ec_unmis")), NTSCStr(rrTemp.Item("ec_ump")), _
                                      NTSCDec(rrTemp.Item("ec_colli")), False)
                        ValorizzaProduzione(dsShared.Tables("CORPO").Rows(i))
                    Next
                End If

            End If

            ' Both branches end up here, so every duplicate starts not evaded and not printed,
            ' with empty CUP, CIG and reference text.
            dsShared.Tables("TESTA").Rows(0).Item("et_flevas") = "N"
            dsShared.Tables("TESTA").Rows(0).Item("et_flstam") = "N"

            'azzeramento dei riferimenti cup, cig e
            'testo libero del riferimento avviso
            dsShared.Tables("TESTA").Rows(0).Item("et_cup") = ""
            dsShared.Tables("TESTA").Rows(0).Item("et_cig") = ""
            dsShared.Tables("TESTA").Rows(0).Item("et_riferimpa") = ""

            'Inserito caso particolare di cambio serie (vedi  commento cambio serie in GSOR_Duplicadoc.cls) 
            'Tempo fa avevo fatto un giro di aggiustamento per uniformare il comportamento del cambio serie su PMIs. 
            'Il problema si presentò nella duplica documenti perche' l'intento è portare sempre con se il numero di 
            'documento, invece essendo che la duplica avviene in memoria non so mai se l'utente ha modificato il numero 
            'Se lo aveva modificato dovevo encodificare il numero da assegnare, ma quando deve decodificarlo non posso 
            'più (essendo passato in memoria). Ho risolto bene o male spostando il codice dal commitcancel al cll della proprieta' 
            'Credo di aver anche concluso che SOLO in questo caso è lecito non preservare il numero. 

            bProgrCambiato = False
            ' The V type is looked up in numbering as "VV". If LegNuma returns 41 and lNewNumord
            ' is 41, bProgrCambiato stays False. If lNewNumord is 50, it becomes True, marking a
            ' number chosen by hand.
            If lNewNumord <> LegNuma(IIf(strNewTipork = "V", "VV", strNewTipork).ToString, _
                                     strNewSerie, _
                                     nNewAnno) Then
                bProgrCambiato = True
            End If

            ' The type is read from dttET at this point. When it is H, every commitment row and
            ' every body row goes through SettaValoriRiga, and body rows get their production
            ' values first.
            If dttET.Rows(0)("et_tipork").ToString = "H" Then
                For i As Integer = 0 To dttECIMP.Rows.Count - 1
                    SettaValoriRiga(dttECIMP.Rows(i))
                Next
            End If

            For i As Integer = 0 To dttEC.Rows.Count - 1
                If dttET.Rows(0)("et_tipork").ToString = "H" Then
                    'valorizzare le quantita produzione
                    ValorizzaProduzione(dttEC.Rows(i))
                End If
                SettaValoriRiga(dttEC.Rows(i))
            Next

            bDocRetail = False

            If bDuplicaAllole Then
                ' Attachments are copied from the source key captured at the start to the new key.
                ' On failure, any attachments already written for the new key are deleted and the
                ' duplication returns False.
                If Not oCldGsor.DuplicaDocAllole(strDittaCorrente, strTipork, nAnno, _
                                        strSerie, lNumord, _
                                        strNewTipork, nNewAnno, strNewSerie, lNewNumord) Then

                    oCldGsor.DeleteDocAllole(strDittaCorrente, strNewTipork, nNewAnno, _
                                        strNewSerie, lNewNumord, True, Nothing)

                    Return False

                End If
            End If

            'in caso di duplicazione di una riga i campi di networking non vanno
            'duplicati
            bNetProOrdLock = False
            ' ec_netpid is cleared on every body row, and for H also on commitment and activity
            ' rows, so that no network markers from the source are carried over.
            For i As Integer = 0 To dsShared.Tables("CORPO").Rows.Count - 1
                dsShared.Tables("CORPO").Rows(i).Item("ec_netpid") = ""
            Next

            If strNewTipork = "H" Then
                For i As Integer = 0 To dsShared.Tables("CORPOIMP").Rows.Count - 1
                    dsShared.Tables("CORPOIMP").Rows(i).Item("ec_netpid") = ""
                Next
                For i As Integer = 0 To dsShared.Tables("ATTIVIT").Rows.Count - 1
                    dsShared.Tables("ATTIVIT").Rows(i).Item("at_netpid") = ""
                Next
            End If

            bInDuplicadoc = False
            strInDuplicadocTiporkOrig = ""

            ' The header notes are cleared only for Q to R or R to O, when the matching option
            ' asks not to inherit them.
            If strTiporkOrig = "Q" AndAlso strNewTipork = "R" AndAlso bNonEreditaNoteDaPreventivoInIC Then
                'svuoto il campo note testata
                dsShared.Tables("TESTA").Rows(0).Item("et_note") = ""

            End If

            If strTiporkOrig = "R" AndAlso strNewTipork = "O" AndAlso bNonEreditaNoteDaICInOF Then
                'svuoto il campo note testata
                dsShared.Tables("TESTA").Rows(0).Item("et_note") = ""
            End If

            ' With automatic job numbering done at the end, ec_commeca is set to 0 on each row
            ' that is not marked as not job-managed. This leaves those job codes to be assigned
            ' later.
            If (strNewTipork = "R" Or strNewTipork = "#") And bGenNumCommecaAutR Then

                If bGenNumCommecaAutR_AllaFine Then
                    For nIdx = 0 To dsShared.Tables("CORPO").Rows.Count - 1
                        If NTSCStr(dsShared.Tables("CORPO").Rows(nIdx).Item("xxo_gescomm")) <> "N" Then
                            dsShared.Tables("CORPO").Rows(nIdx).Item("ec_commeca") = 0
                        End If
                    Next
                End If

            End If

            ' All changes are accepted once more, so the new document in memory starts from a
            ' state with no pending changes.
            dsShared.AcceptChanges()

            Return True

        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the error is either rethrown as an NTSException or
            ' sent as a remote event. Only in the second case does control reach the final Return
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            bInDuplicadoc = False
            strInDuplicadocTiporkOrig = ""
        End Try
        Return False

    End Function


End Class
