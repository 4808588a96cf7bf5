' Checks an order or commitment document before it is saved and returns True only if every check
' passes. The header is row 0 of dttET and the lines are the rows of dttEC. Checks run in a fixed
' order and the first failure raises a translated remote event and returns False, so later checks
' and side effects are skipped. Some warnings use MSG_NOYES prompts, and only a "NO" answer stops
' the save. The method also writes et_flevas on the header. The scratch table dttAnadita is reused
' by several lookups along the way.
Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU

    Public Overridable Function TestPreSalvaTestord() As Boolean
        Dim i As Integer = 0
        Dim bTestSottoCostoEseguito As Boolean = False
        Dim dRigheEC() As DataRow = Nothing
        Dim strCampo As String = ""
        Dim NTSMsg As NTSEventArgs = Nothing

        ' Starts at 1900-01-01 so it always holds a value, and GetDatdocLastOrd replaces it only
        ' when the date-order check runs.
        Dim datUltimoOrdine As DateTime = NTSCDate(IntSetDate("01/01/1900"))
        ' The same scratch table receives the client, company-settings, processing, payment and
        ' article lookups in turn, and it is cleared after some of them.
        Dim dttAnadita As New DataTable
        Dim grpANAGRA As CLEGROUPBY = Nothing
        Dim dttRAGGR As New DataTable
        Dim bRAGGR As Boolean = False
        Dim strPrimoArticoloNonCodicatoDiverso As String = ""

        Try
            If bInUnload Then Return False

            ' The standard checks run before any order-specific rule, and their failure alone
            ' blocks the save.
            If Not TestPreSalvaSTD() Then Return False

            ' Either flag skips the year check. For example, an et_anno one lower than the year of
            ' et_datdoc is rejected.
            If Not bDisabilitaCheckAnnoData And Not bInCreaDocDaGnor Then
                If NTSCInt(dttET.Rows(0)("et_anno")) <> NTSCDate(dttET.Rows(0)("et_datdoc")).Year Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222100000000, "La data del documento non è inclusa nell'anno indicato")))
                    Return False
                End If
            End If

            ' Type "X" needs a non-zero et_magaz2, and the next check also requires it to differ
            ' from et_magaz.
            If NTSCInt(dttET.Rows(0)("et_magaz2")) = 0 And dttET.Rows(0)("et_tipork").ToString = "X" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222100625000, _
                    "Il codice magazzino 2 è obbligatorio per i documenti di trasferimento: inserirlo prima di salvare")))
                Return False
            End If

            If NTSCInt(dttET.Rows(0)("et_magaz")) = NTSCInt(dttET.Rows(0)("et_magaz2")) And dttET.Rows(0)("et_tipork").ToString = "X" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128526530225436000, _
                    "Il codice magazzino deve essere diverso dal magazzino 2 per i documenti di trasferimento: modificarli prima di salvare")))
                Return False
            End If

            ' Type "H" cannot be saved with a zero et_magimp.
            If NTSCInt(dttET.Rows(0)("et_magimp")) = 0 And dttET.Rows(0)("et_tipork").ToString = "H" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222100781250, _
                    "Il codice magazzino impegni è obbligatorio per i documenti di produzione: inserirlo prima di salvare")))
                Return False
            End If

            ' This applies only to new documents, so an existing one whose et_conto equals
            ' lConclpriv passes.
            If bNew And NTSCInt(dttET.Rows(0)("et_conto")) = lConclpriv Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523173687597500, "Impossibile emettere ordini a clienti generici privati")))
                Return False
            End If

            ' Type "Y" never gets past this point, whatever its other values are.
            If dttET.Rows(0)("et_tipork").ToString = "Y" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128526536835630000, _
                    "Impossibile salvare un Impegno di produzione")))
                Return False
            End If

            ' This only warns. Any reply other than "NO", including an empty one, lets validation
            ' continue.
            If NTSCDate(dttET.Rows(0)("et_datcons")) < NTSCDate(dttET.Rows(0)("et_datdoc")) Then
                NTSMsg = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128526609851280000, _
                    "La data di consegna indicata in testata è inferiore alla data dell'ordine/impegno." & ControlChars.CrLf & _
                    "Proseguire ugualmente?"))
                ThrowRemoteEvent(NTSMsg)
                If NTSMsg.RetValue = "NO" Then Return False
            End If

            ' For every type except "Q", et_flevas becomes "S" when no line has ec_flevas 'C',
            ' otherwise "N". For example, three lines with one 'C' give "N".
            If NTSCStr(dttET.Rows(0)("et_tipork")) <> "Q" Then
                If dttEC.Select("ec_flevas = 'C'").Length = 0 Then
                    dttET.Rows(0)("et_flevas") = "S"
                Else
                    dttET.Rows(0)("et_flevas") = "N"
                End If
            End If

            'Notifica (ma senza bloccare l'utente) se il cliente è cmq segnalato come bloccato
            If bSegnalaCreazOrdiniCliFornBloccati Then
                ' The client row is loaded by et_conto. Values "B" and "N" of an_blocco produce no
                ' message, and any other value is described through DescrBlocco without returning
                ' False.
                oCldGsor.ValCodiceDb(dttET.Rows(0)("et_conto").ToString, strDittaCorrente, "ANAGRA", "N", "", dttAnadita)
                If NTSCStr(dttAnadita.Rows(0)("an_blocco")) <> "B" And NTSCStr(dttAnadita.Rows(0)("an_blocco")) <> "N" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128969001048609200, _
                        "Attenzione! Cliente con blocco |" & DescrBlocco(NTSCStr(dttAnadita.Rows(0)("an_blocco"))) & _
                        "| indicato in anagrafica. Si procede comunque alla creazione dell'ordine/impegno.")))
                End If
                ' The table is emptied so that later lookups into it don't see the client row.
                dttAnadita.Clear()
            End If

            ' The job-number check is skipped for types Q, $ and V. It is also skipped for R and #
            ' when both bGenNumCommecaAutR flags are set, which is why that Then branch is empty.
            If dttET.Rows(0).Item("et_tipork").ToString <> "Q" And dttET.Rows(0).Item("et_tipork").ToString <> "$" _
                    And dttET.Rows(0).Item("et_tipork").ToString <> "V" Then

                If (dttET.Rows(0).Item("et_tipork").ToString = "R" Or dttET.Rows(0).Item("et_tipork").ToString = "#") _
                            And bGenNumCommecaAutR And bGenNumCommecaAutR_AllaFine Then
                Else
                    If Not bDisabilitaCheckCommesse Then
                        ' Any line whose xxo_gescomm is not 'N' must carry a non-zero ec_commeca,
                        ' and only the first offending line is named in the message.
                        dRigheEC = dttEC.Select("xxo_gescomm <> 'N' AND ec_commeca = 0")
                        If dRigheEC.Length > 0 Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128763308308140000, "L'articolo |" & _
                                                        UCase(NTSCStr(dRigheEC(0).Item("ec_codart"))) & "| nella riga |" & _
                                                        dRigheEC(0).Item("ec_riga").ToString & _
                                                        "| è gestito a commessa e non è indicato nessun numero di commessa")))
                            Return False
                        End If

                        ' Production documents apply the same rule to the lines in dttECIMP.
                        If dttET.Rows(0).Item("et_tipork").ToString = "H" Then
                            dRigheEC = dttECIMP.Select("xxo_gescomm <> 'N' AND ec_commeca = 0")
                            If dRigheEC.Length > 0 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128763308320776000, "L'articolo |" & _
                                                            UCase(NTSCStr(dRigheEC(0).Item("ec_codart"))) & "| nella riga |" & _
                                                            dRigheEC(0).Item("ec_riga").ToString & _
                                                            "| degli IMPEGNI DI PRODUZIONE è gestito a commessa e non è indicato nessun numero di commessa")))
                                Return False
                            End If
                        End If
                    End If
                End If
            End If

            ' The flag starts True and is cleared unless three things hold: the mode for the
            ' current new or modify state is A, P or B; strTestSottoCostoQuando is B or C; and the
            ' type is R, Q or #. For example, a new "R" document with mode "P" and Quando "C"
            ' keeps it True, while type "H" clears it.
            bTestSottoCostoEseguito = True
            If ((strTestSottoCosto = "A" Or strTestSottoCosto = "P" Or strTestSottoCosto = "B") And bNew) _
                    Or ((strTestSottoCostoModifica = "A" Or strTestSottoCostoModifica = "P" _
                            Or strTestSottoCostoModifica = "B") And Not bNew) Then
                If strTestSottoCostoQuando <> "B" And strTestSottoCostoQuando <> "C" Then
                    bTestSottoCostoEseguito = False
                Else
                    If dttET.Rows(0)("et_tipork").ToString = "R" Or dttET.Rows(0)("et_tipork").ToString = "Q" Or dttET.Rows(0)("et_tipork").ToString = "#" Then
                    Else
                        bTestSottoCostoEseguito = False
                    End If
                End If
            Else
                bTestSottoCostoEseguito = False
            End If

            If bTestSottoCostoEseguito Then
                ' New documents pass strTestSottoCosto as the mode and existing ones pass
                ' strTestSottoCostoModifica.
                If bNew Then
                    strCampo = strTestSottoCosto
                Else
                    strCampo = strTestSottoCostoModifica
                End If

                ' The password is read from the company settings only while the cached value is
                ' empty, and it is stored upper-cased.
                If strTestSottoPWD = "" Then
                    strTestSottoPWD = UCase(oCldGsor.GetSettingBusDitt(strDittaCorrente, "Bsorgsor", "Opzioni", ".", "TestSottoCostoPWD", "NTS", " ", "NTS"))
                End If

                If strTestSottoCostoQuando = "B" Or strTestSottoCostoQuando = "C" Then
                    ' Lines with ec_flkit 'A' or 'T' are left out. Each remaining line is tested
                    ' with its own discounts plus the header discounts and payment discount, and
                    ' the first line that fails stops the save.
                    dRigheEC = dttEC.Select("ec_flkit <> 'A' AND ec_flkit <> 'T' ")
                    For Each drEC As DataRow In dRigheEC
                        If TestSottoCostoSTD(drEC.Item("ec_codart").ToString, _
                                NTSCInt(drEC.Item("ec_fase")), NTSCDec(drEC.Item("ec_quant")), _
                                NTSCDec(drEC.Item("ec_prezzo")), NTSCDate(dttET.Rows(0)("et_datdoc")), _
                                NTSCInt(dttET.Rows(0)("et_valuta")), NTSCDec(drEC.Item("ec_scont1")), _
                                NTSCDec(drEC.Item("ec_scont2")), NTSCDec(drEC.Item("ec_scont3")), _
                                NTSCDec(drEC.Item("ec_scont4")), NTSCDec(drEC.Item("ec_scont5")), _
                                NTSCDec(drEC.Item("ec_scont6")), NTSCDec(dttET.Rows(0)("et_scont1")), _
                                NTSCDec(dttET.Rows(0)("et_scont2")), NTSCDec(dttET.Rows(0)("et_scopag")), _
                                drEC.Item("ec_flkit").ToString, strTestSottoPWD, strCampo, strTestSottoCostoTipo, _
                                strTestSottoCostoZero, strTestSottoCostoQuando, False, dTestSottoCostoRicaricoMinimo, bTestSottoCostoOscuraCosto, _
                                NTSCInt(drEC.Item("ec_riga")), NTSCInt(drEC.Item("ec_codtpro")), drEC.Item("ec_flprznet").ToString _
                                        ) = False Then
                            Return False
                        End If
                    Next
                End If
            End If

            ' The evasion check runs after the cost tests and before the final stock check. Either
            ' one failing stops the save.
            If Not TestPreSalvaTestord_CheckEvasione() Then Return False

            If Not TestPreSalvaSTD_CheckEsistFinale() Then Return False

            ' For types R and #, when bProponiQtaDaAss is set, each line with a non-zero
            ' xxo_qtadaass must pass CheckAssegnazione.
            If NTSCStr(dttET.Rows(0).Item("et_tipork")) = "R" Or NTSCStr(dttET.Rows(0).Item("et_tipork")) = "#" Then
                If bProponiQtaDaAss Then
                    dRigheEC = dttEC.Select("xxo_qtadaass <> 0")
                    For Each drEC As DataRow In dRigheEC
                        If CheckAssegnazione(drEC) = False Then
                            Return False
                        End If
                    Next
                End If
            End If

            ' The company settings row is read with strDittaCorrente as the key, and ac_flrifboi
            ' "S" turns on the economic-competence period check.
            oCldGsor.ValCodiceDb(strDittaCorrente, strDittaCorrente, "ANADITAC", "S", "", dttAnadita)
            If dttAnadita.Rows.Count > 0 Then

                If NTSCStr(dttAnadita.Rows(0).Item("ac_flrifboi")) = "S" Then

                    grpANAGRA = New CLEGROUPBY

                    dttRAGGR.Clear()
                    ' Lines are grouped by counterpart and article under the condition ec_datini
                    ' >= ec_datfin. This is the same condition used below to pick the line to
                    ' report. A grouping failure aborts the save.
                    If grpANAGRA.NTSGroupBy(dttEC, dttRAGGR, "ec_controp, ec_codart", "ec_datini >= ec_datfin", "ec_controp") = False Then Return False

                    For i = 0 To dttRAGGR.Rows.Count - 1
                        ' Groups with article "D" or a zero counterpart are skipped. bRAGGR is
                        ' read back after the call, and True means the counterpart's account
                        ' requires a valid competence period.
                        If (NTSCStr(dttRAGGR.Rows(i).Item("ec_codart")) <> "D" And (NTSCInt(dttRAGGR.Rows(i).Item("ec_controp")) <> 0)) Then
                            ' The module flag passed here is a bit test on lModuliDittaDitt.
                            If Not oCldGsor.SalvaDocumentoTestDataComp(strDittaCorrente, NTSCInt(dttRAGGR.Rows(i).Item("ec_controp")), CBool(lModuliDittaDitt And 128), bRAGGR) Then Return False
                            If bRAGGR Then
                                ' The first matching line for the counterpart is named in the
                                ' message.
                                dRigheEC = dttEC.Select("ec_codart <> 'D' AND ec_datini >= ec_datfin AND ec_controp = " & NTSCInt(dttRAGGR.Rows(i).Item("ec_controp")).ToString)
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667211955781250, "La riga |" & dRigheEC(0).Item("ec_riga").ToString & _
                                    "| (articolo |" & dRigheEC(0).Item("ec_codart").ToString & "|) " & ControlChars.CrLf & _
                                    "possiede una contropartita il cui codice conto (di CG e/o CA) richiede obbligatoriamente l'indicazione di un periodo competenza economica valido " & ControlChars.CrLf & _
                                    "('Data inizio comp. economica' deve essere inferiore alla 'data fine comp. economica')")))
                                Return False
                            End If
                        End If
                    Next
                End If
            End If

            ' This runs only for new documents that are not import/export and when the check is
            ' not disabled. It compares against the latest et_datdoc of the same type, year and
            ' series, and a later existing date triggers a yes/no prompt.
            If bNew And Not bDisabilitaCheckDateAnteriori And Not bNuovoDaImportExport Then
                datUltimoOrdine = oCldGsor.GetDatdocLastOrd(strDittaCorrente, _
                                                            NTSCStr(dttET.Rows(0)("et_tipork")), _
                                                            NTSCInt(dttET.Rows(0)("et_anno")), NTSCStr(dttET.Rows(0)("et_serie")))
                If datUltimoOrdine > NTSCDate(dttET.Rows(0)("et_datdoc")) Then
                    NTSMsg = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128534209815262000, _
                        "Attenzione!" & ControlChars.CrLf & _
                        "Esiste un documento precedente a quello che si vuole inserire" & ControlChars.CrLf & _
                        "(a parità di tipoligia, anno e serie), con data |'" & _
                            datUltimoOrdine.ToShortDateString() & "'|," & ControlChars.CrLf & _
                        "posteriore a quella di testata |'" & NTSCDate(dttET.Rows(0)("et_datdoc")).ToShortDateString() & "'|." & _
                            ControlChars.CrLf & ControlChars.CrLf & "Confermare comunque l'inserimento " & _
                        "dell'ordine/impegno?"))
                    ThrowRemoteEvent(NTSMsg)
                    If NTSMsg.RetValue = "NO" Then Return False
                End If
            End If

            If NTSCStr(dttET.Rows(0).Item("et_tipork")) = "H" Then
                ' Production documents run their activity check first, then the quantity,
                ' processing and TCO checks below.
                If Not TestPreSalvaTestord_CheckAttivit() Then Return False

                For Each drEC As DataRow In dttEC.Rows
                    dRigheEC = dttATTIVIT.Select("at_riga = " & NTSCInt(drEC.Item("ec_riga")).ToString & _
                                                 " AND at_qtapr <> " & _
                                                 CDblSQL(NTSCDec(drEC("ec_quant"))))
                    If dRigheEC.Length > 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128528262055850000, "La quantità indicata nella fase |" & _
                                                                      NTSCInt(dRigheEC(0)("at_fase")).ToString & "|, " & _
                                                                      "associata alla riga |" & NTSCInt(dRigheEC(0)("at_riga")).ToString & _
                                                                      "| dell'ORDINE DI LAVORAZIONE, non è uguale a quella ordinata.")))
                        Return False
                    End If
                Next

                ' This fills dttAnadita with the processings of this order that were already
                ' started or completed, each carrying lce_orriga and lce_codart.
                If oCldGsor.CheckOrdInAvlavp(strDittaCorrente, NTSCStr(dttET.Rows(0)("et_tipork")), NTSCInt(dttET.Rows(0)("et_anno")), _
                        NTSCStr(dttET.Rows(0)("et_serie")), NTSCInt(dttET.Rows(0)("et_numdoc")), dttAnadita) = False Then Return False

                If dttAnadita.Rows.Count > 0 Then
                    For Each drLavorazione As DataRow In dttAnadita.Rows
                        ' Each such processing must still have its line, and that line's article
                        ' must match lce_codart ignoring case. Otherwise the line was either
                        ' removed or its article changed.
                        dRigheEC = dttEC.Select("ec_riga = " & NTSCStr(drLavorazione("lce_orriga")))
                        If dRigheEC.Length = 0 Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130778189141065745, "ATTENZIONE: una o più lavorazioni contenute nell'ordine sono già state avviate/completate, per cui non possono essere cancellate. Vedi riga |" & NTSCStr(drLavorazione("lce_orriga")) & "|")))
                            Return False
                        Else
                            If NTSCStr(dRigheEC(0).Item("ec_codart")).ToUpper <> NTSCStr(drLavorazione("lce_codart")).ToUpper Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130778189157236572, "ATTENZIONE: una o più lavorazioni contenute nell'ordine sono già state avviate/completate, per cui l'articolo (o la fase) non può essere cambiato. Vedi riga |" & NTSCStr(drLavorazione("lce_orriga")) & "|")))
                                Return False
                            End If
                        End If
                    Next
                End If

                ' The extra TCO check runs only when bModTCO is set.
                If bModTCO Then
                    If Not TestPreSalvaTestord_CheckMotraimptc Then
                        Return False
                    End If
                End If
            End If

            ' The mixed-article rule applies from the date in strDataInibisciArticoliDiversi
            ' onward, and only when et_codpaga is non-zero.
            If strDataInibisciArticoliDiversi.Trim <> "" And IsDate(strDataInibisciArticoliDiversi) Then
                If NTSCDate(dttET.Rows(0)("et_datdoc")) >= NTSCDate(strDataInibisciArticoliDiversi) _
                        And NTSCInt(dttET.Rows(0)("et_codpaga")) <> 0 Then

                    ' i is reused here for the payment type. It stays 0 unless
                    ' nInibisciTipiArticoliDiversiTrannePagContanti is -1, and payment type 4
                    ' exempts the document.
                    i = 0
                    If nInibisciTipiArticoliDiversiTrannePagContanti = -1 Then
                        oCldGsor.ValCodiceDb(NTSCStr(dttET.Rows(0).Item("et_codpaga")), strDittaCorrente, "TABPAGA", "N", "", dttAnadita)
                        i = NTSCInt(dttAnadita.Rows(0).Item("tb_tippaga"))
                        dttAnadita.Clear()
                        dttAnadita.Dispose()
                    End If

                    If (nInibisciTipiArticoliDiversi = -1 Or nInibisciTipiArticoliDiversi = 1) And i <> 4 Then
                        ' For types R, Q and V, all articles whose type column (named by
                        ' strNomeCampoArtico) is non-blank and whose ar_stainv is "S" must share
                        ' one upper-cased type. For example, types A, A, B fail on the third line.
                        If NTSCStr(dttET.Rows(0).Item("et_tipork")) = "R" Or NTSCStr(dttET.Rows(0).Item("et_tipork")) = "Q" Or NTSCStr(dttET.Rows(0).Item("et_tipork")) = "V" Then
                            'Ciclo e ricerco tutti gli articoli non descrittivo-non codificato

                            For Each drEC As DataRow In dttEC.Rows
                                'Leggo il tipo articolo del carrello
                                If Not oCldGsor.ValCodiceDb(NTSCStr(drEC.Item("ec_codart")), strDittaCorrente, "ARTICO", "S", "", dttAnadita) Then Return False
                                ' A line whose article lookup returns no row is skipped and does
                                ' not affect the comparison.
                                If dttAnadita.Rows.Count > 0 Then
                                    If NTSCStr(dttAnadita.Rows(0).Item(strNomeCampoArtico)).Trim <> "" And _
                                        NTSCStr(dttAnadita.Rows(0).Item("ar_stainv")) = "S" Then
                                        If strPrimoArticoloNonCodicatoDiverso <> "" And strPrimoArticoloNonCodicatoDiverso <> NTSCStr(dttAnadita.Rows(0).Item(strNomeCampoArtico)).ToUpper Then
                                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129938211138583866, "Attenzione: nel documento sono presenti articoli non descrittivi di tipologia diversa tra loro. Impossibile salvare")))
                                            Return False
                                        End If
                                        ' The first qualifying type becomes the reference that the
                                        ' later lines are compared against.
                                        strPrimoArticoloNonCodicatoDiverso = NTSCStr(dttAnadita.Rows(0).Item(strNomeCampoArtico)).ToUpper
                                    End If
                                End If
                            Next

                        End If
                    End If
                End If
            End If

            ' The remaining checks run last, each able to stop the save, in this order: evasion
            ' balance, then CheckCa2, then NetProCheckOrdModifCanc.
            If Not TestPreSalvaTestord_CheckEvasioneSaldo() Then Return False

            If Not TestPreSalvaTestord_CheckCa2() Then Return False

            If NetProCheckOrdModifCanc(False) = False Then
                Return False
            End If

            Return True

        Catch ae As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as an NTSException.
            ' Otherwise it is shown as an event and the save is refused.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ae, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ae, Me)))
            Return False
        End Try

    End Function

End Class
