' Copies single offer rows into the detail table of the document being edited, builds the filter
' used to list offer rows, and picks the sort column for importing offers. ScriviRigaOff reads
' header values from the first row of dttET, appends one row to dttEC per offer row, passes it to
' the overridable ScriviRigaOff_Pers hook and then to RecordSalva. The bInImportRigheOff flag
' marks the span in which the last dttEC row belongs to the running import, so the error handler
' knows whether to remove it. Every method reports errors the same way, throwing an NTSException
' when GestErrorCallThrow says so and otherwise raising a remote event.
Imports SytaVan.CLN__STD

Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Adds one detail row built from the offer row dtrMf and returns True when it is saved or was
    ''' already present. It returns False when the hook or the save rejects the row, and in that
    ''' case the added row is deleted again.
    ''' </summary>
    Public Overridable Function ScriviRigaOff(ByRef dtrMf As DataRow) As Boolean
        Dim dtrNew As DataRow
        Dim nTabCove As Integer = 0
        Dim dtrTC() As DataRow = Nothing

        Try

            'Se la riga e' gia' stata esplosa non carica
            If dttEC.Select("ec_oqtipo = " & CStrSQL(dtrMf("mo_tipork")) & " AND ec_oqanno = " & dtrMf("mo_anno").ToString & " AND ec_oqserie = " & CStrSQL(dtrMf("mo_serie")) & " AND ec_oqnum = " & dtrMf("mo_numord").ToString & " AND ec_oqvers = " & dtrMf("mo_vers").ToString & " AND ec_oqriga = " & dtrMf("mo_riga").ToString).Length > 0 Then
                ' A repeated offer row counts as done, so the caller goes on to the next one; the
                ' flag is not yet set, and Finally only clears it.
                Return True
            End If

            bInImportRigheOff = True

            ' From here on the new row is reached as the last row of dttEC, by index, up to
            ' RecordSalva, so nothing may append to dttEC in between.
            dttEC.Rows.Add(dttEC.NewRow)
            dtrNew = dttEC.Rows(dttEC.Rows.Count - 1)

            dtrNew("codditt") = "."

            dtrNew("codditt") = strDittaCorrente
            dtrNew("ec_codart") = dtrMf("mo_codart").ToString

            dtrNew("ec_fase") = NTSCInt(dtrMf("mo_fase"))
            dtrNew("ec_descr") = dtrMf("mo_descr")
            dtrNew("ec_desint") = dtrMf("mo_desint")
            dtrNew("ec_codiva") = dtrMf("mo_codiva")
            dtrNew("ec_note") = dtrMf("mo_note")
            dtrNew("ec_stasino") = dtrMf("mo_stasino")
            dtrNew("ec_flkit") = dtrMf("mo_flkit")
            ' Kit parent rows ("A" or "S") point to their own mo_riga, and other rows take
            ' mo_ktriga. IIf reads both columns in either case, so both must exist in dtrMf.
            dtrNew("ec_ktriga") = CLN__STD.NTSCInt(IIf(dtrMf("mo_flkit").ToString = "A" Or dtrMf("mo_flkit").ToString = "S", dtrMf("mo_riga"), dtrMf("mo_ktriga")))
            dtrNew("ec_flforf") = dtrMf("mo_flforf")
            dtrNew("ec_oqtipo") = dtrMf("mo_tipork")
            dtrNew("ec_oqanno") = dtrMf("mo_anno")
            dtrNew("ec_oqserie") = dtrMf("mo_serie")
            dtrNew("ec_oqnum") = dtrMf("mo_numord")
            dtrNew("ec_oqvers") = dtrMf("mo_vers")
            dtrNew("ec_oqriga") = dtrMf("mo_riga")
            dtrNew("ec_oqsalcon") = "S"



            dtrNew("ec_codtpro") = dtrMf("mo_codtpro")
            ' A value the fresh row already holds is kept, and only an empty one takes mo_codcfam.
            If NTSCStr(dtrNew("ec_codcfam")) = "" Then dtrNew("ec_codcfam") = NTSCStr(dtrMf("mo_codcfam"))

            dtrNew("ec_misura1") = NTSCDec(dtrMf("mo_misura1"))
            dtrNew("ec_misura2") = NTSCDec(dtrMf("mo_misura2"))
            dtrNew("ec_misura3") = NTSCDec(dtrMf("mo_misura3"))
            dtrNew("ec_unmis") = NTSCStr(dtrMf("mo_unmis"))
            dtrNew("ec_colli") = NTSCDec(dtrMf("mo_colli"))
            dtrNew("ec_quant") = NTSCDec(dtrMf("mo_quant"))

            dtrNew("ec_unmis") = dtrMf("mo_unmis")
            dtrNew("ec_flprznet") = dtrMf("mo_flprznet")
            dtrNew("ec_umprz") = dtrMf("mo_umprz")
            dtrNew("ec_prezivav") = NTSCDec(dtrMf("mo_prezivav"))
            dtrNew("ec_preziva") = NTSCDec(dtrMf("mo_preziva"))
            dtrNew("ec_prezvalc") = NTSCDec(dtrMf("mo_prezvalc"))
            dtrNew("ec_prezzo") = NTSCDec(dtrMf("mo_prezzo"))
            dtrNew("ec_prelist") = NTSCDec(dtrMf("mo_prelist"))

            dtrNew("ec_scont1") = NTSCDec(dtrMf("mo_scont1"))
            dtrNew("ec_scont2") = NTSCDec(dtrMf("mo_scont2"))
            dtrNew("ec_scont3") = NTSCDec(dtrMf("mo_scont3"))
            dtrNew("ec_scont4") = NTSCDec(dtrMf("mo_scont4"))
            dtrNew("ec_scont5") = NTSCDec(dtrMf("mo_scont5"))
            dtrNew("ec_scont6") = NTSCDec(dtrMf("mo_scont6"))
            dtrNew("ec_scontp") = NTSCDec(dtrMf("mo_scontp"))
            ' The value discount is always reset to 0 rather than copied from the offer.
            dtrNew("ec_scontv") = 0

            dtrNew("ec_codrepr1") = dtrMf("mo_codrepr1")
            dtrNew("ec_codrepr2") = dtrMf("mo_codrepr2")
            dtrNew("ec_codrepr3") = dtrMf("mo_codrepr3")
            dtrNew("ec_codrepr4") = dtrMf("mo_codrepr4")
            dtrNew("ec_codrepr5") = dtrMf("mo_codrepr5")
            dtrNew("ec_codrepr6") = dtrMf("mo_codrepr6")
            dtrNew("ec_codrepr1out") = dtrMf("mo_codrepr1out")
            dtrNew("ec_codrepr2out") = dtrMf("mo_codrepr2out")
            dtrNew("ec_codrepr3out") = dtrMf("mo_codrepr3out")
            dtrNew("ec_codrepr4out") = dtrMf("mo_codrepr4out")
            dtrNew("ec_codrepr5out") = dtrMf("mo_codrepr5out")
            dtrNew("ec_codrepr6out") = dtrMf("mo_codrepr6out")
            dtrNew("ec_tiporiga") = dtrMf("mo_tiporiga")

            dtrNew("ec_flprzmod") = dtrMf("mo_flprzmod")
            dtrNew("ec_flsc1mod") = dtrMf("mo_flsc1mod")
            dtrNew("ec_flsc2mod") = dtrMf("mo_flsc2mod")
            dtrNew("ec_flsc3mod") = dtrMf("mo_flsc3mod")
            dtrNew("ec_flsc4mod") = dtrMf("mo_flsc4mod")
            dtrNew("ec_flsc5mod") = dtrMf("mo_flsc5mod")
            dtrNew("ec_flsc6mod") = dtrMf("mo_flsc6mod")
            dtrNew("ec_flprov1mod") = dtrMf("mo_flprov1mod")
            dtrNew("ec_flprov2mod") = dtrMf("mo_flprov2mod")

            dtrNew("ec_scpercdiff") = dtrMf("mo_scpercdiff")
            dtrNew("ec_prov1percdiff") = dtrMf("mo_prov1percdiff")
            dtrNew("ec_prov2percdiff") = dtrMf("mo_prov2percdiff")

            ' Delivery date: when mo_consggconf is positive, it is that many days after the
            ' document date, so 15 gives the document date plus 15 days. Otherwise it is
            ' mo_datcons if not blank, and failing that, the document date itself.
            If CLN__STD.NTSCInt(dtrMf("mo_consggconf")) > 0 Then
                dtrNew("ec_datcons") = DateAdd("d", CLN__STD.NTSCInt(dtrMf("mo_consggconf")), NTSCDate(dttET.Rows(0)("et_datdoc")))
            Else
                If NTSCStr(dtrMf("mo_datcons")).Trim <> "" Then
                    dtrNew("ec_datcons") = NTSCDate(dtrMf("mo_datcons"))
                Else
                    dtrNew("ec_datcons") = NTSCDate(dttET.Rows(0)("et_datdoc"))
                End If
            End If

            ' The original delivery date starts equal to the computed one.
            dtrNew("ec_datconsor") = dtrNew("ec_datcons")

            ' Fallback order for the revenue account: the row's own value, then
            ' nContropDefaultOfferte, then the first account returned by GetFirstTabcove.
            If NTSCInt(dtrNew("ec_controp")) = 0 Then
                If nContropDefaultOfferte <> 0 Then
                    dtrNew("ec_controp") = nContropDefaultOfferte
                End If
            End If

            If NTSCInt(dtrNew("ec_controp")) = 0 Then
                nTabCove = oCldGsor.GetFirstTabcove(strDittaCorrente)
                dtrNew("ec_controp") = nTabCove
                ' The row is still written with the fallback account, and the event only warns the
                ' user to check it.
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128581866131406250, "L'articolo '|" & dtrNew("ec_codart").ToString & "|' non ha il cod. contropartita vendite, pertanto verrà inserito con il valore di default |" & nTabCove & "|. Controllare l'esattezza del valore.")))
            End If

            ' When the row has a size-grid code, the matching dttECTC row, found by ec_riga, gets
            ' the whole offer quantity in its first quantity column.
            If NTSCInt(dtrNew("xxo_codtagl")) <> 0 Then
                dtrTC = dttECTC.Select("ec_riga = " & NTSCInt(dtrNew("ec_riga")))
                If dtrTC.Length > 0 Then
                    dtrTC(0)("ec_quant01") = NTSCDec(dtrMf("mo_quant"))
                End If
            End If

            ' The hook receives the row by index from dttEC, so a derived class can change or
            ' reject it before it is saved.
            dtrNew = Nothing
            If Not ScriviRigaOff_Pers(dttEC.Rows(dttEC.Rows.Count - 1), dtrMf) Then
                dttEC.Rows(dttEC.Rows.Count - 1).Delete()
                Return False
            End If
            ' A failed save also removes the row, so dttEC never keeps an unsaved imported row.
            If Not RecordSalva(dttEC.Rows.Count - 1, False, Nothing) Then
                dttEC.Rows(dttEC.Rows.Count - 1).Delete()
                Return False
            End If
            Return True


        Catch ex As Exception
            ' The last row is this call's own only once bInImportRigheOff is set, just before it is added.
            If bInImportRigheOff Then dttEC.Rows(dttEC.Rows.Count - 1).Delete()
            ' When the error is not rethrown, the function ends without an explicit return and
            ' yields False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally
            ' Runs on every exit, including the early return and the error path, so the flag never
            ' outlives one call.
            bInImportRigheOff = False
        End Try

    End Function

    ''' <summary>
    ''' Customization hook called with the new detail row and its source offer row. Returning False
    ''' makes ScriviRigaOff delete the new row and report failure.
    ''' </summary>
    Public Overridable Function ScriviRigaOff_Pers(ByRef dtrNew As DataRow, ByRef dtrOld As DataRow) As Boolean

        Try

            ' The base version accepts every row unchanged.
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Function 'ScriviRigaOff_Pers 


    ''' <summary>
    ''' Returns the filter for offer rows that fit the current document. It passes the company, the
    ''' document type, whether et_scorpo is "S", fSelContoDiv, the account, the currency and
    ''' bVisPrecOrd to oCldGsor.GetWhereHlmoOfa.
    ''' </summary>
    Public Overridable Function GetWhereHlmoOfa(ByVal bVisPrecOrd As Boolean) As String

        Try
            ' Preset so that a failing call still leaves an empty filter.
            GetWhereHlmoOfa = ""
            GetWhereHlmoOfa = oCldGsor.GetWhereHlmoOfa(strDittaCorrente, _
                                        dttET.Rows(0)("et_tipork").ToString, _
                                        dttET.Rows(0)("et_scorpo").ToString = "S", _
                                        fSelContoDiv, _
                                        NTSCInt(dttET.Rows(0)("et_conto")), _
                                        NTSCInt(dttET.Rows(0)("et_valuta")), _
                                        bVisPrecOrd)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
                ' On a reported, non-thrown error the caller gets an empty filter.
                GetWhereHlmoOfa = ""
            End If
        End Try

    End Function

    ''' <summary>
    ''' Chooses the sort column for imported offer rows from a company setting and passes it to the
    ''' two-argument ImportaOrdini, returning that call's result.
    ''' </summary>
    Public Overridable Function ImportaOrdini(ByRef dttOfferte As DataTable) As Boolean
        Dim strOrderCol As String = "mo_riga"

        Try

            ' Setting values 1, 2 and 3 select article code, description and job column. Its
            ' default "0", and any other value, keep the row-number order.
            Select Case NTSCInt(oCldGsor.GetSettingBusDitt(strDittaCorrente, "BNORGSOR", "RECENT", ".", "RecordOrdinaModo", "0", " ", "0"))
                    ' Codice Articolo
                Case 1
                    strOrderCol = "mo_codart"
                    ' Descrizione Articolo
                Case 2
                    strOrderCol = "mo_descr"
                    ' Commessa Agg.
                Case 3
                    strOrderCol = "mo_commeca"
            End Select

            ' On a reported, non-thrown error this assignment is skipped and the function returns
            ' False.
            ImportaOrdini = ImportaOrdini(dttOfferte, strOrderCol)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Function


End Class
