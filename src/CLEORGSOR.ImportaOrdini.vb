' Imports rows of open orders and commitments into the document being edited, whose header lives
' in dttET and whose rows live in dttEC. ImportaOrdini can first check concurrency locks once per
' distinct source order. It then walks the selected rows in sort order and reads each row's source
' order header through oCldGsor.GetTestord. If the document has no rows yet, it copies that header
' into dttET; otherwise it only lists the differing header fields and asks a yes/no question
' before calling ScriviRigaOrd. At the end it registers locks on the source orders and relinks kit
' rows through ec_ktriga.
Option Strict Off
Option Explicit On
Imports System.Collections
Imports System.Reflection
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CPY

Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU

#Region "Import Ordini Aperti"

    ''' <summary>
    ''' Returns True when the loop and the kit relinking complete, even if some rows were skipped
    ''' because the user answered NO or the order header could not be read. Returns False when the
    ''' lock check aborts, when grouping fails, or when an error is reported as an event. dttRighe
    ''' must carry mo_tipork, mo_anno, mo_serie and mo_numord for each row, and strSort must be a
    ''' valid DataTable sort expression on it.
    ''' </summary>
    Overridable Function ImportaOrdini(ByRef dttRighe As DataTable, ByVal strSort As String) As Boolean


        ' Reused for every yes/no question; its RetValue is read back after ThrowRemoteEvent to
        ' decide whether the current row is imported.
        Dim e As NTSEventArgs = Nothing
        Dim nRiga As Integer = 0
        Dim rows() As DataRow = Nothing
        Dim rowsold() As DataRow = Nothing
        Dim dr As DataRow
        Dim dr1 As DataRow
        Dim strMsg As String = ""
        Dim strMsg1 As String = ""
        Dim strTipoImport As String = ""
        ' Receives the source order header for the current row, and only its first row is read. It
        ' is cleared in the Finally block, not between iterations.
        Dim dttTmp As New DataTable
        ' oGr and dttGrp reduce the rows to one line per source order key. dttGrp stays empty when
        ' concurrency control is off, so both lock loops then do nothing.
        Dim oGr As New CLEGROUPBY
        Dim dttGrp As New DataTable

        Dim strLockMsgRet As String = ""

        Try

            'If CustomClass exists, Execute this Function on the custom one
            Dim oParams As New ArrayList(New Object() {dttRighe, strSort})
            Dim oRet As Object = Nothing
            ' When a custom class handles the method, its result is returned as is and none of the
            ' code below runs, although the Finally block still accepts changes on dttET and
            ' dttEC. With Option Strict Off, oRet is converted implicitly to Boolean.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod(), oParams, oRet) Then
                Return oRet
            End If


            ' A value of 0 skips locking entirely. A value of -1 only warns and continues. A value
            ' of 1 sets bDocumentLockNoSave and aborts on the first locked order. Any other
            ' non-zero value still performs the checks but takes neither branch when a lock is
            ' found.
            If nControllaConcorrenzaOggetti <> 0 Then

                ' Grouping by the four order key columns means each order is checked once however
                ' many of its rows are imported; for example, five rows from two orders give two
                ' lock checks.
                If Not oGr.NTSGroupBy(dttRighe, dttGrp, "mo_tipork, mo_anno, mo_serie, mo_numord", "", "mo_tipork, mo_anno, mo_serie, mo_numord") Then
                    Return False
                End If

                For Each dr In dttGrp.Rows
                    ' The message for a locked order comes back in strLockMsgRet, and a blank
                    ' result after trimming means the order is free.
                    DocumentLockCheck(dr("mo_tipork").ToString(), CLN__STD.NTSCInt(dr("mo_anno")), dr("mo_serie").ToString(), CLN__STD.NTSCInt(dr("mo_numord")), 0, strLockMsgRet)
                    If Not strLockMsgRet.Trim = "" Then
                        If nControllaConcorrenzaOggetti = -1 Then
                            ThrowRemoteEvent(New NTSEventArgs("", strLockMsgRet & ControlChars.NewLine & oApp.Tr(Me, 129179712453710938, _
                                    "Potrebbe non essere possibile salvare il documento in apertura se il primo operatore apporterà delle modifiche." & ControlChars.NewLine & _
                                    "Diversamente se modifichiamo il documento sarà il primo operatore a perdere il lavoro svolto.")))
                        ElseIf nControllaConcorrenzaOggetti = 1 Then
                            bDocumentLockNoSave = True
                            ThrowRemoteEvent(New NTSEventArgs("", strLockMsgRet & ControlChars.NewLine & oApp.Tr(Me, 129179712495869141, _
                                    "Importazione ordini aperti annullata.")))
                            Return False
                        End If
                    End If
                Next

            End If


            ' The empty filter keeps every row, so rows only reorders dttRighe by strSort, and
            ' that order decides which source header is applied first when the document is still
            ' empty.
            rows = dttRighe.Select("", strSort)

            For nRiga = 0 To rows.Length - 1

                dr = rows(nRiga)

                'Tipo impegno/ordine:
                Select Case dr("mo_tipork").ToString()
                    Case "R"
                        strTipoImport = oApp.Tr(Me, 128582693400312500, "IMPEGNO CLIENTE")
                    Case "#"
                        strTipoImport = oApp.Tr(Me, 128582693510312500, "IMPEGNO DI COMMESSA")
                    Case "O"
                        strTipoImport = oApp.Tr(Me, 128582693522187500, "ORDINE FORNITORE")
                    Case "V"
                        strTipoImport = oApp.Tr(Me, 128582693533281250, "IMPEGNO CLIENTE APERTO")
                    Case "$"
                        strTipoImport = oApp.Tr(Me, 128582693544062500, "ORDINE CLIENTE APERTO")
                End Select

                'Scrivo testata
                If bNonRiportareDatiTestOA Then
                    ' With this flag set, the source header is never read and no question is
                    ' asked. The row is written with zero header discount 1, discount 2 and
                    ' payment discount.
                    ScriviRigaOrd(dr, 0, 0, 0)
                Else

                    ' A failed header read silently skips this row. A successful read that returns
                    ' no rows also writes nothing, because the branch below needs dttTmp to
                    ' contain at least one row.
                    If Me.oCldGsor.GetTestord(strDittaCorrente, dr("mo_tipork").ToString(), CLN__STD.NTSCInt(dr("mo_anno")), dr("mo_serie").ToString(), CLN__STD.NTSCInt(dr("mo_numord")), dttTmp) = False Then
                        Continue For
                    Else

                        If dttTmp.Rows.Count() <> 0 Then

                            ' An empty dttEC means no row has been written yet, so header values
                            ' may still be taken over from the order. Once rows exist, the
                            ' document header is kept and only differences are reported.
                            If dttEC.Rows.Count = 0 Then

                                'Devo controllare alcuni campi modificabili se sono uguali.
#Region " Controllo Testate da riportare sulla riga di dettaglio "
                                'Altrimenti devo chiedere all'utente se vuole forzare o no le note dell'ordine o della commessa.
                                dr1 = dttTmp.Rows(0)

                                strMsg = oApp.Tr(Me, 128582694785625000, "Attenzione! I seguenti campi dell'|" & strTipoImport & "| serie '|" & dr1.Item("td_serie").ToString() & "|' numero |" & dr1("td_numord").ToString() & "|, differiscono dal documento corrente:" & ControlChars.NewLine & ControlChars.NewLine)

                                'il messaggio di allarme deve essere riazzerato ogni giro di riga.
                                strMsg1 = ""

                                ' In this branch only the exemption code is compared before
                                ' asking; every other header field is overwritten from the order
                                ' without a question.
                                If NTSCInt(dr1.Item("td_codese")) <> NTSCInt(dttET.Rows(0).Item("et_codese")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128763308540036000, "- Codice esenzione |" & NTSCInt(dr1("td_codese")).ToString() & "|" & ControlChars.NewLine)

                                If strMsg1 <> "" Then
                                    strMsg1 = strMsg & strMsg1 & ControlChars.NewLine & oApp.Tr(Me, 128582694846718750, "Forzare l'inserimento dell'|" & strTipoImport & "|?")

                                    e = New NTSEventArgs("MSG_YESNO", strMsg1)
                                    ThrowRemoteEvent(e)

                                    ' Any answer other than "NO" lets the import go ahead. "NO"
                                    ' skips the row entirely, so neither dttET is changed nor
                                    ' ScriviRigaOrd is called for it.
                                    If e.RetValue = "NO" Then
                                        strMsg1 = ""
                                        Continue For
                                    End If
                                End If

                                'Aggiorno tutti i campi
                                strMsg1 = ""

                                dttET.Rows(0).Item("et_tipobf") = dr1.Item("td_tipobf")
                                dttET.Rows(0).Item("et_flspinc") = dr1.Item("td_flspinc")

                                '20040331: Se il codice conto e il codice pagamento differiscono devono restare con i dati precedenti.
                                '          Se vogliamo forzare il pagamento dobbiamo modificare anche il codice conto.
                                If NTSCInt(dr1.Item("td_codpaga")) > 0 And NTSCInt(dr1.Item("td_conto")) = NTSCInt(dttET.Rows(0).Item("et_conto")) Then
                                    dttET.Rows(0).Item("et_codpaga") = dr1.Item("td_codpaga")
                                    dttET.Rows(0).Item("et_datapag") = NTSCDate(dttET.Rows(0).Item("et_datdoc"))
                                End If

                                '19201 - in riassortimento non riporto l'agente e il subagente
                                If bNew Then dttET.Rows(0).Item("et_codagen") = dr1.Item("td_codagen")

                                dttET.Rows(0).Item("et_listino") = dr1.Item("td_listino")
                                dttET.Rows(0).Item("et_scont1") = dr1.Item("td_scont1")
                                dttET.Rows(0).Item("et_scont2") = dr1.Item("td_scont2")
                                dttET.Rows(0).Item("et_scopag") = dr1.Item("td_scopag")
                                ' Exemption, carriage, destinations, sub-agent, carriers and bank
                                ' data are tied to the customer or supplier account. They are
                                ' therefore taken from the order only when its account equals the
                                ' document's.
                                If NTSCInt(dr1.Item("td_conto")) = NTSCInt(dttET.Rows(0).Item("et_conto")) Then
                                    dttET.Rows(0).Item("et_codese") = dr1.Item("td_codese")
                                    dttET.Rows(0).Item("et_porto") = NTSCStr(dr1("td_porto"))
                                    dttET.Rows(0).Item("et_coddest") = dr1.Item("td_coddest")
                                    dttET.Rows(0).Item("et_coddest2") = dr1.Item("td_coddest2")
                                    dttET.Rows(0).Item("et_codagen2") = dr1.Item("td_codagen2")
                                    dttET.Rows(0).Item("et_vettor") = dr1.Item("td_vettor")
                                    dttET.Rows(0).Item("et_vettor2") = dr1.Item("td_vettor2")
                                    dttET.Rows(0).Item("et_abi") = dr1.Item("td_abi")
                                    dttET.Rows(0).Item("et_cab") = dr1.Item("td_cab")
                                    dttET.Rows(0).Item("et_banc1") = NTSCStr(dr1.Item("td_banc1"))
                                    dttET.Rows(0).Item("et_banc2") = NTSCStr(dr1.Item("td_banc2"))
                                End If
                                dttET.Rows(0).Item("et_magaz") = dr1.Item("td_magaz")
                                dttET.Rows(0).Item("et_magaz2") = dr1.Item("td_magaz2")
                                dttET.Rows(0).Item("et_magimp") = dr1.Item("td_magimp")
                                dttET.Rows(0).Item("et_speacc") = dr1.Item("td_speacc")
                                dttET.Rows(0).Item("et_speaccv") = dr1.Item("td_speaccv")
                                dttET.Rows(0).Item("et_speimb") = dr1.Item("td_speimb")
                                dttET.Rows(0).Item("et_speimbv") = dr1.Item("td_speimbv")

                                ' Warehouses, expenses, exchange rate, job, appearance, transport
                                ' reason and cost centre are copied unconditionally, whatever the
                                ' account.
                                dttET.Rows(0).Item("et_cambio") = dr1("td_cambio")

                                'caricare il <td_riferim> dentro <et_riferim> se vuoto
                                If NTSCStr(dttET.Rows(0).Item("et_riferim")).Trim = "" Then dttET.Rows(0).Item("et_riferim") = NTSCStr(dr1("td_riferim"))

                                'caricare <td_note> dentro <et_note> se vuoto
                                If NTSCStr(dttET.Rows(0).Item("et_note")).Trim = "" Then dttET.Rows(0).Item("et_note") = NTSCStr(dr1("td_note"))


                                dttET.Rows(0).Item("et_commeca") = dr1.Item("td_commeca")
                                dttET.Rows(0).Item("et_subcommeca") = dr1.Item("td_subcommeca")

                                dttET.Rows(0).Item("et_codaspe") = dr1.Item("td_codaspe")
                                dttET.Rows(0).Item("et_aspetto") = dr1.Item("td_aspetto")
                                dttET.Rows(0).Item("et_caustra") = dr1.Item("td_caustra")
                                dttET.Rows(0).Item("et_codcena") = dr1.Item("td_codcena")

                                ' After the document header has been rebuilt from an order, the
                                ' bTerzista state is reset to False before the row is written.
                                bTerzista = False
                                dr1 = Nothing
#End Region
                            Else
#Region " Controllo Righe da riportare sulla riga di dettaglio "
                                'Se dttEC ha righe allora devo solo avvertire l'operatore del problema se ci sono le note da forzare, 
                                'Campi da controllare: agente/esenzione/magazzino/pagamento/destinazione/commessa
                                dr1 = dttTmp.Rows(0)

                                strMsg = oApp.Tr(Me, 128582694885468750, "Attenzione! I seguenti campi dell'|" & strTipoImport & "| serie '|" & dr1.Item("td_serie").ToString() & "|' numero |" & dr1("td_numord").ToString() & "|, differiscono dal documento corrente:" & ControlChars.NewLine & ControlChars.NewLine)
                                strMsg1 = ""

                                ' The decimal fields are compared after NTSCDec and shown with
                                ' oApp.FormatSconti. Each differing field adds one line to
                                ' strMsg1, so a non-empty strMsg1 means at least one difference.
                                If NTSCDec(dr1.Item("td_scont1")) <> NTSCDec(dttET.Rows(0).Item("et_scont1")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128581679715156250, "- Sconto 1 di testata |" & NTSCDec(dr1("td_scont1")).ToString(oApp.FormatSconti) & "%|" & ControlChars.NewLine)

                                If NTSCDec(dr1.Item("td_scont2")) <> NTSCDec(dttET.Rows(0).Item("et_scont2")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128581679729687500, "- Sconto 2 di testata |" & NTSCDec(dr1("td_scont2")).ToString(oApp.FormatSconti) & "%|" & ControlChars.NewLine)

                                ' Payment differences are handled asymmetrically. With et_codpaga
                                ' 0 and td_codpaga 7, the document silently takes 7. With 3
                                ' against 7, a warning line is added. With 3 against 0, nothing is
                                ' reported and 3 is kept.
                                If NTSCInt(dr1.Item("td_codpaga")) <> NTSCInt(dttET.Rows(0).Item("et_codpaga")) Then
                                    If NTSCInt(dttET.Rows(0).Item("et_codpaga")) = 0 And NTSCInt(dr1.Item("td_codpaga")) <> 0 Then
                                        dttET.Rows(0).Item("et_codpaga") = NTSCInt(dr1.Item("td_codpaga"))
                                    ElseIf NTSCInt(dr1.Item("td_codpaga")) <> 0 Then
                                        strMsg1 &= oApp.Tr(Me, 128581681255000000, "- Codice pagamento |" & NTSCInt(dr1("td_codpaga")).ToString() & "|" & ControlChars.NewLine)
                                    End If
                                End If


                                If NTSCInt(dr1.Item("td_tipobf")) <> NTSCInt(dttET.Rows(0).Item("et_tipobf")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128581681603750000, "- Codice tipo Bolla/Fattura |" & NTSCInt(dr1("td_tipobf")).ToString() & "|" & ControlChars.NewLine)

                                If NTSCDec(dr1.Item("td_scopag")) <> NTSCDec(dttET.Rows(0).Item("et_scopag")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128581682388593750, "- Sconto pagamento |" & NTSCDec(dr1("td_scopag")).ToString(oApp.FormatSconti) & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_codagen")) <> NTSCInt(dttET.Rows(0).Item("et_codagen")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128763308937212000, "- Codice agente |" & NTSCInt(dr1("td_codagen")).ToString() & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_codagen2")) <> NTSCInt(dttET.Rows(0).Item("et_codagen2")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128581682814843750, "- Codice subagente |" & NTSCInt(dr1("td_codagen2")).ToString() & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_magaz")) <> NTSCInt(dttET.Rows(0).Item("et_magaz")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128582703552656250, "- Codice 1° magazzino |" & NTSCInt(dr1("td_magaz")).ToString() & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_magaz2")) <> NTSCInt(dttET.Rows(0).Item("et_magaz2")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128582703662656250, "- Codice 2° magazzino |" & NTSCInt(dr1("td_magaz2")).ToString() & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_magimp")) <> NTSCInt(dttET.Rows(0).Item("et_magimp")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128582703863281250, "- Codice magazzino impegni |" & NTSCInt(dr1("td_magimp")).ToString() & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_commeca")) <> NTSCInt(dttET.Rows(0).Item("et_commeca")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128763309221282000, "- Codice commessa |" & NTSCInt(dr1("td_commeca")).ToString() & "|" & ControlChars.NewLine)

                                ' The sub-job codes are strings, so they are compared
                                ' case-insensitively by upper-casing both sides.
                                If NTSCStr(dr1.Item("td_subcommeca")).ToUpper <> NTSCStr(dttET.Rows(0).Item("et_subcommeca")).ToUpper Then _
                                    strMsg1 &= oApp.Tr(Me, 128582704052968750, "- Codice sub-commessa |" & NTSCStr(dr1.Item("td_subcommeca")).ToUpper & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_coddest")) <> NTSCInt(dttET.Rows(0).Item("et_coddest")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128581684888906250, "- Codice 1° destinazione |" & NTSCInt(dr1("td_coddest")).ToString() & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_coddest2")) <> NTSCInt(dttET.Rows(0).Item("et_coddest2")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128581685136562500, "- Codice 2° destinazione |" & NTSCInt(dr1("td_coddest2")).ToString() & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_codcena")) <> NTSCInt(dttET.Rows(0).Item("et_codcena")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128582705068281250, "- Codice centro C.A. |" & NTSCInt(dr1("td_codcena")).ToString() & "|" & ControlChars.NewLine)

                                If NTSCInt(dr1.Item("td_codese")) <> NTSCInt(dttET.Rows(0).Item("et_codese")) Then _
                                    strMsg1 &= oApp.Tr(Me, 128581685275781250, "- Codice esenzione |" & NTSCInt(dr1("td_codese")).ToString() & "|" & ControlChars.NewLine)

                                If strMsg1 <> "" Then
                                    strMsg1 = strMsg & strMsg1 & ControlChars.NewLine & oApp.Tr(Me, 128582694924218750, "Forzare l'inserimento dell'|" & strTipoImport & "| mantenendo i dati di testata presenti nell'ordine?")

                                    e = New NTSEventArgs("MSG_YESNO", strMsg1)
                                    ThrowRemoteEvent(e)

                                    ' Declining skips only this source row; rows from other orders
                                    ' may still be imported and may trigger their own questions.
                                    If e.RetValue = "NO" Then
                                        strMsg1 = ""
                                        Continue For
                                    End If
                                End If
                                strMsg1 = ""
                                dr1 = Nothing
#End Region
                            End If

                            ' The discounts passed on come from the source order header, not from
                            ' dttET. When the user confirmed despite differences, the row
                            ' therefore keeps the order's header discounts.
                            ScriviRigaOrd(dr, NTSCDec(dttTmp.Rows(0)("td_scont1")), NTSCDec(dttTmp.Rows(0)("td_scont2")), NTSCDec(dttTmp.Rows(0)("td_scopag")))

                        End If

                    End If
                End If

            Next

            ' Locks are added for every grouped order once all rows have been processed, including
            ' orders whose rows were skipped by a NO answer or a failed header read.
            If nControllaConcorrenzaOggetti <> 0 Then
                For Each dr In dttGrp.Rows
                    DocumentLockAdd(dr("mo_tipork").ToString(), CLN__STD.NTSCInt(dr("mo_anno")), dr("mo_serie").ToString(), CLN__STD.NTSCInt(dr("mo_numord")), 0, False)
                Next
            End If

            'memorizzo le righe che devono ereditare le chiavi del kit che erano dell'ordine così facendo non
            'riporto sempre la riga di kit padre
            '20040628: faccio sempre l'assegnazione...
            rows = dttEC.Select("ec_flkit = 'T' OR ec_flkit = 'B' AND ec_oanum > 0")
            ' For each row selected above, the first component row ('A' or 'S') that shares its
            ' ec_ktriga and the same source order type, year, series and number lends its ec_riga.
            ' That value becomes the new kit link, so the link now points at a row inside this
            ' document rather than at the order's numbering.
            For nRiga = 0 To rows.Length - 1
                ' The string key parts go through CStrSQL for the filter expression, while the
                ' numeric parts are inserted as their plain text.
                rowsold = dttEC.Select("(ec_flkit = 'A' OR ec_flkit = 'S')  AND ec_ktriga = " & rows(nRiga)("ec_ktriga").ToString & " AND ec_oatipo = " & CStrSQL(rows(nRiga)("ec_oatipo").ToString) & " AND ec_oaanno = " & rows(nRiga)("ec_oaanno").ToString & " AND ec_oaserie = " & CStrSQL(rows(nRiga)("ec_oaserie").ToString) & " AND ec_oanum = " & rows(nRiga)("ec_oanum").ToString)
                If rowsold.Length > 0 Then
                    rows(nRiga)("ec_ktriga") = rowsold(0)("ec_riga")
                End If
            Next

            'Azzero le righe prodotto
            rows = dttEC.Select("ec_flkit = 'S' OR ec_flkit = 'A'")
            ' This must follow the relinking loop, because that lookup matches component rows by
            ' their ec_ktriga. Zeroing them first would leave nothing to match, since every
            ' component row would then carry 0.
            For nRiga = 0 To rows.Length - 1
                rows(nRiga)("ec_ktriga") = 0
            Next

            Return True

        Catch ex As Exception
            ' A failure either propagates as NTSException or is reported through an event,
            ' depending on GestErrorCallThrow. In the second case the result is False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False

        Finally
            ' Runs on every exit, including early returns, errors and the custom-class path.
            ' Changes to dttET and dttEC are therefore marked accepted whether the import finished
            ' or not, while the working tables dttTmp and dttGrp are emptied.
            dttET.AcceptChanges()
            dttEC.AcceptChanges()
            dttTmp.Clear()
            dttGrp.Clear()
        End Try
    End Function

#End Region

End Class
