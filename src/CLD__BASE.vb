Imports Npgsql

''' <summary> Base data layer: the company database connection and the generic lookups </summary>
Public Class CLD__BASE

    Protected oApp As CLE__APP

    ''' <summary> Lookup tables of ValCodiceDb: key column and description column </summary>
    Protected Shared ReadOnly oTabelleCodice As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"ANAGRA", {"an_conto", "an_descr1"}}, {"TABTPBF", {"tb_codtpbf", "tb_destpbf"}},
        {"ARTICO", {"ar_codart", "ar_descr"}}, {"ARTVAL", {"ax_codart", "ax_desint"}},
        {"ORGANIG", {"og_progr", "og_descont"}}, {"ANADITAC", {"ac_codditt", "ac_codditt"}},
        {"TABCENT", {"tb_codcent", "tb_descent"}}, {"TABCAUM", {"tb_codcaum", "tb_descaum"}},
        {"ANAGCA", {"ac_conto", "ac_descr"}}, {"TABPAGA", {"tb_codpaga", "tb_despaga"}},
        {"TABCACA", {"tb_codcaca", "tb_descaca"}},
        {"TABLIST", {"tb_codlist", "tb_deslist"}}, {"TABCIVA", {"tb_codciva", "tb_desciva"}}}

    Public Overridable Sub Init(ByVal oApp As CLE__APP)
        Me.oApp = oApp
    End Sub

    Public Function ApriConnessione() As NpgsqlConnection
        Dim dbConn As New NpgsqlConnection(oApp.ConnectionString)
        dbConn.Open()
        Return dbConn
    End Function

    ''' <summary> The command with its parameters @p0, @p1... bound to the values, in order </summary>
    Public Function CreaComando(ByVal dbConn As NpgsqlConnection, ByVal strSQL As String, ByVal oParams As Object(), Optional ByVal dbTr As NpgsqlTransaction = Nothing) As NpgsqlCommand
        Dim dbCmd As New NpgsqlCommand(strSQL, dbConn, dbTr)
        For i As Integer = 0 To oParams.Length - 1
            dbCmd.Parameters.AddWithValue("p" & i, If(oParams(i), DBNull.Value))
        Next
        Return dbCmd
    End Function

    ''' <summary> Fills dtt with the result of the query, replacing the rows it held </summary>
    Public Function OpenRecordset(ByVal strSQL As String, ByRef dtt As DataTable, ByVal ParamArray oParams As Object()) As Boolean
        If dtt Is Nothing Then dtt = New DataTable
        dtt.Clear()
        Using dbConn As NpgsqlConnection = ApriConnessione()
            Using dbDa As New NpgsqlDataAdapter(CreaComando(dbConn, strSQL, oParams))
                dbDa.Fill(dtt)
            End Using
        End Using
        Return True
    End Function

    Public Function Execute(ByVal strSQL As String, ByVal ParamArray oParams As Object()) As Integer
        Using dbConn As NpgsqlConnection = ApriConnessione()
            Return CreaComando(dbConn, strSQL, oParams).ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteScalar(ByVal strSQL As String, ByVal ParamArray oParams As Object()) As Object
        Using dbConn As NpgsqlConnection = ApriConnessione()
            Return CreaComando(dbConn, strSQL, oParams).ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Looks strCodice up in strTabella: True when found, its description into strDescr and its record into
    ''' dttOut. strPar1 is the language for ARTVAL.
    ''' </summary>
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String, ByVal strTipo As String, ByRef strDescr As String, Optional ByRef dttOut As DataTable = Nothing, Optional ByVal strPar1 As String = "", Optional ByVal strPar2 As String = "", Optional ByVal strPar3 As String = "") As Boolean
        Dim strCampi As String() = oTabelleCodice(strTabella)
        ' the code is compared as text, whatever the key's type: "N" codes are numbers written plainly
        Dim strChiave As String = If(strTipo = "N", NTSCInt(strCodice).ToString, strCodice)
        Dim strSQL As String = "SELECT * FROM " & strTabella.ToLower & " WHERE codditt = @p0 AND " & strCampi(0) & "::text = @p1"
        If strTabella.ToUpper = "ARTVAL" Then strSQL &= " AND ax_codling = @p2"
        OpenRecordset(strSQL, dttOut, strDitta, strChiave, NTSCInt(strPar1))
        If dttOut.Rows.Count = 0 Then
            strDescr = ""
            Return False
        End If
        strDescr = NTSCStr(dttOut.Rows(0)(strCampi(1)))
        Return True
    End Function

    ''' <summary> Sets the DefaultValue of the columns of ds.Tables(strTabella) from the stored table's defaults </summary>
    Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabella As String, ByRef ds As DataSet)
        SetTableDefaultValueFromDB(strTabella, strTabella, ds)
    End Sub

    Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabellaDB As String, ByVal strTabellaDs As String, ByRef ds As DataSet)
        Dim dttDef As New DataTable
        OpenRecordset("SELECT column_name, column_default FROM information_schema.columns WHERE table_schema = current_schema() AND table_name = @p0", dttDef, strTabellaDB.ToLower)
        Dim dtt As DataTable = ds.Tables(strTabellaDs)
        For Each dtrDef As DataRow In dttDef.Rows
            If IsDBNull(dtrDef("column_default")) OrElse Not dtt.Columns.Contains(dtrDef("column_name").ToString) Then Continue For
            Dim strDef As String = dtrDef("column_default").ToString
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(strDef, "^'(.*)'::")
            Dim oDef As Object = If(m.Success, m.Groups(1).Value.Replace("''", "'"), strDef.Trim("("c, ")"c))
            dtt.Columns(dtrDef("column_name").ToString).DefaultValue = Convert.ChangeType(oDef, dtt.Columns(dtrDef("column_name").ToString).DataType, Globalization.CultureInfo.InvariantCulture)
        Next
    End Sub

    ''' <summary> A company option from the settings table, strDefault when it is not there </summary>
    Public Overridable Function GetSettingBusDitt(ByVal strDitta As String, ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottosezione As String, ByVal strChiave As String, ByVal strDefault As String, ByVal strArg7 As String, ByVal strArg8 As String) As String
        Dim oVal As Object = ExecuteScalar("SELECT st_valore FROM settings WHERE codditt = @p0 AND UPPER(st_programma) = UPPER(@p1) AND UPPER(st_sezione) = UPPER(@p2) AND st_sottosez = @p3 AND UPPER(st_chiave) = UPPER(@p4)",
                                           strDitta, strProgramma, strSezione, strSottosezione, strChiave)
        If oVal Is Nothing OrElse IsDBNull(oVal) Then Return strDefault
        Return oVal.ToString
    End Function

    ''' <summary> The price of article strCodart in price list nListino into dPrezzo; False when the list lacks it </summary>
    Public Overridable Function GetPrezzoListino(ByVal strDitta As String, ByVal nListino As Integer, ByVal strCodart As String, ByRef dPrezzo As Decimal) As Boolean
        Dim oPrezzo As Object = ExecuteScalar("SELECT lc_prezzo FROM listini WHERE codditt = @p0 AND lc_listino = @p1 AND lc_codart = @p2", strDitta, nListino, strCodart)
        If oPrezzo Is Nothing Then Return False
        dPrezzo = NTSCDec(oPrezzo)
        Return True
    End Function

    ''' <summary> Fills dttSconti with the discounts of customer class nClscan on article class nClascon (no row: none) </summary>
    Public Overridable Function GetScontiClassi(ByVal strDitta As String, ByVal nClscan As Integer, ByVal nClascon As Integer, ByRef dttSconti As DataTable) As Boolean
        Return OpenRecordset("SELECT * FROM sconti WHERE codditt = @p0 AND sc_clscan = @p1 AND sc_clascon = @p2", dttSconti, strDitta, nClscan, nClascon)
    End Function

    ''' <summary> Decimals of currency nValuta (0 = the company's currency) </summary>
    Public Overridable Function TrovaNdec(ByVal nValuta As Integer) As Integer
        Return NTSCInt(ExecuteScalar("SELECT tb_ndec FROM tabvalu WHERE codditt = @p0 AND tb_codvalu = @p1", oApp.Ditta, nValuta))
    End Function

    ''' <summary>
    ''' Exposure of account lConto: the value still to deliver of the open rows of its R and # orders other than
    ''' the one given, plus its unpaid items
    ''' </summary>
    Public Overridable Function GetEsposizioneConto(ByVal strDitta As String, ByVal lConto As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer) As Decimal
        Return NTSCDec(ExecuteScalar("SELECT COALESCE((SELECT SUM(CASE WHEN m.mo_quant <> 0 THEN m.mo_valore * (m.mo_quant - m.mo_quaeva) / m.mo_quant ELSE m.mo_valore END)" &
                                     " FROM testord t JOIN movord m ON m.codditt = t.codditt AND m.mo_tipork = t.td_tipork AND m.mo_anno = t.td_anno" &
                                     " AND m.mo_serie = t.td_serie AND m.mo_numord = t.td_numord" &
                                     " WHERE t.codditt = @p0 AND t.td_conto = @p1 AND t.td_tipork IN ('R', '#') AND m.mo_flevas = 'C'" &
                                     " AND NOT (t.td_tipork = @p2 AND t.td_anno = @p3 AND t.td_serie = @p4 AND t.td_numord = @p5)), 0)" &
                                     " + COALESCE((SELECT SUM(sc_impsca) FROM scaden WHERE codditt = @p0 AND sc_conto = @p1 AND sc_flsaldato <> 'S'), 0)",
                                     strDitta, lConto, strTipork, nAnno, strSerie, lNumord))
    End Function

End Class
