Partial Public Class CLEORGSOR

    '---------------------------------------------------------------------------------------
    ' TEST sulla contabilita' analitica per DUPLICE CONTABILITA' delle spese di piede: per le spese
    ' accessorie (et_speacc) e di imballo (et_speimb), con la contropartita indicata per ciascuna in
    ' 'personalizzazione CA per ditta', gli stessi controlli che TestPreSalvaTestord_CheckCa2 fa per
    ' una riga, con i dati della testata (centro, commessa, linea/famiglia, divisione, cliente,
    ' magazzini) al posto di quelli della riga. Le spese sono di competenza della data del documento.
    '---------------------------------------------------------------------------------------
    Public Overridable Function TestPreSalvaTestord_CheckCa2_SpesePiede() As Boolean
        ' The three arrays are parallel and indexed together by i: index 0 pairs the header field
        ' et_speacc with the counterpart field tb_covespeacc and its label, and index 1 does the
        ' same for et_speimb. Another expense type needs an entry at the same position in all
        ' three.
        Dim strSpese() As String = {"et_speacc", "et_speimb"}
        Dim strContrSpese() As String = {"tb_covespeacc", "tb_covespeimb"}
        Dim strDescrSpese() As String = {oApp.Tr(Me, 134418537703835632, "spese accessorie"), oApp.Tr(Me, 134418537705070199, "spese di imballo")}
        ' dtTabelle is refilled by each ValCodiceDb lookup on tipology and causals, so every value
        ' is read right after its own lookup. dtCoanag receives the CA account and dtCoanagContr
        ' the 'giro' account, and all later checks read row 0 of both.
        Dim dtTabelle As New DataTable
        Dim dtCoanag As New DataTable
        Dim dtCoanagContr As New DataTable
        Dim drContocont As DataRow() = Nothing
        Dim drMaga As DataRow() = Nothing
        Dim dtrET As DataRow = Nothing
        Dim nCausMag As Integer = 0
        ' Both start as a blank space, which trims to "". If a causal is not found, its pass is
        ' skipped at the top of the inner loop.
        Dim sRichcena As String = " "
        Dim sRichcomm As String = " "
        Dim nCausCollegata As Integer = 0
        Dim nCaContr As Integer = 0
        Dim nContrControNew As Integer = 0
        Dim nControp As Integer = 0
        Dim nCont As Integer = 0
        Dim nContrIndex As Integer = 0
        Dim nContrConto As Integer = 0
        Dim nContrContro As Integer = 0
        Dim nCodstab As Integer = 0
        Dim strTipcena As String = ""
        Dim sMsgPreMsg As String = ""

        Try
            ' The header is row 0 of dttET. An empty table makes this line raise, which the Catch
            ' reports, and the method then returns False.
            dtrET = dttET.Rows(0)

            'Causale di magazzino della tipologia e sua causale collegata, come per le righe
            oCldGsor.ValCodiceDb(dtrET.Item("et_tipobf").ToString, strDittaCorrente, "TABTPBF", "N", "", dtTabelle)
            ' If the tipology is missing or has no causal, nCausMag stays 0 and neither causal is
            ' read. sRichcena then stays blank, pass 1 is skipped, and the method reaches Return
            ' True with nothing checked.
            If dtTabelle.Rows.Count > 0 Then nCausMag = NTSCInt(dtTabelle.Rows(0).Item("tb_tcaumag"))
            ' AndAlso stops the lookup for causal 0. The main causal's tb_testci enables pass 1,
            ' and its tb_codcacadd becomes the CA causal for that pass.
            If nCausMag > 0 AndAlso oCldGsor.ValCodiceDb(nCausMag.ToString, strDittaCorrente, "TABCAUM", "N", "", dtTabelle) Then
                sRichcena = NTSCStr(dtTabelle.Rows(0).Item("tb_testci"))
                nCausCollegata = NTSCInt(dtTabelle.Rows(0).Item("tb_causec"))
                nCaContr = NTSCInt(dtTabelle.Rows(0).Item("tb_codcacadd"))
            End If
            ' The linked causal plays the same role for pass 2. Its tb_testci enables the pass,
            ' and its tb_codcacadd is the CA causal checked there.
            If nCausCollegata > 0 AndAlso oCldGsor.ValCodiceDb(nCausCollegata.ToString, strDittaCorrente, "TABCAUM", "N", "", dtTabelle) Then
                sRichcomm = NTSCStr(dtTabelle.Rows(0).Item("tb_testci"))
                nContrControNew = NTSCInt(dtTabelle.Rows(0).Item("tb_codcacadd"))
            End If

            ' Each expense is checked independently. The first failing check ends the whole method
            ' with False, so later expenses are not examined.
            For i As Integer = 0 To strSpese.Length - 1

                'Spesa non indicata: nulla da rilevare in CA
                If NTSCDec(dtrET.Item(strSpese(i))) = 0 Then Continue For

                ' Pass 1 checks the main causal with the counterpart's tb_concova and et_magaz, pass
                ' 2 (only with a linked causal) the linked one with tb_concova2 and et_magaz2.
                For k As Integer = 1 To If(nCausCollegata <> 0, 2, 1)

                    ' A pass runs only when tb_testci of its causal is non-blank. For example, a
                    ' linked causal with a blank tb_testci means only pass 1 is checked.
                    If k = 1 And sRichcena.Trim = "" Then Continue For
                    If k = 2 And sRichcomm.Trim = "" Then Continue For

                    ' The counterpart code comes from row 0 of dttPecx and is the same for both
                    ' passes. A missing row or 0 code leads to the "no existing counterpart"
                    ' message unless TABCOVE has such a row.
                    nControp = NTSCInt(dttPecx.Rows(0).Item(strContrSpese(i)))
                    ' The filter is built by concatenating the integer code. A value of 12 gives
                    ' "tb_codcove = 12", and only the first match is used below.
                    drContocont = dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & nControp.ToString)
                    If drContocont.Length = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418537706304766, "ATTENZIONE: il documento contiene |" & strDescrSpese(i) & "| da rilevare in CA ma in 'personalizzazione CA per ditta' non è indicata una contropartita esistente da utilizzare per tali spese.")))
                        Return False
                    End If

                    'Come per le righe: contropartita non rilevata in CA
                    If NTSCInt(drContocont(0).Item("tb_concove")) <> 0 And NTSCStr(drContocont(0).Item("xx_flci")).Trim = "" Then Continue For
                    ' The counterpart is skipped in two cases: it has a CG account but a blank
                    ' xx_flci, or it has neither a CG account nor a CA account for pass 1. Note
                    ' that the second test looks at tb_concova even during pass 2.
                    If NTSCInt(drContocont(0).Item("tb_concove")) = 0 And NTSCInt(drContocont(0).Item("tb_concova")) = 0 Then Continue For

                    ' nCont (CG account) and nContrContro (giro account) are the same in both
                    ' passes. Only the CA causal and the CA account switch between pass 1 and pass
                    ' 2.
                    nCont = NTSCInt(drContocont(0).Item("tb_concove"))
                    nContrContro = NTSCInt(drContocont(0).Item("tb_concovag"))
                    If k = 1 Then
                        nContrIndex = nCaContr
                        nContrConto = NTSCInt(drContocont(0).Item("tb_concova"))
                    Else
                        nContrIndex = nContrControNew
                        nContrConto = NTSCInt(drContocont(0).Item("tb_concova2"))
                    End If

                    ' The checks run in a fixed order: CA causal, CA account, that account in
                    ' ANAGCA, giro account, and that account in ANAGCA. The two ANAGCA lookups
                    ' fill dtCoanag and dtCoanagContr, which every test below reads at row 0, so
                    ' these lookups must succeed first.
                    If nContrIndex = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418537707539333, "ATTENZIONE: le |" & strDescrSpese(i) & "| del documento sono da rilevare in CA ma nella tabelle delle causali di magazzino non è indicata la causale di Contabilità analitica da utilizzare")))
                        Return False
                    End If

                    If nContrConto = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418537708773900, "ATTENZIONE! Le |" & strDescrSpese(i) & "| del documento sono da rilevare in CA ma, nella tabella delle contropartite vendite, per il codice |" & nControp.ToString & "| non è indicata la contropartita di CA da utilizzare.")))
                        Return False
                    End If

                    ' The lookup against the CA chart of accounts also loads the account's flags
                    ' into dtCoanag.
                    If Not oCldGsor.ValCodiceDb(nContrConto.ToString, strDittaCorrente, "ANAGCA", "N", "", dtCoanag) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418537710008467, "ATTENZIONE: le |" & strDescrSpese(i) & "| del documento sono da rilevare in CA sul conto |" & nContrConto.ToString & "| che non risulta essere presente nel piano dei conti di CA. (Contropartita |" & nControp.ToString & "|)")))
                        Return False
                    End If

                    If nContrContro = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418537711243034, "ATTENZIONE! Le |" & strDescrSpese(i) & "| del documento sono da rilevare in CA ma, nella tabella delle contropartite vendite, per il codice |" & nControp.ToString & "| non è indicata la contropartita di 'giro' da utilizzare.")))
                        Return False
                    End If

                    ' This loads the giro account's flags into dtCoanagContr, which are paired
                    ' with dtCoanag in every flag test below.
                    If Not oCldGsor.ValCodiceDb(nContrContro.ToString, strDittaCorrente, "ANAGCA", "N", "", dtCoanagContr) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418537712477601, "ATTENZIONE: le |" & strDescrSpese(i) & "| del documento sono da rilevare in CA sul conto |" & nContrContro.ToString & "| che non risulta essere presente nel piano dei conti di CA. (Contropartita |" & nControp.ToString & "|)")))
                        Return False
                    End If

                    ' This prefix names the CA causal, account and giro account. Each following
                    ' message appends what is missing. The client check below builds its own full
                    ' message instead.
                    sMsgPreMsg = oApp.Tr(Me, 134418537713712168, "ATTENZIONE. Sulle |" & strDescrSpese(i) & "| è richiesta dalla 'contabilità analitica duplice contabile' (causale di CA |" & nContrIndex.ToString & "|, conto |" & nContrConto.ToString & "|, contropartita |" & nContrContro.ToString & "|) l'indicazione")

                    ' The comparison runs only when a CG account exists. xx_accperi on the
                    ' counterpart must equal ac_accperi on both CA accounts, ignoring case. For
                    ' example, "D"/"d"/"D" passes, while "D"/"D"/"N" fails.
                    If nCont <> 0 Then
                        If NTSCStr(drContocont(0).Item("xx_accperi")).ToUpper <> dtCoanag.Rows(0).Item("ac_accperi").ToString.ToUpper _
                             Or NTSCStr(drContocont(0).Item("xx_accperi")).ToUpper <> dtCoanagContr.Rows(0).Item("ac_accperi").ToString.ToUpper Then
                            ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 134418537714946735, " del 'RICHIEDI DATE' non è lo stesso sui conti coinvolti (conto CG |" & nCont.ToString & "|).")))
                            Return False
                        End If
                    End If

                    ' The expenses start and end on the document date: a "S" (period) account
                    ' refuses them as a row with equal dates; "D" and "N" accept the document date.
                    If dtCoanag.Rows(0).Item("ac_accperi").ToString.ToUpper = "S" Then
                        ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 134418537716181302, " di un periodo di competenza, ma le spese di piede sono di competenza della sola data del documento (i conti di CA sono gestiti a PERIODO di competenza economica).")))
                        Return False
                    End If

                    ' Each dimension is required when either of the two accounts marks it "S". The
                    ' header must then hold a non-zero code, or for line/family a non-blank
                    ' string. For example, et_codcena 0 with ac_richcena "S" on the giro account
                    ' only is still refused.
                    If (dtCoanag.Rows(0).Item("ac_richcena").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richcena").ToString.ToUpper = "S") _
                         And NTSCInt(dtrET.Item("et_codcena")) = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 134418537717415869, " del centro di costo/ricavo in testata.")))
                        Return False
                    End If

                    If (dtCoanag.Rows(0).Item("ac_richcomm").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richcomm").ToString.ToUpper = "S") _
                         And NTSCInt(dtrET.Item("et_commeca")) = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 134418537718650436, " della commessa in testata.")))
                        Return False
                    End If

                    If (dtCoanag.Rows(0).Item("ac_richcfam").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richcfam").ToString.ToUpper = "S") _
                         And NTSCStr(dtrET.Item("et_codcfam")).Trim = "" Then
                        ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 134418537719885003, " della linea/famiglia in testata.")))
                        Return False
                    End If

                    If (dtCoanag.Rows(0).Item("ac_richdivi").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richdivi").ToString.ToUpper = "S") _
                         And NTSCInt(dtrET.Item("et_coddivi")) = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 134418537721119570, " della divisione in testata.")))
                        Return False
                    End If

                    ' The client check appends no suffix to sMsgPreMsg; it builds a standalone
                    ' message naming the expense.
                    If (dtCoanag.Rows(0).Item("ac_richcli").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richcli").ToString.ToUpper = "S") _
                         And NTSCInt(dtrET.Item("et_codcli")) = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418537722354137, "ATTENZIONE. la gestione della 'contabilità analitica duplice contabile' richiede l'indicazione del cliente di CA in testata documento (il dato è richiesto dalla contropartita di CA delle |" & strDescrSpese(i) & "|).")))
                        Return False
                    End If

                    'Stabilimento del magazzino di testata: et_magaz al passo 1, et_magaz2 al passo 2
                    nCodstab = 0
                    ' nCodstab is reset just before, so when the header warehouse is 0 or missing
                    ' from TABMAGA, the plant is 0 rather than a value left from the previous pass
                    ' or expense. The warehouse is et_magaz in pass 1 and et_magaz2 in pass 2.
                    drMaga = dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & NTSCInt(dtrET.Item(If(k = 1, "et_magaz", "et_magaz2"))).ToString)
                    If drMaga.Length > 0 Then nCodstab = NTSCInt(drMaga(0).Item("tb_codstab"))
                    ' The plant can only come from the warehouse table, so the message points
                    ' there rather than to the header.
                    If (dtCoanag.Rows(0).Item("ac_richstab").ToString.ToUpper = "S" Or dtCoanagContr.Rows(0).Item("ac_richstab").ToString.ToUpper = "S") _
                         And nCodstab = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", sMsgPreMsg & oApp.Tr(Me, 134418537723588704, " dello stabilimento/filiale/negozio ma nella tabella dei magazzini, per il magazzino indicato in testata, non è riportato tale dato.")))
                        Return False
                    End If

                    ' With another dimension given and not refused ("N") by the accounts, the centre must be
                    ' principal; unlike a row, the expenses carry no article, so the article term is left out.
                    If NTSCInt(dtrET.Item("et_codcena")) <> 0 _
                         And (dtCoanag.Rows(0).Item("ac_richcena").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richcena").ToString.ToUpper <> "N") Then
                        ' The centre type is checked only when some other dimension is present and
                        ' at least one account has a flag other than "N" for it. For example,
                        ' centre 5 with commessa 12 and ac_richcomm "S" on one account requires
                        ' the centre type check. The same centre with commessa 12 but both
                        ' accounts at "N" for commessa (and no other dimension set) skips it.
                        If (NTSCInt(dtrET.Item("et_commeca")) <> 0 _
                              And (dtCoanag.Rows(0).Item("ac_richcomm").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richcomm").ToString.ToUpper <> "N")) _
                           Or (NTSCStr(dtrET.Item("et_codcfam")).Trim <> "" _
                              And (dtCoanag.Rows(0).Item("ac_richcfam").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richcfam").ToString.ToUpper <> "N")) _
                           Or (NTSCInt(dtrET.Item("et_coddivi")) <> 0 _
                              And (dtCoanag.Rows(0).Item("ac_richdivi").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richdivi").ToString.ToUpper <> "N")) _
                           Or (NTSCInt(dtrET.Item("et_codcli")) <> 0 _
                              And (dtCoanag.Rows(0).Item("ac_richcli").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richcli").ToString.ToUpper <> "N")) _
                           Or (nCodstab <> 0 _
                              And (dtCoanag.Rows(0).Item("ac_richstab").ToString.ToUpper <> "N" Or dtCoanagContr.Rows(0).Item("ac_richstab").ToString.ToUpper <> "N")) Then

                            ' The type is read for the header centre only, since the expenses have
                            ' no row-level centre.
                            strTipcena = oCldGsor.GetTipcenaCa2(strDittaCorrente, NTSCInt(dtrET.Item("et_codcena")))
                            ' Only "P" and "*" are accepted. Any other returned type, including an
                            ' empty string, produces the 'Principale' message naming both CA
                            ' accounts.
                            If strTipcena <> "P" And strTipcena <> "*" Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418537724823271, "ATTENZIONE: |" & strDescrSpese(i) & "|: " & vbCrLf & "se si indica Commessa o Linea/famiglia o Divisione o Stabilimento/filiale/negozio o Cliente (e tale dato risulta obbligatorio o facoltativo nell'anagrafica del sottoconto di CA |" & dtCoanag.Rows(0).Item("ac_conto").ToString & "| / |" & dtCoanagContr.Rows(0).Item("ac_conto").ToString & "|) il centro indicato in testata deve essere di tipo 'Principale'")))
                                Return False
                            End If
                        End If
                    End If

                Next
            Next

            ' True is returned when every enabled pass of every non-zero expense passed its
            ' checks, and also when all of them were skipped.
            Return True

        Catch ex As Exception
            ' GestErrorCallThrow chooses between rethrowing the formatted error as NTSException
            ' and sending it as a remote event. Only the second path reaches Return False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        End Try
    End Function

End Class
