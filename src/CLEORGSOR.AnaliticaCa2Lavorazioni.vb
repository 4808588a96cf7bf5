' Checks, before a production document is saved, that its processing rows and its
' produced-quantity rows carry every datum that the configured analytic accounting (CA) accounts
' require. A first pass goes through the dttASSRIS rows that have a value. For each one it
' resolves the contropartita through dsTabcove, loads the two ANAGCA account records through
' oCldGsor.ValCodiceDb, and tests dates, centre, commessa, family, division, customer, plant and
' centre type against those accounts' flags. A second pass checks the produced-quantity causale in
' dttPecx, then applies a single-account version of the same tests to each dttEC row that has a
' quantity. The first missing datum raises a remote event with a translated message and returns
' False, and True is returned only when both passes finish. The method reads state filled
' elsewhere in the class (dttET, dttEC, dttASSRIS, dsTabcove, dsTabmaga, dttPecx, bTerzista), so
' that state must already be loaded when PreSalva runs it.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__BASE
Imports SytaVan.CLD__BASE

Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU

  '-------------------------------------------------------------------------------------------------------------------------------------------------------------
  ' funzione richiamata in accodamento alla PreSalva, verifica che sulle informazioni delle lavorazioni ci siano tutte le informazioni richieste dalla
  ' contabilità analitica duplice contabile quali causali di CA, conti, contropartite, richiesta dati e centri in base alla ditta e agli anagrafici utilizzati
  '-------------------------------------------------------------------------------------------------------------------------------------------------------------
  Public Overridable Function TestPreSalvaTestord_CheckCa2_Lavorazioni(ByVal nCausale As Integer _
                                                                       , ByVal nEsist As Integer _
                                                                       , ByVal strFlci As String _
                                                                       , ByVal nCodcacalv As Integer) As Boolean

    ' Holds the dttEC rows whose ec_riga matches the current processing row; only element 0 is
    ' ever read, for the contropartita, the competence dates and the analytic fields.
    Dim rowConv() As DataRow = Nothing
    Dim nCodcove As Integer = 0
    Dim rowCov() As DataRow = Nothing
    Dim nCauca As Integer = 0
    Dim nContocont As Integer = 0
    Dim nContocontr As Integer = 0
    ' dttCosrica caches the ANAGCA record of the conto (nContocontr) and dttCosricr that of the
    ' contropartita (nContocont); each is reloaded only when its cached ac_conto differs, so
    ' consecutive rows on the same account skip the ValCodiceDb call.
    Dim dttCosrica As DataTable = New DataTable
    Dim dttCosricr As DataTable = New DataTable
    Dim strBuf As String = ""
    Dim rowMov() As DataRow = Nothing
    Dim nCont As Integer = 0
    Dim strTipcena As String = ""

    Dim rowLav() As DataRow = Nothing

    Try

      'se il documento non è di produzione esco subito
      If dttET.Rows(0).Item("et_tipork").ToString <> "H" Then
        Return True
      End If
      '-------------------------------

      '------------------------------
      ' controlli per le lavorazioni
      '------------------------------

      rowLav = dttASSRIS.Select("as_valore <> 0 OR as_valmo <> 0", "as_riga")

      ' Only rows with a non-zero as_valore or as_valmo are checked, ordered by as_riga, so the
      ' message always names the first failing row in row order.
      For Each rowLav_rec As DataRow In rowLav

        ' The filter is built by string concatenation of as_riga, which links the processing row
        ' to the load row it belongs to.
        rowConv = dttEC.Select("ec_riga = " & rowLav_rec.Item("as_riga").ToString)

        ' With bTerzista set, the contropartita comes from the load row in dttEC; otherwise it
        ' comes from the processing row itself. The same choice is repeated below for the CA
        ' contropartita.
        If bTerzista = True Then
          nCodcove = NTSCInt(rowConv(0).Item("ec_controp"))
        Else
          nCodcove = NTSCInt(rowLav_rec.Item("as_controp"))
        End If

        ' The TABCOVE row for the contropartita supplies the CG account (tb_concove), the flag
        ' xx_flci and, further down, the 'giro' contropartita and the date-request flag.
        rowCov = dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & nCodcove.ToString)

        ' Three-way test. If tb_concove is set and xx_flci is blank, or if tb_concove and
        ' tb_concova are both zero, the row needs no CA check and the loop moves on; every other
        ' combination is validated. Example: tb_concove=0 and tb_concova=7 falls into the Else
        ' branch.
        If NTSCInt(rowCov(0).Item("tb_concove")) <> 0 _
           And NTSCStr(rowCov(0).Item("xx_flci")).Trim = "" Then

        ElseIf NTSCInt(rowCov(0).Item("tb_concove")) = 0 _
               And NTSCInt(rowCov(0).Item("tb_concova")) = 0 Then

        Else

          'provo a cercare il conto in CA (è lo stesso di quello di magazzino)
          nCont = NTSCInt(rowCov(0).Item("tb_concove"))

          'provo a cercare il conto in CA
          nCauca = nCodcacalv
          ' nCodcacalv is the CA causale for processing that the caller passes in; zero blocks the
          ' save, and the message cites the stock causale nCausale.
          If nCauca = 0 Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277368661601563, _
                        "ATTENZIONE: il documento contiene delle lavorazioni da rilevare in CA ma nella tabella delle causali di magazzino, per il codice |" _
                        & nCausale.ToString _
                        & "| non è indicata la causale di CA da utilizzare per le lavorazioni")))
            Return False
          End If

          'cerco la contropartita sul documento di lavorazione interna
          If bTerzista = True Then
            nContocontr = CLN__STD.NTSCInt(rowConv(0).Item("ec_contocontr"))
          Else
            nContocontr = CLN__STD.NTSCInt(rowLav_rec.Item("as_contocontr"))
          End If

          ' A zero CA contropartita, whether read from the load row or from the processing row,
          ' blocks the save.
          If nContocontr = 0 Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277364429902344, _
                        "ATTENZIONE: il documento contiene delle lavorazioni da rilevare in CA ma nella tabella delle contropartite vendite, per il codice |" _
                        & nCodcove.ToString _
                        & "| non è indicata la contropartita di CA da utilizzare")))
            Return False
          End If

          'caso in cui devo controllare anche il conto di CA
          If dttCosrica.Rows.Count = 0 Then
            ' Loads the ANAGCA record of the conto into the empty cache; the branch below
            ' refreshes it only when the account changes.
            Call oCldGsor.ValCodiceDb(nContocontr.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCosrica, "", "", "")
          Else
            If NTSCInt(dttCosrica.Rows(0).Item("ac_conto")) <> nContocontr Then
              Call oCldGsor.ValCodiceDb(nContocontr.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCosrica, "", "", "")
            End If
          End If

          'cerco la contropartita sul documento di produzione
          nContocont = NTSCInt(dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & nCodcove.ToString)(0).Item("tb_concovag"))
          ' The 'giro' contropartita is tb_concovag on the same TABCOVE row; it is selected again
          ' by tb_codcove rather than taken from rowCov.
          If nContocont = 0 Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277426017880859, _
                        "ATTENZIONE" + Chr(13) + Chr(10) _
                        & "Il documento contiene dei costi/ricavi da rilevare in CA ma, nella tabella delle contropartite vendite, per il codice |" & nCodcove.ToString & "| non è indicata la contropartita di 'giro' da utilizzare." + Chr(13) + Chr(10) _
                        & "Aggiornare la tabella delle contropartite e ricaricare il programma di Gestione Ordini/Impegni.")))
            Return False
          End If

          'caso in cui devo controllare anche il conto di CA
          If dttCosricr.Rows.Count = 0 Then
            ' Same caching rule as for dttCosrica, applied to the 'giro' contropartita account.
            Call oCldGsor.ValCodiceDb(nContocont.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCosricr, "", "", "")
          Else
            If NTSCInt(dttCosricr.Rows(0).Item("ac_conto")) <> nContocont Then
              Call oCldGsor.ValCodiceDb(nContocont.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCosricr, "", "", "")
            End If
          End If

          ' Common message prefix naming the fase, the load row, the causale, the conto and the
          ' contropartita; each check below appends only the missing datum.
          strBuf = oApp.Tr(Me, 129271270978779297, "ATTENZIONE. Sulla fase di lavorazione |" + rowLav_rec.Item("as_fase").ToString + "| collegata alla riga di carico |" _
                                   + rowLav_rec.Item("as_riga").ToString + "| per lavorazioni interne (oppure sulla riga della quantità prodotta per lavorazioni esterne) è richiesto dalla 'contabilità analitica duplice contabile' (causale |" _
                                   + nCauca.ToString + "|, conto |" _
                                   + nContocontr.ToString + "|, contropartita |" _
                                   + nContocont.ToString + "|) l'indicazione")

          'richiesta dati
          If NTSCInt(rowCov(0).Item("tb_concove")) <> 0 Then

            ' Applies only when tb_concove is non-zero. The xx_accperi flag on the contropartita
            ' row must equal ac_accperi on both CA accounts, compared case-insensitively,
            ' otherwise the date request would be inconsistent.
            If NTSCStr(rowCov(0).Item("xx_accperi")).ToUpper <> dttCosrica.Rows(0).Item("ac_accperi").ToString.ToUpper _
               Or NTSCStr(rowCov(0).Item("xx_accperi")).ToUpper <> dttCosricr.Rows(0).Item("ac_accperi").ToString.ToUpper Then
              ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129272899189072265, " del 'RICHIEDI DATE' non è lo stesso sui conti coinvolti (conto CG |" + nCont.ToString + "|).")))
              Return False
            End If

          End If

          'impostazione del periodo
          Dim strRicape As String = dttCosrica.Rows(0).Item("ac_accperi").ToString.ToUpper
          ' The period mode is read only from the conto account. "S" needs ec_datini different
          ' from ec_datfin, "D" needs nothing, "N" needs ec_datini equal to the document date, and
          ' any other value passes. Dates are compared as short-date strings, so the time of day
          ' is ignored: with "S", two dates on the same day but at different times fail.
          Select Case strRicape
            Case "S"
              If NTSCDate(rowConv(0).Item("ec_datini")).ToShortDateString = NTSCDate(rowConv(0).Item("ec_datfin")).ToShortDateString Then
                ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129272899369873047, " della data inizio competenza DEVE essere DIVERSA dalla data di fine competenza sulla riga di carico (i conti di CA sono gestiti a PERIODO di competenza economica).")))
                Return False
              End If
            Case "D"
            Case "N"
              If NTSCDate(rowConv(0).Item("ec_datini")).ToShortDateString <> NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString Then
                ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129272899354755859, " della data inizio competenza DEVE essere uguale alla data del documento sulla riga di carico (i conti di CA non gestiscono le date di competenza economica).")))
                Return False
              End If
          End Select

          'richiesta centro di costo/ricavo
          If (dttCosrica.Rows(0).Item("ac_richcena").ToString.ToUpper = "S" _
              Or dttCosricr.Rows(0).Item("ac_richcena").ToString.ToUpper = "S") _
             And CLN__STD.NTSCInt(rowConv(0).Item("ec_codcena")) = 0 Then
            ' Like the commessa, family and division checks after it, this fires when either
            ' account has the flag "S" and the load row has a zero or blank value.
            ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129272899334677734, " del centro di costo/ricavo.")))
            Return False
          End If

          'richiesta commessa
          If (dttCosrica.Rows(0).Item("ac_richcomm").ToString.ToUpper = "S" _
              Or dttCosricr.Rows(0).Item("ac_richcomm").ToString.ToUpper = "S") _
             And CLN__STD.NTSCInt(rowConv(0).Item("ec_commeca")) = 0 Then
            ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129271271537568359, " della commessa.")))
            Return False
          End If

          'richiesta linea famiglia
          If (dttCosrica.Rows(0).Item("ac_richcfam").ToString.ToUpper = "S" _
              Or dttCosricr.Rows(0).Item("ac_richcfam").ToString.ToUpper = "S") _
             And NTSCStr(rowConv(0).Item("ec_codcfam")).Trim = "" Then
            ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129271271521406250, " della linea/famiglia.")))
            Return False
          End If

          'richiesta divisione
          If (dttCosrica.Rows(0).Item("ac_richdivi").ToString.ToUpper = "S" _
              Or dttCosricr.Rows(0).Item("ac_richdivi").ToString.ToUpper = "S") Then
            If CLN__STD.NTSCInt(rowConv(0).Item("ec_coddivi")) = 0 Then
              ' The division is read from the load row, as the message tells the user.
              ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129271280809033203, " della divisione (da indicare nella riga di carico prodotto).")))
              Return False
            End If
          End If

          'richiesta cliente
          If (dttCosrica.Rows(0).Item("ac_richcli").ToString.ToUpper = "S" _
              Or dttCosricr.Rows(0).Item("ac_richcli").ToString.ToUpper = "S") _
             And CLN__STD.NTSCInt(dttET.Rows(0).Item("et_codcli")) = 0 Then
            ' The customer is taken from the document header (et_codcli), not from the row, so
            ' this message is built without the strBuf prefix.
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129271271822451172, "ATTENZIONE. la gestione della 'contabilità analitica duplice contabile' richiede l'indicazione del cliente di CA in testata documento (il dato è richiesto dalla contropartita di CA indicata sulla riga |" + rowLav_rec.Item("as_riga").ToString + "|.")))
            Return False
          End If

          'richiesta stabilimento: per ogni riga di carico controllo se in tabmaga è indicato lo stabilimento per il magazzino indicato sulla riga
          If dttCosrica.Rows(0).Item("ac_richstab").ToString.ToUpper = "S" _
           Or dttCosricr.Rows(0).Item("ac_richstab").ToString.ToUpper = "S" Then
            ' The plant check passes when the warehouse of the load row has a tb_codstab other
            ' than the text "0" in TABMAGA.
            If dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " + CLN__STD.NTSCInt(rowConv(0).Item("ec_magaz")).ToString)(0).Item("tb_codstab").ToString = "0" Then
              ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129271328593291015, " dello stabilimento/filiale/negozio ma nella tabella dei magazzini, per i magazzini indicati nella riga in analisi, non è riportato tale dato.")))
              Return False
            End If
          End If

          'controllo se il centro di costo ricavo è di tipo PRINCIPALE
          If (CLN__STD.NTSCInt(rowConv(0).Item("ec_codcena")) <> 0) And _
             (dttCosrica.Rows(0).Item("ac_richcena").ToString.ToUpper <> "N" Or _
              dttCosricr.Rows(0).Item("ac_richcena").ToString.ToUpper <> "N") Then
            ' The centre-type rule applies only when a centre is given and at least one account
            ' does not mark it "N". It then triggers if any other dimension is filled and not "N"
            ' on an account, or if articolo is not "N" on either account. Example: centre 12 plus
            ' commessa 5, with ac_richcomm "F" on one account, leads to the type lookup.
            If (CLN__STD.NTSCInt(rowConv(0).Item("ec_commeca")) <> 0 And _
                (dttCosrica.Rows(0).Item("ac_richcomm").ToString.ToUpper <> "N" Or _
                 dttCosricr.Rows(0).Item("ac_richcomm").ToString.ToUpper <> "N")) Or _
               (CLN__STD.NTSCStr(rowConv(0).Item("ec_codcfam")).Trim <> "" And _
                (dttCosrica.Rows(0).Item("ac_richcfam").ToString.ToUpper <> "N" Or _
                 dttCosricr.Rows(0).Item("ac_richcfam").ToString.ToUpper <> "N")) Or _
               (CLN__STD.NTSCInt(rowConv(0).Item("ec_coddivi")) <> 0 And _
                (dttCosrica.Rows(0).Item("ac_richdivi").ToString.ToUpper <> "N" Or _
                 dttCosricr.Rows(0).Item("ac_richdivi").ToString.ToUpper <> "N")) Or _
               (CLN__STD.NTSCInt(dttET.Rows(0).Item("et_codcli")) <> 0 And _
                (dttCosrica.Rows(0).Item("ac_richcli").ToString.ToUpper <> "N" Or _
                 dttCosricr.Rows(0).Item("ac_richcli").ToString.ToUpper <> "N")) Or _
               (CLN__STD.NTSCInt(dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " + CLN__STD.NTSCInt(rowConv(0).Item("ec_magaz")).ToString)(0).Item("tb_codstab")) <> 0 And _
                (dttCosrica.Rows(0).Item("ac_richstab").ToString.ToUpper <> "N" Or _
                 dttCosricr.Rows(0).Item("ac_richstab").ToString.ToUpper <> "N")) Or _
               (dttCosrica.Rows(0).Item("ac_richarti").ToString.ToUpper <> "N" Or _
                dttCosricr.Rows(0).Item("ac_richarti").ToString.ToUpper <> "N") Then
              strTipcena = oCldGsor.GetTipcenaCa2(strDittaCorrente, NTSCInt(rowConv(0).Item("ec_codcena")))
              ' Only a centre type of "P" or "*" is accepted here; any other type returned by
              ' GetTipcenaCa2 stops the save.
              If strTipcena <> "P" And strTipcena <> "*" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129350903763222657, "ATTENZIONE: Riga la fase |" + rowLav_rec.Item("as_fase").ToString + "| collegata alla riga di carico |" _
                                   + rowLav_rec.Item("as_riga").ToString + "| per lavorazioni interne (oppure sulla riga della quantità prodotta per lavorazioni esterne):" + Chr(13) + Chr(10) _
                                   + "se si indica Commessa o Linea/famiglia o Divisione o Stabilimento/filiale/negozio o Cliente o Articolo " _
                                   + "(e tale dato risulta obbligatorio o facontativo nell'anagrafica del sottoconto di CA|" _
                                   + dttCosrica.Rows(0).Item("ac_conto").ToString + "| / |" _
                                   + dttCosricr.Rows(0).Item("ac_conto").ToString _
                                   + "|) l'eventuale centro indicato deve essere di tipo 'Principale'")))
                Return False
              End If
            End If
          End If
          '---------------------------------------------------------------------------------------

        End If

      Next

      '-------------------------------------------------------------
      ' controllo per la quantità prodotta (documento di produzione)
      '-------------------------------------------------------------
      dttCosrica.Clear()
      ' Both caches are emptied before the second pass, so that no account loaded for the
      ' processing rows is reused and dttCosrica is free to hold the causale record.
      dttCosricr.Clear()

      ' The causale for the produced quantity comes from dttPecx; zero blocks any production
      ' document that reaches this point.
      If CLN__STD.NTSCInt(dttPecx.Rows(0).Item("tb_cauqtapro")) = 0 Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129271310695673828, "ATTENZIONE: il documento di produzione dovrà registrare la 'Contabilità analitica duplice contabile' " _
                                       + "ma in 'personalizzazione CA per ditta' non è indicata la causale da utilizzare per rilevare la quantità prodotta.")))
        Return False
      End If
      ' This time dttCosrica receives a TABCACA causale record, not an ANAGCA account.
      Call oCldGsor.ValCodiceDb(NTSCInt(dttPecx.Rows(0).Item("tb_cauqtapro")).ToString, strDittaCorrente, "TABCACA", "N", "", dttCosrica, "", "", "")

      ' The causale must not move value (tb_dval "N") and must request the produced quantity
      ' (tb_dqtapr "S"). Both must hold, otherwise the save is stopped.
      If NTSCStr(dttCosrica.Rows(0).Item("tb_dval")).ToUpper <> "N" Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129271311904072265, "ATTENZIONE: il documento di produzione dovrà registrare la 'Contabilità analitica duplice contabile' " _
                                       + "e in 'personalizzazione CA per ditta' deve essere indicata una causale da utilizzare per rilevare la quantità " _
                                       + "prodotta che non movimenta il VALORE.")))
        Return False
      End If

      If NTSCStr(dttCosrica.Rows(0).Item("tb_dqtapr")).ToUpper <> "S" Then
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129272852645185547, "ATTENZIONE: il documento di produzione dovrà registrare la 'Contabilità analitica duplice contabile' " _
                                       + "e in 'personalizzazione CA per ditta' deve essere indicata una causale da utilizzare per rilevare la quantità " _
                                       + "prodotta che ha spuntato 'Richiesta quantità prodotto'.")))
        Return False
      End If

      ' From here on only dttCosricr is used, so every check in the second pass looks at a single
      ' CA account.
      dttCosrica.Clear()

      ' Load rows with a non-zero quantity, ordered by ec_riga, are the rows that carry the
      ' produced quantity.
      rowMov = dttEC.Select("ec_quant <> 0", "ec_riga")

      For i As Integer = 0 To rowMov.Length - 1

        ' When nEsist is zero, none of the rows is checked, and the function returns True once the
        ' causale checks have passed.
        If nEsist <> 0 Then

          nCodcove = CLN__STD.NTSCInt(rowMov(i).Item("ec_controp"))

          nContocontr = 0

          rowCov = dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & nCodcove.ToString)

          ' The row is skipped only when strFlci is blank and tb_concova2 is zero. Example: if
          ' strFlci is not blank and tb_concova2 is 0, the row enters the Else branch and fails
          ' the check on contropartita '2'.
          If strFlci.Trim = "" _
             And NTSCInt(rowCov(0).Item("tb_concova2")) = 0 Then

          Else

            'provo a cercare il conto in CA (è lo stesso di quello di magazzino)
            nCont = NTSCInt(rowCov(0).Item("tb_concove"))

            'provo a cercare il conto in CA
            nContocont = NTSCInt(rowCov(0).Item("tb_concova2"))
            If nContocont = 0 Then
              ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129271302611542968, _
                          "ATTENZIONE: il carico da produzione deve rilevare in CA la quantità prodotta ma nella tabella delle contropartite vendite, per il codice |" _
                          & nCodcove.ToString _
                          & "| non è indicata la contropartita '2' da utilizzare")))
              Return False
            End If

            'caso in cui devo controllare anche il conto di CA
            If dttCosricr.Rows.Count = 0 Then
              ' Same caching as in the first pass; consecutive rows on the same contropartita '2'
              ' reuse the loaded record.
              Call oCldGsor.ValCodiceDb(nContocont.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCosricr, "", "", "")
            Else
              If NTSCInt(dttCosricr.Rows(0).Item("ac_conto")) <> nContocont Then
                Call oCldGsor.ValCodiceDb(nContocont.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCosricr, "", "", "")
              End If
            End If

            ' Message prefix naming the row and the account; the checks below append the missing
            ' datum.
            strBuf = oApp.Tr(Me, 129271343103164062, "ATTENZIONE. Sulla riga |" _
                                 + rowMov(i).Item("ec_riga").ToString + "|, per la rilevazione della quantità prodotta sul conto |" _
                                 + nContocont.ToString + "|, è richiesto dalla 'contabilità analitica duplice contabile' l'indicazione")

            'impostazione del periodo
            Dim strRicape As String = dttCosricr.Rows(0).Item("ac_accperi").ToString.ToUpper
            ' Same period rules as in the first pass, but taken from the single contropartita '2'
            ' account and compared with this row's own dates.
            Select Case strRicape
              Case "S"
                If NTSCDate(rowMov(i).Item("ec_datini")).ToShortDateString = NTSCDate(rowMov(i).Item("ec_datfin")).ToShortDateString Then
                  ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129272909602275390, " che la data inizio competenza sia DIVERSA dalla data di fine competenza sulla riga di carico (il conto di CA è gestito a PERIODO di competenza economica).")))
                  Return False
                End If
              Case "D"
              Case "N"
                If NTSCDate(rowMov(i).Item("ec_datini")).ToShortDateString <> NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString Then
                  ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129272909585556640, " che la data inizio competenza sia UGUALE alla data del documento sulla riga di carico (il conto di CA non è gestito a data di competenza economica).")))
                  Return False
                End If
            End Select

            'richiesta centro di costo/ricavo
            If dttCosricr.Rows(0).Item("ac_richcena").ToString.ToUpper = "S" _
               And CLN__STD.NTSCInt(rowMov(i).Item("ec_codcena")) = 0 Then
              ' Each request check in this pass fires when the single account has "S" and the row
              ' has a zero or blank value.
              ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129271341656464843, " del centro di costo/ricavo.")))
              Return False
            End If

            'richiesta commessa
            If dttCosricr.Rows(0).Item("ac_richcomm").ToString.ToUpper = "S" _
               And CLN__STD.NTSCInt(rowMov(i).Item("ec_commeca")) = 0 Then
              ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129271341640703125, " della commessa.")))
              Return False
            End If

            'richiesta linea famiglia
            If dttCosricr.Rows(0).Item("ac_richcfam").ToString.ToUpper = "S" _
               And NTSCStr(rowMov(i).Item("ec_codcfam")).Trim = "" Then
              ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129271341624296875, " della linea/famiglia.")))
              Return False
            End If

            'richiesta divisione
            If dttCosricr.Rows(0).Item("ac_richdivi").ToString.ToUpper = "S" _
               And CLN__STD.NTSCInt(rowMov(i).Item("ec_coddivi")) = 0 Then
              ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129271341685263672, " della divisione.")))
              Return False
            End If

            'richiesta cliente
            If dttCosricr.Rows(0).Item("ac_richcli").ToString.ToUpper = "S" _
               And CLN__STD.NTSCInt(dttET.Rows(0).Item("et_codcli")) = 0 Then
              ' As in the first pass, the customer comes from the document header, and the row
              ' number is only cited in the message.
              ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129271341712861328, "ATTENZIONE. la gestione della 'contabilità analitica duplice contabile' richiede l'indicazione del cliente di CA in testata documento (il dato è richiesto dalla contropartita di CA indicata sulla riga |" + rowMov(i).Item("ec_riga").ToString + "|).")))
              Return False
            End If

            'richiesta stabilimento: per ogni riga di movimento (non di lavorazione) controllo se in tabmaga è indicato lo stabilimento per il magazzino indicato sulla riga
            If dttCosricr.Rows(0).Item("ac_richstab").ToString.ToUpper = "S" Then
              ' The warehouse of each quantity row is looked up in TABMAGA; a tb_codstab equal to
              ' the text "0" means no plant.
              If dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " + CLN__STD.NTSCInt(rowMov(i).Item("ec_magaz")).ToString)(0).Item("tb_codstab").ToString = "0" Then
                ThrowRemoteEvent(New NTSEventArgs("", strBuf + oApp.Tr(Me, 129271341737255859, " dello stabilimento/filiale/negozio ma nella tabella dei magazzini, per i magazzini indicati nella riga in analisi, non è riportato tale dato.")))
                Return False
              End If
            End If

            'controllo se il centro di costo ricavo è di tipo PRINCIPALE
            If (CLN__STD.NTSCInt(rowMov(i).Item("ec_codcena")) <> 0) And _
               (dttCosricr.Rows(0).Item("ac_richcena").ToString.ToUpper <> "N") Then
              ' Single-account form of the centre-type rule: a centre that is given and not "N" on
              ' the account must be of main type when any other filled dimension, or articolo, is
              ' not "N" there.
              If (CLN__STD.NTSCInt(rowMov(i).Item("ec_commeca")) <> 0 And _
                  dttCosricr.Rows(0).Item("ac_richcomm").ToString.ToUpper <> "N") Or _
                 (CLN__STD.NTSCStr(rowMov(i).Item("ec_codcfam")).Trim <> "" And _
                  dttCosricr.Rows(0).Item("ac_richcfam").ToString.ToUpper <> "N") Or _
                 (CLN__STD.NTSCInt(rowMov(i).Item("ec_coddivi")) <> 0 And _
                  dttCosricr.Rows(0).Item("ac_richdivi").ToString.ToUpper <> "N") Or _
                 (CLN__STD.NTSCInt(dttET.Rows(0).Item("et_codcli")) <> 0 And _
                  dttCosricr.Rows(0).Item("ac_richcli").ToString.ToUpper <> "N") Or _
                 (CLN__STD.NTSCInt(dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " + CLN__STD.NTSCInt(rowMov(i).Item("ec_magaz")).ToString)(0).Item("tb_codstab")) <> 0 And _
                   dttCosricr.Rows(0).Item("ac_richstab").ToString.ToUpper <> "N") Or _
                (dttCosricr.Rows(0).Item("ac_richarti").ToString.ToUpper <> "N") Then
                strTipcena = oCldGsor.GetTipcenaCa2(strDittaCorrente, NTSCInt(rowMov(i).Item("ec_codcena")))
                ' As above, "P" or "*" are the only types accepted.
                If strTipcena <> "P" And strTipcena <> "*" Then
                  ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129351479827119140, "ATTENZIONE (riga |" + rowMov(i).Item("ec_riga").ToString + "| relativa a quantità prodotta): se si indica Commessa o Linea/famiglia o Divisione o Stabilimento/filiale/negozio o Cliente o Articolo " _
                                       + "(e tale dato risulta obbligatorio o facontativo nell'anagrafica del sottoconto di CA|" _
                                       + dttCosricr.Rows(0).Item("ac_conto").ToString _
                                       + "|) l'eventuale centro indicato deve essere di tipo 'Principale'")))
                  Return False
                End If
              End If
            End If
            '---------------------------------------------------------------------------------------

          End If
        End If
      Next

      ' Reached only after every processing row and every quantity row has passed.
      Return True

    Catch ex As Exception
      ' GestErrorCallThrow decides whether the error is thrown again as an NTSException or
      ' reported as an event. In the event case, execution leaves the Catch without a Return, so
      ' the function yields False, the default for Boolean.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    Finally
      ' Runs on every exit path, including each early Return, and empties both caches before the
      ' function ends.
      dttCosrica.Clear()
      dttCosricr.Clear()
    End Try

  End Function

End Class
