' Clears fulfilment, reservation, project and linked-order fields on order lines when an order is
' reopened, keeps a single open closing flag per linked order line, and sets column defaults for
' the order header, lines and related tables. The reset method changes a DataSet passed by the
' caller. The reconcile method works on the class-level dttEC table and reads stored flags through
' oCldGsor. Each default setter first asks oCldGsor to load database defaults for a table, then
' overrides chosen columns, so the values set in code win. All methods either throw an
' NTSException or raise a remote event and fall through, returning False from functions.
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STD.OnErrorResume
Imports System.Math
Imports System.ComponentModel
Imports SytaVan.Global.CLN__STATICCO
Imports System.Data.Common

Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU

#Region "Dichiarazioni"
#End Region

    ''' <summary>
    ''' Works in place on the caller's DataSet, so rows already reset stay changed if a later step
    ''' fails. A table name missing from ds makes Tables return Nothing, and the resulting exception
    ''' lands in the Catch.
    ''' </summary>
    Public Overridable Function ApriOrdineSvuotaEvasoPrenotatoPmOfa(ByRef ds As System.Data.DataSet, ByVal strTipoDoc As String) As Boolean
        Try
            Dim dw As DataRow

            ' Every CORPO row loses its evaded and reserved quantities, its project task progress
            ' and its links to the ec_oa and ec_oq order lines. Status flags go back to "C", link
            ' type and series to DBNull, link numbers to 0, and ec_valore is copied back from
            ' ec_valoremm.
            For Each dw In ds.Tables("CORPO").Rows
                dw("ec_colpre") = 0
                dw("ec_coleva") = 0
                dw("ec_quapre") = 0
                dw("ec_quaeva") = 0
                dw("ec_flevas") = "C"
                dw("ec_flevapre") = "C"
                dw("ec_pmtaskid") = 0
                dw("ec_pmsalcon") = "C"
                dw("ec_pmqtadis") = 0
                dw("ec_pmvaldis") = 0
                dw("xxo_pmqtadisda") = 0
                dw("xxo_pmvaldisda") = 0
                dw("xxo_pmqtares") = 0
                dw("xxo_pmvalres") = 0
                dw("xxo_pmqtarim") = 0
                dw("xxo_pmvalrim") = 0
                dw("xxo_destask") = " "
                dw("xxo_darave") = " "
                dw("xxo_prevgrup") = "N"
                dw("xxo_gestcost") = "1"
                dw("ec_oatipo") = System.DBNull.Value
                dw("ec_oaanno") = 0
                dw("ec_oaserie") = System.DBNull.Value
                dw("ec_oanum") = 0
                dw("ec_oariga") = 0
                dw("ec_oasalcon") = "C"
                dw("ec_oaqtadis") = 0
                dw("ec_oacoldis") = 0
                dw("ec_oavaldis") = 0
                dw("ec_valore") = dw("ec_valoremm")
                dw("ec_oqtipo") = System.DBNull.Value
                dw("ec_oqanno") = 0
                dw("ec_oqserie") = System.DBNull.Value
                dw("ec_oqnum") = 0
                dw("ec_oqriga") = 0
                dw("ec_oqsalcon") = "C"
            Next

            'Bonifico campi su moovrd in caso di ofa
            If strTipoDoc = "H" Then
                ' Runs only when strTipoDoc is exactly "H". CORPOIMP rows get the same quantity,
                ' project and value resets as CORPO, but their ec_oa and ec_oq link columns are
                ' left untouched.
                For Each dw In ds.Tables("CORPOIMP").Rows
                    dw("ec_colpre") = 0
                    dw("ec_coleva") = 0
                    dw("ec_quapre") = 0
                    dw("ec_quaeva") = 0
                    dw("ec_flevas") = "C"
                    dw("ec_flevapre") = "C"
                    dw("ec_pmtaskid") = 0
                    dw("ec_pmsalcon") = "C"
                    dw("ec_pmqtadis") = 0
                    dw("ec_pmvaldis") = 0
                    dw("xxo_pmqtadisda") = 0
                    dw("xxo_pmvaldisda") = 0
                    dw("xxo_pmqtares") = 0
                    dw("xxo_pmvalres") = 0
                    dw("xxo_pmqtarim") = 0
                    dw("xxo_pmvalrim") = 0
                    dw("xxo_destask") = " "
                    dw("xxo_darave") = " "
                    dw("xxo_prevgrup") = "N"
                    dw("xxo_gestcost") = "1"
                    dw("ec_valore") = dw("ec_valoremm")
                Next

                ' Activity rows linked to the document also lose their executed times and
                ' quantity, and their status goes back to "C".
                For Each dw In ds.Tables("ATTIVIT").Rows
                    dw("at_tempattees") = 0
                    dw("at_tempesees") = 0
                    dw("at_flevas") = "C"
                    dw("at_qtaes") = 0
                Next
            End If

            ' bModTCO is a class field and is not set here. When it is true, each row of the
            ' per-column tables has 24 evaded and 24 reserved quantity columns to clear. If any of
            ' the 48 names is missing, the indexer throws and no later rows are cleared.
            If bModTCO Then
                Dim k As Integer
                For Each dw In ds.Tables("CORPOTC").Rows
                    For k = 1 To 24
                        ' The number is padded to two digits, so k = 7 gives "ec_quaeva07" and k =
                        ' 24 gives "ec_quaeva24".
                        dw("ec_quaeva" & k.ToString.PadLeft(2, "0"c)) = 0
                        dw("ec_quapre" & k.ToString.PadLeft(2, "0"c)) = 0
                    Next
                Next

                If strTipoDoc = "H" Then
                    For Each dw In ds.Tables("CORPOIMPTC").Rows
                        For k = 1 To 24
                            dw("ec_quaeva" & k.ToString.PadLeft(2, "0"c)) = 0
                            dw("ec_quapre" & k.ToString.PadLeft(2, "0"c)) = 0
                        Next
                    Next
                End If
            End If

            ' Reached only when every loop finished; on a caught, non-rethrown error the function
            ' keeps its default of False.
            ApriOrdineSvuotaEvasoPrenotatoPmOfa = True
        Catch Err As Exception
            ' GestErrorCallThrow chooses how the error leaves the method. When it is true the
            ' wrapped error is thrown; otherwise it is reported through ThrowRemoteEvent and
            ' execution continues after End Try.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Brings ec_oasalcon in dttEC in line with the stored mo_flevas values for this document.
    ''' Then, among lines that point at the same linked order line, only one keeps the "S" flag. The
    ''' four parameters identify the document passed to the data layer.
    ''' </summary>
    Public Overridable Function ApriOrdineAggUnicaEvasioneSaldo(ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Dim dwx() As DataRow = Nothing
        Dim dwx1() As DataRow = Nothing
        Dim dttMO As New DataTable
        Dim i As Integer = 0
        Dim j As Integer = 0

        Try
            'Eseguo questa ottimizzazione solo se c'è qualcosa da aggiornare
            If dttEC.Select("ec_oanum <> 0").Length = 0 Then
                ApriOrdineAggUnicaEvasioneSaldo = True
                Exit Function
            End If

            'Leggo lo stato di evasione presente su moovrd e lo aggiorno su MovOrd
            If Not oCldGsor.ApriOrdineGetOfaSalcon(strDittaCorrente, strTipoDoc, nAnno, strSerie, lNumdoc, dttMO) Then
                ApriOrdineAggUnicaEvasioneSaldo = False
                Exit Function
            End If

            For i = 0 To dttMO.Rows.Count - 1
                ' Matching is by line number only. If several dttEC rows share an ec_riga, only
                ' the first returned gets the flag. Stored lines with no matching row in dttEC are
                ' ignored.
                dwx = dttEC.Select("ec_riga = " & CLN__STD.NTSCInt(dttMO.Rows(i).Item("mo_riga")).ToString())
                If dwx.Length > 0 Then dwx(0).Item("ec_oasalcon") = NTSCStr(dttMO.Rows(i).Item("mo_flevas"))
            Next i

            'Aggiorno solo quelli che hanno stato salcon = "S"
            dwx = dttEC.Select("ec_oanum <> 0 AND ec_oasalcon = 'S'")
            ' Each row flagged "S" collects every row that points at the same linked line (type,
            ' year, series, number, line), sorted by ec_riga. Example: rows 10, 20 and 30 all
            ' point at one line and are all "S". Row 10 keeps "S" and rows 20 and 30 become "C".
            ' When the loop reaches row 20 or 30 from the earlier snapshot, the same group is
            ' found again and nothing changes.
            For i = 0 To dwx.Length - 1
                dwx1 = dttEC.Select("ec_oatipo = " & CStrSQL(dwx(i).Item("ec_oatipo")) &
                                    " AND ec_oaanno = " & dwx(i).Item("ec_oaanno").ToString() &
                                    " AND ec_oaserie = " & CStrSQL(dwx(i).Item("ec_oaserie")) &
                                    " AND ec_oanum = " & dwx(i).Item("ec_oanum").ToString() &
                                    " AND ec_oariga =" & dwx(i).Item("ec_oariga").ToString(), "ec_riga")
                ' Starting at 1 skips index 0, the row with the lowest ec_riga, so that row keeps
                ' its flag.
                For j = 1 To dwx1.Length - 1
                    dwx1(j).Item("ec_oasalcon") = "C"
                Next j
            Next i

            ApriOrdineAggUnicaEvasioneSaldo = True
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Loads database defaults for TESTORD first, then overrides. Any column named here that is
    ''' missing from the table makes the indexer fail and stops the remaining overrides.
    ''' </summary>
    Public Overridable Sub SetDefaultValueTestord(ByRef ds As System.Data.DataSet)
        Dim dttT As DataTable
        Try
            Call oCldGsor.SetTableDefaultValueFromDB("TESTORD", ds)
            dttT = ds.Tables("TESTORD")
            dttT.Columns("codditt").DefaultValue = strDittaCorrente      'Default valore nuovo record
            dttT.Columns("td_tipork").DefaultValue = "R"
            dttT.Columns("td_serie").DefaultValue = " "
            ' Date.Now is read once, when this method runs, not when a row is added. Every header
            ' row created later gets the moment the defaults were set, as text in the current
            ' culture's format.
            dttT.Columns("td_datord").DefaultValue = Date.Now.ToString
            dttT.Columns("td_riferim").DefaultValue = System.DBNull.Value
            dttT.Columns("td_datcons").DefaultValue = Date.Now.ToString
            dttT.Columns("td_datapag").DefaultValue = Date.Now.ToString
            dttT.Columns("td_scorpo").DefaultValue = "N"
            dttT.Columns("td_acuradi").DefaultValue = " "
            dttT.Columns("td_note").DefaultValue = ""
            dttT.Columns("td_flevas").DefaultValue = "N"
            dttT.Columns("td_flstam").DefaultValue = "N"
            dttT.Columns("td_porto").DefaultValue = ""
            dttT.Columns("td_aspetto").DefaultValue = ""
            dttT.Columns("td_alfpar").DefaultValue = " "
            dttT.Columns("td_datpar").DefaultValue = System.DBNull.Value
            dttT.Columns("td_flspinc").DefaultValue = "N"
            dttT.Columns("td_flboll").DefaultValue = "N"
            dttT.Columns("td_subcommeca").DefaultValue = " "
            dttT.Columns("td_blocco").DefaultValue = "N"
            dttT.Columns("td_confermato").DefaultValue = "N"
            dttT.Columns("td_rilasciato").DefaultValue = "N"
            dttT.Columns("td_aperto").DefaultValue = "N"
            dttT.Columns("td_banc1").DefaultValue = ""
            dttT.Columns("td_banc2").DefaultValue = ""
            dttT.Columns("td_sospeso").DefaultValue = "N"
            dttT.Columns("td_soloasa").DefaultValue = "N"
            ' The last-update default is the fixed 01/01/1900 value built by IntSetDate, not the
            ' current time.
            dttT.Columns("td_ultagg").DefaultValue = CLN__STD.IntSetDate("01/01/1900")
            ' The operator default is the user logged into oApp when this method runs.
            dttT.Columns("td_opnome").DefaultValue = oApp.User.Nome
            dttT.Columns("td_codstag").DefaultValue = 0
            dttT.Columns("td_codcfam").DefaultValue = " "
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' bMovordImp only picks which DataSet table receives the defaults, MOVORD or MOVORDIMP. The
    ''' database defaults are always read from the MOVORD layout, so both tables share them.
    ''' </summary>
    Public Overridable Sub SetDefaultValueMovord(ByRef ds As System.Data.DataSet, ByVal bMovordImp As Boolean)
        Dim dttT As DataTable
        Try
            ' IIf returns Object, hence the ToString. Both branches are constant strings, so
            ' evaluating both costs nothing.
            Call oCldGsor.SetTableDefaultValueFromDB("MOVORD", IIf(Not bMovordImp, "MOVORD", "MOVORDIMP").ToString, ds)
            dttT = ds.Tables(IIf(Not bMovordImp, "MOVORD", "MOVORDIMP").ToString)
            dttT.Columns("codditt").DefaultValue = strDittaCorrente      'Default valore nuovo record
            dttT.Columns("mo_tipork").DefaultValue = "R"
            dttT.Columns("mo_serie").DefaultValue = " "
            dttT.Columns("mo_codart").DefaultValue = " "
            ' All fixed-date defaults in this method use the same IntSetDate 01/01/1900 value.
            dttT.Columns("mo_datcons").DefaultValue = CLN__STD.IntSetDate("01/01/1900")
            dttT.Columns("mo_unmis").DefaultValue = ""
            dttT.Columns("mo_descr").DefaultValue = ""
            dttT.Columns("mo_flevas").DefaultValue = "C"
            dttT.Columns("mo_flevapre").DefaultValue = "C"
            dttT.Columns("mo_note").DefaultValue = ""
            dttT.Columns("mo_stasino").DefaultValue = "S"
            dttT.Columns("mo_tiporkor").DefaultValue = ""
            dttT.Columns("mo_serieor").DefaultValue = ""
            dttT.Columns("mo_codcfam").DefaultValue = " "
            dttT.Columns("mo_subcommeca").DefaultValue = " "
            dttT.Columns("mo_desint").DefaultValue = ""
            dttT.Columns("mo_ump").DefaultValue = " "
            dttT.Columns("mo_confermato").DefaultValue = "N"
            dttT.Columns("mo_lotto").DefaultValue = 0
            dttT.Columns("mo_rilasciato").DefaultValue = "N"
            dttT.Columns("mo_aperto").DefaultValue = "N"
            dttT.Columns("mo_ricimp").DefaultValue = "N"
            dttT.Columns("mo_datconsor").DefaultValue = CLN__STD.IntSetDate("01/01/1900")
            dttT.Columns("mo_ultagg").DefaultValue = CLN__STD.IntSetDate("01/01/1900")
            dttT.Columns("mo_perqta").DefaultValue = 1
            dttT.Columns("mo_flkit").DefaultValue = " "
            dttT.Columns("mo_oatipo").DefaultValue = ""
            dttT.Columns("mo_oaserie").DefaultValue = ""
            ' The linked-line closing flags (ec_oa, project and ec_oq) default to "C", the same
            ' value ApriOrdineSvuotaEvasoPrenotatoPmOfa writes when it clears a line.
            dttT.Columns("mo_oasalcon").DefaultValue = "C"
            dttT.Columns("mo_flelab").DefaultValue = "N"
            dttT.Columns("mo_flcom").DefaultValue = "N"
            dttT.Columns("mo_flprznet").DefaultValue = "N"
            dttT.Columns("mo_flforf").DefaultValue = "N"
            dttT.Columns("mo_matric").DefaultValue = " "
            dttT.Columns("mo_umprz").DefaultValue = " "
            dttT.Columns("mo_pmsalcon").DefaultValue = "C"
            dttT.Columns("mo_oqtipo").DefaultValue = ""
            dttT.Columns("mo_oqserie").DefaultValue = ""
            dttT.Columns("mo_oqsalcon").DefaultValue = "C"
            dttT.Columns("mo_ubicaz").DefaultValue = " "
            dttT.Columns("mo_codpf").DefaultValue = ""
            dttT.Columns("mo_dtvaldb").DefaultValue = CLN__STD.IntSetDate("01/01/1900")
            dttT.Columns("mo_autoriz").DefaultValue = "N"
            dttT.Columns("xxo_flevasass").DefaultValue = "C"
            dttT.Columns("xxo_qtadaass").DefaultValue = 0
            ' The start and end dates are fixed when this method runs, formatted by the current
            ' culture's short date pattern.
            dttT.Columns("mo_datini").DefaultValue = Date.Now.ToShortDateString
            dttT.Columns("mo_datfin").DefaultValue = Date.Now.ToShortDateString
            ' The xxo_ project columns default to zero or blank, in step with the values the reset
            ' method writes to the same names on CORPO rows.
            dttT.Columns("xxo_pmqtadisda").DefaultValue = 0
            dttT.Columns("xxo_pmvaldisda").DefaultValue = 0
            dttT.Columns("xxo_pmqtares").DefaultValue = 0
            dttT.Columns("xxo_pmvalres").DefaultValue = 0
            dttT.Columns("xxo_pmqtarim").DefaultValue = 0
            dttT.Columns("xxo_pmvalrim").DefaultValue = 0
            dttT.Columns("xxo_pmtaskid").DefaultValue = ""
            dttT.Columns("xxo_darave").DefaultValue = " "
            dttT.Columns("xxo_prevgrup").DefaultValue = ""
            dttT.Columns("xxo_gestcost").DefaultValue = ""
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Besides the database defaults, only the company code is set here, so new rows belong to
    ''' strDittaCorrente.
    ''' </summary>
    Public Overridable Sub SetDefaultValueAssris(ByRef ds As System.Data.DataSet)
        Dim dttT As DataTable
        Try
            Call oCldGsor.SetTableDefaultValueFromDB("ASSRIS", ds)
            dttT = ds.Tables("ASSRIS")
            dttT.Columns("codditt").DefaultValue = strDittaCorrente      'Default valore nuovo record
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Activity rows get the database defaults plus the current company code.
    ''' </summary>
    Public Overridable Sub SetDefaultValueAttivit(ByRef ds As System.Data.DataSet)
        Dim dttT As DataTable
        Try
            Call oCldGsor.SetTableDefaultValueFromDB("ATTIVIT", ds)
            dttT = ds.Tables("ATTIVIT")
            dttT.Columns("codditt").DefaultValue = strDittaCorrente      'Default valore nuovo record
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Per-column line rows get the MOVORDTC database defaults plus the current company code.
    ''' </summary>
    Public Overridable Sub SetDefaultValueMovordTC(ByRef ds As System.Data.DataSet)
        Dim dttT As DataTable
        Try
            Call oCldGsor.SetTableDefaultValueFromDB("MOVORDTC", ds)
            dttT = ds.Tables("MOVORDTC")
            dttT.Columns("codditt").DefaultValue = strDittaCorrente      'Default valore nuovo record
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Public Overridable Sub SetDefaultValueMovordImpTC(ByRef ds As System.Data.DataSet)
        Dim dttT As DataTable
        Try
            ' Like MOVORDIMP above, this table takes its database defaults from the MOVORDTC
            ' layout while the values go to the DataSet table MOVORDIMPTC.
            Call oCldGsor.SetTableDefaultValueFromDB("MOVORDTC", "MOVORDIMPTC", ds)
            dttT = ds.Tables("MOVORDIMPTC")
            dttT.Columns("codditt").DefaultValue = strDittaCorrente      'Default valore nuovo record
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' PROESEC gets only the database defaults and the current company code.
    ''' </summary>
    Public Overridable Sub SetDefaultValueProesec(ByRef ds As System.Data.DataSet)
        Dim dttT As DataTable
        Try
            Call oCldGsor.SetTableDefaultValueFromDB("PROESEC", ds)
            dttT = ds.Tables("PROESEC")
            dttT.Columns("codditt").DefaultValue = strDittaCorrente      'Default valore nuovo record
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

End Class
