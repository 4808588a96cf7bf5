' Validates, before an order or commitment document is saved, the data that dual-ledger analytic
' accounting (CA) needs. It returns True to let the save go on, or False after raising a message
' for the first blocking problem. It skips all checks when the company lacks the analytic module,
' when the fiscal year of the document date is not handled in CA, or when the document type is not
' one of the handled kinds. It then reads the warehouse causals of the document's bill/invoice
' type and picks the rows to check. For each row and causal side it resolves the sales
' counterpart, CA causal, CA account and 'giro' account, then checks competence dates and required
' analytic dimensions against both accounts, and finally runs two further checks of the class.
Imports System.Data.SqlClient

Imports SytaVan.CLN__STD
Imports SytaVan.CLN__VRS

Partial Public Class CLEORGSOR
	Inherits CLEMGDOCU

  '---------------------------------------------------------------------------------------
  ' TEST sulla contabilita' analitica per DUPLICE CONTABILITA'
  '---------------------------------------------------------------------------------------
  Public Overridable Function TestPreSalvaTestord_CheckCa2() As Boolean

    Const TACCESSO_ANALITICA As Integer = &H80 ' = 128 ABILITAZIONE ALLA CONTABILITA' ANALITICA

    ' nCodcacalv, nEsist, nCausMag and sRichcena are filled from the warehouse causal and handed
    ' to TestPreSalvaTestord_CheckCa2_Lavorazioni after the row loop, so they keep their defaults
    ' (0 or a single space) when the bill/invoice type has no causal.
    Dim nCodcacalv As Integer = 0
    Dim nContrIndex As Integer = 0
    Dim nContrConto As Integer = 0
    Dim nContrContro As Integer = 0
    ' dtCoanag and dtCoanagContr hold the CA account currently being checked (main account and
    ' 'giro' account); they are refilled only when the account code changes between rows and are
    ' cleared in Finally.
    Dim dtCoanag As New DataTable
    Dim dtCoanagContr As New DataTable
    Dim drContro As DataRow() = Nothing
    Dim drContocont As DataRow() = Nothing
    Dim nContrIndexNew As Integer = 0
    Dim nContrControNew As Integer = 0
    Dim strTipcena As String = ""
    Dim nCausCollegata As Integer = 0
    Dim nCaContr As Integer = 0
    Dim nCausMag2 As Integer = 0
    Dim bAccLibero As Boolean = False
    Dim i As Integer = 0
    Dim k As Integer = 0
    Dim nControp As Integer = 0
    ' The three request flags start as a single space, which the row selection below treats as 'no
    ' flag'; the per-pass tests use Trim, so a blank value read from a causal also skips that
    ' pass.
    Dim sRichcena As String = " "
    Dim sRichcomm As String = " "
    Dim sRichcfam As String = " "
    Dim nCont As Integer = 0
    Dim nCodstab As Integer = 0
    Dim strRigaCarico As String
    Dim sMsgPreMsg As String = ""
    Dim nCausMag As Integer = 0
    Dim nEsist As Integer = 0
    Dim dtTabelle As New DataTable

    Try

      'Se non e' abilitato alla contabilita' analitica non eseguo i controlli
      If Not CBool(Me.lModuliSupDittaDitt And TACCESSO_ANALITICA) Then
        ' True means this check accepts the document; Exit Try jumps past every remaining test
        ' straight to Finally.
        TestPreSalvaTestord_CheckCa2 = True
        Exit Try
      End If

      'Controllo l'ESERCIZIO ricavato dal documento in ca2
      If Not oCldGsor.CheckEsercizioInCa2(strDittaCorrente, CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString) Then
        TestPreSalvaTestord_CheckCa2 = True
        Exit Try
      End If

      'Test sul tipo documento di partenza
      Select Case CLN__STD.NTSCStr(dttET.Rows(0).Item("et_tipork")).ToUpper
        ' Only these document types go through the CA checks; every other type is accepted at
        ' once.
        Case "R", "O", "H", "X", "#"
          '-- ok devo proseguire --
        Case Else
          TestPreSalvaTestord_CheckCa2 = True
          Exit Try
      End Select

      'Cerco la tipologia di bolla/fattura
      oCldGsor.ValCodiceDb(dttET.Rows(0).Item("et_tipobf").ToString _
                               , strDittaCorrente, "TABTPBF", "N", "", dtTabelle, "", "", "")
      'Mi salvo le causali di magazzino della tipologia
      If dtTabelle.Rows.Count > 0 Then
        ' tb_tcaumag is the main warehouse causal; tb_tcauscap is the second causal, whose values
        ' are used below only for type H documents.
        nCausMag = CLN__STD.NTSCInt(dtTabelle.Rows(0).Item("tb_tcaumag"))
        nCausMag2 = CLN__STD.NTSCInt(dtTabelle.Rows(0).Item("tb_tcauscap"))
      End If
      ' dtTabelle is cleared between lookups because the same table receives each result and the
      ' code always reads Rows(0).
      dtTabelle.Clear()

      If nCausMag > 0 Then

        'Cerco la causale di magazzino
        oCldGsor.ValCodiceDb(nCausMag.ToString _
                               , strDittaCorrente, "TABCAUM", "N", "", dtTabelle, "", "", "")

        ' From the main causal, tb_esist and tb_codcacalv are only passed on to the later checks,
        ' tb_testci becomes the pass-1 request flag for non-H documents, tb_causec is the linked
        ' causal that enables pass 2, and tb_codcacadd is the CA causal for pass 1.
        nEsist = CLN__STD.NTSCInt(dtTabelle.Rows(0).Item("tb_esist"))

        sRichcena = CLN__STD.NTSCStr(dtTabelle.Rows(0).Item("tb_testci"))
        nCausCollegata = CLN__STD.NTSCInt(dtTabelle.Rows(0).Item("tb_causec"))
        nCaContr = CLN__STD.NTSCInt(dtTabelle.Rows(0).Item("tb_codcacadd"))
        nCodcacalv = CLN__STD.NTSCInt(dtTabelle.Rows(0).Item("tb_codcacalv"))

      End If

      dtTabelle.Clear()

      ' The linked causal supplies the request flag and the CA causal used by pass 2 of the row
      ' loop.
      If nCausCollegata > 0 Then

        'Cerco la causale collegata
        oCldGsor.ValCodiceDb(nCausCollegata.ToString _
                                 , strDittaCorrente, "TABCAUM", "N", "", dtTabelle, "", "", "")

        sRichcomm = CLN__STD.NTSCStr(dtTabelle.Rows(0).Item("tb_testci"))
        nContrControNew = CLN__STD.NTSCInt(dtTabelle.Rows(0).Item("tb_codcacadd"))

        dtTabelle.Clear()

      End If


      ' The second causal supplies the request flag and the CA causal that pass 1 uses on type H
      ' documents in place of the main causal's values.
      If nCausMag2 > 0 Then

        'Cerco la seconda causale della tipologia
        oCldGsor.ValCodiceDb(nCausMag2.ToString _
                                 , strDittaCorrente, "TABCAUM", "N", "", dtTabelle, "", "", "")

        sRichcfam = CLN__STD.NTSCStr(dtTabelle.Rows(0).Item("tb_testci"))
        nContrIndexNew = CLN__STD.NTSCInt(dtTabelle.Rows(0).Item("tb_codcacadd"))

        dtTabelle.Clear()

      End If

      'Seleziono le righe da controllare
      If dttET.Rows(0).Item("et_tipork").ToString = "H" Then

        If sRichcfam <> " " Then
          drContro = dttECIMP.Select("ec_quant <> 0 OR ec_valore <> 0", "ec_riga")
        Else
          ' With no flag set, the filter ec_riga = -123 still returns an array rather than
          ' Nothing, so drContro.Length in the loop can be read; only rows carrying that number
          ' would be checked.
          drContro = dttEC.Select("ec_riga = -123")
        End If

      Else

        If sRichcena <> " " Or sRichcomm <> " " Then
          drContro = dttEC.Select("ec_quant <> 0 OR ec_valore <> 0", "ec_riga")
        Else
          ' Same empty-selection filter as for type H, used when neither the main nor the linked
          ' causal asks for checks.
          drContro = dttEC.Select("ec_riga = -123")
        End If

      End If


      ''''''''''''''
      'Ciclo per effettuare controlli bloccanti sulle righe
      '''''''''''''

      For i = 0 To drContro.Length - 1

        ' Pass k = 1 checks the main causal and its accounts. Pass k = 2 runs only when the
        ' warehouse causal has a linked causal (nCausCollegata). It checks the linked side, using
        ' tb_concova2 and ec_magaz2.
        For k = 1 To CLN__STD.NTSCInt(IIf(nCausCollegata <> 0, 2, 1))


          ' A pass is skipped when its causal sets no request flag: pass 1 tests sRichcfam on H
          ' documents and sRichcena otherwise, and pass 2 tests sRichcomm.
          If k = 1 Then

            If dttET.Rows(0).Item("et_tipork").ToString = "H" Then

              If sRichcfam.Trim = "" Then
                Continue For
              End If

            Else

              If sRichcena.Trim = "" Then
                Continue For
              End If
            End If

          Else
            If sRichcomm.Trim = "" Then
              Continue For
            End If
          End If


          nControp = CLN__STD.NTSCInt(drContro(i).Item("ec_controp"))
          nContrConto = 0
          nContrContro = 0

          ' The row's sales counterpart is looked up in the cached TABCOVE table, and the code
          ' reads the first match.
          drContocont = dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & nControp.ToString)

          ' The row is left out of the CA checks when its CG account tb_concove is set but xx_flci
          ' is blank, or when neither tb_concove nor tb_concova is set. For example, tb_concove =
          ' 0 with tb_concova = 5 goes on, while tb_concove = 10 with a blank xx_flci is skipped.
          If CLN__STD.NTSCInt(drContocont(0).Item("tb_concove")) <> 0 And CLN__STD.NTSCStr(drContocont(0).Item("xx_flci")).Trim = "" Then
            Continue For
          Else
            If CLN__STD.NTSCInt(drContocont(0).Item("tb_concove")) = 0 And CLN__STD.NTSCInt(drContocont(0).Item("tb_concova")) = 0 Then
              Continue For
            End If
          End If

          ' nCont is only used to name the CG account in the 'RICHIEDI DATE' message below.
          nCont = CLN__STD.NTSCInt(drContocont(0).Item("tb_concove"))


          ' Pass 1 pairs the CA causal of the main causal (or of the second causal on H documents)
          ' with the CA account stored on the row. Pass 2 pairs the linked causal's CA causal with
          ' tb_concova2 of the counterpart.
          If k = 1 Then

            If dttET.Rows(0).Item("et_tipork").ToString = "H" Then
              nContrIndex = nContrIndexNew
            Else
              nContrIndex = nCaContr
            End If

            nContrConto = CLN__STD.NTSCInt(drContro(i).Item("ec_contocontr"))

          Else
            nContrIndex = nContrControNew
            nContrConto = CLN__STD.NTSCInt(drContocont(0).Item("tb_concova2"))
          End If

          ' A missing CA causal blocks the save; on H documents the message names both the unload
          ' row and its load row ec_rigaor.
          If nContrIndex = 0 Then

            If dttET.Rows(0).Item("et_tipork").ToString = "H" Then
              Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277347409199219, "ATTENZIONE: la riga di scarico |" & drContro(i).Item("ec_riga").ToString & "| (collegata alla riga di carico |" & drContro(i).Item("ec_rigaor").ToString & "|) contiene dei costi/ricavi da rilevare in CA ma nella tabelle delle causali di magazzino non è indicata la causale di Contabilità analitica da utilizzare")))
            Else

              Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277115869277344, "ATTENZIONE: la riga |" & drContro(i).Item("ec_riga").ToString & "| contiene dei costi/ricavi da rilevare in CA ma nella tabelle delle causali di magazzino non è indicata la causale di Contabilità analitica da utilizzare")))
            End If


            TestPreSalvaTestord_CheckCa2 = False
            Exit Try
          End If


          ' A zero CA account means neither the row nor the counterpart table supplies one; the
          ' message asks to update the table and reload the program.
          If nContrConto = 0 Then

            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277351772011719, "ATTENZIONE!Il documento contiene dei costi/ricavi da rilevare in CA ma, nella tabella delle contropartite vendite, per il codice |" & CLN__STD.NTSCInt(drContro(i).Item("ec_controp")).ToString & "| non è indicata la contropartita di CA da utilizzare." & vbCrLf & "Aggiornare la tabella delle contropartite e ricaricare il programma di Gestione Ordini/Impegni.")))
            TestPreSalvaTestord_CheckCa2 = False
            Exit Try
          End If

          ' dtCoanag works as a one-entry cache: it is read from ANAGCA on first use, and again
          ' only when the cached ac_conto differs from nContrConto, so consecutive rows on the
          ' same account need one lookup.
          If dtCoanag.Rows.Count = 0 Then
            'ciclo solo una volta
            oCldGsor.ValCodiceDb(nContrConto.ToString _
                                       , strDittaCorrente, "ANAGCA", "N", "", dtCoanag, "", "", "")

          Else
            If CLN__STD.NTSCInt(dtCoanag.Rows(0).Item("ac_conto")) <> nContrConto Then
              oCldGsor.ValCodiceDb(nContrConto.ToString _
                                       , strDittaCorrente, "ANAGCA", "N", "", dtCoanag, "", "", "")
            End If
          End If


          ' An empty result means the account is not in the CA chart of accounts, and the save is
          ' blocked.
          If dtCoanag.Rows.Count = 0 Then

            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129301651510830078, "ATTENZIONE: il documento contiene dei costi/ricavi da rilevare in CA sul conto |" & nContrConto.ToString & "| che non risulta essere presente nel piano dei conti di CA. (Contropartita |" & CLN__STD.NTSCInt(drContro(i).Item("ec_controp")).ToString & "|)")))

            TestPreSalvaTestord_CheckCa2 = False
            Exit Try
          End If

          ' tb_concovag is the 'giro' account of the counterpart; it is validated and cached in
          ' dtCoanagContr the same way as the main account.
          nContrContro = CLN__STD.NTSCInt(drContocont(0).Item("tb_concovag"))

          ' A missing 'giro' account blocks the save just like a missing CA account.
          If nContrContro = 0 Then

            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277425994121094, "ATTENZIONE!" & vbCrLf & "Il documento contiene dei costi/ricavi da rilevare in CA ma, nella tabella delle contropartite vendite, per il codice |" & CLN__STD.NTSCInt(drContro(i).Item("ec_controp")).ToString & "| non è indicata la contropartita di 'giro' da utilizzare." & vbCrLf & "Aggiornare la tabella delle contropartite e ricaricare il programma di Gestione Ordini/Impegni.")))
            TestPreSalvaTestord_CheckCa2 = False
            Exit Try

          End If

          If dtCoanagContr.Rows.Count = 0 Then
            oCldGsor.ValCodiceDb(nContrContro.ToString _
                                       , strDittaCorrente, "ANAGCA", "N", "", dtCoanagContr, "", "", "")
          Else
            If CLN__STD.NTSCInt(dtCoanagContr.Rows(0).Item("ac_conto")) <> nContrContro Then
              oCldGsor.ValCodiceDb(nContrContro.ToString _
                                       , strDittaCorrente, "ANAGCA", "N", "", dtCoanagContr, "", "", "")
            End If
          End If

          If dtCoanagContr.Rows.Count = 0 Then

            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129301652227705078, "ATTENZIONE: il documento contiene dei costi/ricavi da rilevare in CA sul conto |" & nContrContro.ToString & "| che non risulta essere presente nel piano dei conti di CA. (Contropartita |" & CLN__STD.NTSCInt(drContro(i).Item("ec_controp")).ToString & "|)")))

            TestPreSalvaTestord_CheckCa2 = False
            Exit Try
          End If

          ' sMsgPreMsg is the common prefix of the messages that follow, each of which appends the
          ' missing item; on H documents the prefix also cites the load row.
          If dttET.Rows(0).Item("et_tipork").ToString <> "H" Then
            sMsgPreMsg = oApp.Tr(Me, 129270529761875000, "ATTENZIONE. Sulla riga |" & drContro(i).Item("ec_riga").ToString & "| è richiesta dalla 'contabilità analitica duplice contabile' (causale di CA |" & nContrIndex.ToString & "|, conto |" & nContrConto.ToString & "|, contropartita |" & nContrContro.ToString & "|) l'indicazione ")
          Else
            sMsgPreMsg = oApp.Tr(Me, 129270518107939453, "ATTENZIONE. Sulla riga di scarico |" & drContro(i).Item("ec_riga").ToString & "| collegata alla riga di carico |" & drContro(i).Item("ec_rigaor").ToString & "| è richiesta dalla 'contabilità analitica duplice contabile'  (causale di CA |" & nContrIndex.ToString & "|, conto |" & nContrConto.ToString & "|, contropartita |" & nContrContro.ToString & "|) l'indicazione")
          End If

          ' When a CG account is set, its xx_accperi date mode must match ac_accperi on both CA
          ' accounts (compared upper case), or the save is blocked.
          If CLN__STD.NTSCInt(drContocont(0).Item("tb_concove")) <> 0 Then
            If CLN__STD.NTSCStr(drContocont(0).Item("xx_accperi")).ToUpper <> dtCoanag.Rows(0).Item("ac_accperi").ToString.ToUpper _
                 Or CLN__STD.NTSCStr(drContocont(0).Item("xx_accperi")).ToUpper <> dtCoanagContr.Rows(0).Item("ac_accperi").ToString.ToUpper Then
              Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129272889980166015, " del 'RICHIEDI DATE' non è lo stesso sui conti coinvolti (conto CG |" & nCont.ToString & "|).")))
              TestPreSalvaTestord_CheckCa2 = False
              Exit Try
            End If
          End If

          'La situazione del documento e in carico
          If drContro(i).Item("ec_tipork").ToString = "Y" Then

            ' Only dtCoanag's ac_accperi chooses the branch; the 'giro' account's mode takes part
            ' only in the match test above.
            Select Case dtCoanag.Rows(0).Item("ac_accperi").ToString.ToUpper
              Case "S"

                ' Period mode: a start date equal to the end date, compared as short date strings,
                ' blocks the save.
                If CLN__STD.NTSCDate(dttEC.Select("ec_riga = " & drContro(i).Item("ec_rigaor").ToString)(0).Item("ec_datini")).ToShortDateString = CLN__STD.NTSCDate(dttEC.Select("ec_riga = " & drContro(i).Item("ec_rigaor").ToString)(0).Item("ec_datfin")).ToShortDateString Then
                  Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129272905755615234, " della data inizio competenza DEVE essere DIVERSA dalla data di fine competenza nella riga di carico (i conti di CA sono gestiti a PERIODO di competenza economica).")))

                  TestPreSalvaTestord_CheckCa2 = False
                  Exit Try
                End If

              Case "D"

                ' nDatiniCompMese = -1 makes the lower bound the first day of the document's
                ' month; any other value makes it the document date itself. In both cases an
                ' earlier start date only raises a warning and the checks continue.
                If nDatiniCompMese = -1 Then

                  ' The first of the month is et_datdoc minus (Day - 1) days: a document dated the
                  ' 17th goes back 16 days to the 1st.
                  If CLN__STD.NTSCDate(dttEC.Select("ec_riga = " & drContro(i).Item("ec_rigaor").ToString)(0).Item("ec_datini")).Date < CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).AddDays((CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).Day - 1) * -1).Date Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 130945660389472754, " la data inizio competenza SULLA RIGA DI CARICO: tale data è INFERIORE al primo del mese della data del documento (i conti di CA sono gestiti a DATA di competenza economica): proseguo ugualmente.")))
                  End If

                Else

                  If CLN__STD.NTSCDate(dttEC.Select("ec_riga = " & drContro(i).Item("ec_rigaor").ToString)(0).Item("ec_datini")).Date < CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).Date Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129509529847792968, " la data inizio competenza SULLA RIGA DI CARICO: tale data è INFERIORE alla data del documento (i conti di CA sono gestiti a DATA di competenza economica): proseguo ugualmente.")))
                  End If

                End If

              Case "N"

                ' No competence mode: the load row's start date is overwritten with the document
                ' date, and AcceptChanges then leaves that row in the Unchanged state.
                If CLN__STD.NTSCDate(dttEC.Select("ec_riga = " & drContro(i).Item("ec_rigaor").ToString)(0).Item("ec_datini")).ToShortDateString <> CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString Then
                  dttEC.Select("ec_riga = " & drContro(i).Item("ec_rigaor").ToString)(0).Item("ec_datini") = dttET.Rows(0).Item("et_datdoc")
                  dttEC.Select("ec_riga = " & drContro(i).Item("ec_rigaor").ToString)(0).AcceptChanges()
                End If

            End Select

          Else

            'La situazione del documento e in scarico
            Select Case dtCoanag.Rows(0).Item("ac_accperi").ToString.ToUpper
              Case "S"

                ' Same period rule as for load rows, applied to the row's own dates.
                If CLN__STD.NTSCDate(drContro(i).Item("ec_datini")).ToShortDateString = CLN__STD.NTSCDate(drContro(i).Item("ec_datfin")).ToShortDateString Then
                  Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129272892637089843, " della data inizio competenza DEVE essere DIVERSA dalla data di fine competenza (i conti di CA sono gestiti a PERIODO di competenza economica).")))

                  TestPreSalvaTestord_CheckCa2 = False
                  Exit Try
                End If

              Case "D"

                If nDatiniCompMese = -1 Then

                  ' Same first-of-month bound as above, applied to the row's own start date;
                  ' warning only.
                  If CLN__STD.NTSCDate(drContro(i).Item("ec_datini")).Date < CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).AddDays((CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).Day - 1) * -1).Date Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 130945661665871418, " la data inizio competenza: tale data è INFERIORE al primo del mese della data del documento (i conti di CA sono gestiti a DATA di competenza economica): proseguo ugualmente.")))
                  End If

                Else

                  If CLN__STD.NTSCDate(drContro(i).Item("ec_datini")).Date < CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).Date Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129509518087333984, " la data inizio competenza: tale data è INFERIORE alla data del documento (i conti di CA sono gestiti a DATA di competenza economica): proseguo ugualmente.")))
                  End If

                End If

              Case "N"

                ' The row's own start date is set to the document date and the row is marked
                ' Unchanged, as for load rows.
                If CLN__STD.NTSCDate(drContro(i).Item("ec_datini")).ToShortDateString <> CLN__STD.NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString Then
                  drContro(i).Item("ec_datini") = dttET.Rows(0).Item("et_datdoc")
                  drContro(i).AcceptChanges()
                End If

            End Select

          End If

          ' Each dimension marked S on either account must be present on the row: centre, job and
          ' division must be non-zero, and the line/family must be non-blank.
          If (dtCoanag.Rows(0).Item("ac_richcena").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richcena").ToString.ToUpper = "S") _
            And CLN__STD.NTSCInt(drContro(i).Item("ec_codcena")) = 0 Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129270519476562500, " del centro di costo/ricavo.")))
            TestPreSalvaTestord_CheckCa2 = False
            Exit Try
          End If


          If (dtCoanag.Rows(0).Item("ac_richcomm").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richcomm").ToString.ToUpper = "S") _
             And CLN__STD.NTSCInt(drContro(i).Item("ec_commeca")) = 0 Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129270519490800781, " della commessa.")))
            TestPreSalvaTestord_CheckCa2 = False
            Exit Try
          End If

          If (dtCoanag.Rows(0).Item("ac_richcfam").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richcfam").ToString.ToUpper = "S") _
               And CLN__STD.NTSCStr(drContro(i).Item("ec_codcfam")).Trim = "" Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129270519350644531, " della linea/famiglia.")))
            TestPreSalvaTestord_CheckCa2 = False
            Exit Try
          End If

          If (dtCoanag.Rows(0).Item("ac_richdivi").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richdivi").ToString.ToUpper = "S") _
               And CLN__STD.NTSCInt(drContro(i).Item("ec_coddivi")) = 0 Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129270519764716797, " della divisione.")))
            TestPreSalvaTestord_CheckCa2 = False
            Exit Try
          End If

          ' The customer is read from the document header, not from the row; the row number in the
          ' message only points to the account that asks for it.
          If (dtCoanag.Rows(0).Item("ac_richcli").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richcli").ToString.ToUpper = "S") _
                And CLN__STD.NTSCInt(dttET.Rows(0).Item("et_codcli")) = 0 Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270520103916015, "ATTENZIONE. la gestione della 'contabilità analitica duplice contabile' richiede l'indicazione del cliente di CA in testata documento (il dato è richiesto dalla contropartita di CA indicata sulla riga |" & drContro(i).Item("ec_riga").ToString & "|.")))
            TestPreSalvaTestord_CheckCa2 = False
            Exit Try
          End If


          'Ricavo lo stabilimento previsto dal magazzino della riga in analisi
          bAccLibero = False

          ' The plant is taken from the warehouse of the line through TABMAGA: ec_magaz on pass 1,
          ' ec_magaz2 on pass 2. nCodstab holds that plant code, and the centre check below reads
          ' it.
          If dtCoanag.Rows(0).Item("ac_richstab").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richstab").ToString.ToUpper = "S" Then
            nCodstab = 0

            If k = 1 Then
              ' The first TABMAGA row for the warehouse code gives the plant, and a zero plant
              ' blocks the save.
              nCodstab = CLN__STD.NTSCInt(dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & CLN__STD.NTSCInt(drContro(i).Item("ec_magaz")).ToString)(0).Item("tb_codstab"))
            Else
              nCodstab = CLN__STD.NTSCInt(dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & CLN__STD.NTSCInt(drContro(i).Item("ec_magaz2")).ToString)(0).Item("tb_codstab"))
            End If

            ' bAccLibero only records whether a plant was found for the row's warehouse.
            If nCodstab <> 0 Then bAccLibero = True

            If Not bAccLibero Then
              Me.ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 129271328571367187, " dello stabilimento/filiale/negozio ma nella tabella dei magazzini, per i magazzini indicati nella riga in analisi, non è riportato tale dato.")))
              TestPreSalvaTestord_CheckCa2 = False
              Exit Try
            End If
          End If

          'Test sulle richieste sui conti coinvolti
          If CLN__STD.NTSCInt(drContro(i).Item("ec_codcena")) <> 0 _
               And (dtCoanag.Rows(0).Item("ac_richcena").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richcena").ToString.ToUpper <> "N") Then

            If (CLN__STD.NTSCInt(drContro(i).Item("ec_commeca")) <> 0 _
                  And (dtCoanag.Rows(0).Item("ac_richcomm").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richcomm").ToString.ToUpper <> "N")) _
               Or (CLN__STD.NTSCStr(drContro(i).Item("ec_codcfam")).Trim <> "" _
                  And (dtCoanag.Rows(0).Item("ac_richcfam").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richcfam").ToString.ToUpper <> "N")) _
               Or (CLN__STD.NTSCInt(drContro(i).Item("ec_coddivi")) <> 0 _
                  And (dtCoanag.Rows(0).Item("ac_richdivi").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richdivi").ToString.ToUpper <> "N")) _
               Or (CLN__STD.NTSCInt(dttET.Rows(0).Item("et_codcli")) <> 0 _
                  And (dtCoanag.Rows(0).Item("ac_richcli").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richcli").ToString.ToUpper <> "N")) _
               Or (nCodstab <> 0 _
                  And (dtCoanag.Rows(0).Item("ac_richstab").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richstab").ToString.ToUpper <> "N")) _
               Or (dtCoanag.Rows(0).Item("ac_richarti").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richarti").ToString.ToUpper <> "N") Then

              ' GetTipcenaCa2 returns the type of the row's centre in CA, which decides the block
              ' below.
              strTipcena = oCldGsor.GetTipcenaCa2(strDittaCorrente, CLN__STD.NTSCInt(drContro(i).Item("ec_codcena")))

              If strTipcena <> "P" And strTipcena <> "*" Then
                ' strRigaCarico names the linked load row, and sMsgPreMsg is replaced here with
                ' the explanation of the centre-type rule.
                strRigaCarico = oApp.Tr(Me, 129351511824082031, " di scarico collegata alla riga di carico |" & drContro(i).Item("ec_rigaor").ToString & "| ")
                sMsgPreMsg = oApp.Tr(Me, 130385101088266703, "se si indica Commessa o Linea/famiglia o Divisione o Stabilimento/filiale/negozio o Cliente o Articolo (e tale dato risulta obbligatorio o facontativo nell'anagrafica del sottoconto di CA|" & dtCoanag.Rows(0).Item("ac_conto").ToString & "| / |" & dtCoanagContr.Rows(0).Item("ac_conto").ToString & "|) l'eventuale centro indicato deve essere di tipo 'Principale'")
                ' The load-row reference in strRigaCarico is added only for "H" documents.
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129351509737929687, "ATTENZIONE: Riga |" & drContro(i).Item("ec_riga").ToString & "|") & IIf(dttET.Rows(0).Item("et_tipork").ToString = "H", strRigaCarico, "").ToString & ": " & vbCrLf & sMsgPreMsg))
                TestPreSalvaTestord_CheckCa2 = False
                Exit Try
              End If

            End If

          End If

        Next
      Next

      'ulteriori test delegati a funzioni esterne
      If Not TestPreSalvaTestord_CheckCa2_Lavorazioni(nCausMag, nEsist, sRichcena, nCodcacalv) Then
        TestPreSalvaTestord_CheckCa2 = False
        Exit Try
      End If

      If Not TestPreSalvaTestord_CheckCa2_SpesePiede() Then
        TestPreSalvaTestord_CheckCa2 = False
        Exit Try
      End If

      ' True is assigned only here and at the early exits, so any path that raises a blocking
      ' message returns False.
      TestPreSalvaTestord_CheckCa2 = True

    Catch ex As Exception
      ' On an exception the error is either rethrown as NTSException or sent as a remote event; in
      ' the second case the function returns False, because no path that can still throw has
      ' assigned True.
      If CLN__STD.GestErrorCallThrow Then
        Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))

      Else
        ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    Finally
      ' Clearing the cached CA accounts in Finally runs on every exit path, so the next call
      ' starts with empty caches and reloads them.
      dtCoanag.Clear()
      dtCoanagContr.Clear()
    End Try

  End Function


End Class
