''' <summary> Group-by over a DataTable in memory </summary>
Public Class CLEGROUPBY

    ''' <summary>
    ''' Fills dttDest with the rows of dttSource that match strFiltro, grouped by the columns of strGroupBy
    ''' ("" = one group). strCampi lists plain columns (the group's first value) and
    ''' Sum/Count/First/Min/Max(column) AS alias.
    ''' </summary>
    Public Function NTSGroupBy(ByVal dttSource As DataTable, ByRef dttDest As DataTable, ByVal strCampi As String, ByVal strFiltro As String, ByVal strGroupBy As String) As Boolean
        ' An empty filter selects every row; with a filter only the matching rows are grouped, and
        ' when none match the result has its columns but no rows.
        Dim rows As DataRow() = dttSource.Select(strFiltro)
        ' With no key columns every row gets the same empty key, so all rows fall into one group.
        Dim strKeys As String() = strGroupBy.Split(","c).Select(Function(s) s.Trim).Where(Function(s) s <> "").ToArray
        Dim oCampi As New List(Of String())   ' {funzione, colonna, alias}
        dttDest = New DataTable(dttSource.TableName)
        For Each strCampo As String In strCampi.Split(","c)
            ' Only "Func(column) AS alias" is read as an aggregate; any other text is a plain
            ' column, used as both source and result name.
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(strCampo.Trim, "^(\w+)\s*\(\s*(\w+)\s*\)\s+AS\s+(\w+)$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim oCampo As String() = If(m.Success, {m.Groups(1).Value.ToUpper, m.Groups(2).Value, m.Groups(3).Value}, {"", strCampo.Trim, strCampo.Trim})
            oCampi.Add(oCampo)
            Select Case oCampo(0)
                Case "COUNT" : dttDest.Columns.Add(oCampo(2), GetType(Integer))
                Case "SUM" : dttDest.Columns.Add(oCampo(2), GetType(Decimal))
                Case Else : dttDest.Columns.Add(oCampo(2), dttSource.Columns(oCampo(1)).DataType)
            End Select
        Next
        ' Joining the keys with ChrW(1) keeps ("ab","c") and ("a","bc") apart; groups come out in
        ' order of first appearance.
        For Each grp As IGrouping(Of String, DataRow) In rows.GroupBy(Function(r) String.Join(ChrW(1), strKeys.Select(Function(k) r(k).ToString)))
            Dim dtrNew As DataRow = dttDest.NewRow
            For Each oCampo As String() In oCampi
                ' Nulls are skipped, so values 2, null, 5 give COUNT 2 and SUM 7; an all-null
                ' group leaves MIN and MAX null.
                Dim oValori As IEnumerable(Of Object) = grp.Select(Function(r) r(oCampo(1))).Where(Function(v) Not IsDBNull(v))
                Select Case oCampo(0)
                    Case "COUNT" : dtrNew(oCampo(2)) = oValori.Count
                    Case "SUM" : dtrNew(oCampo(2)) = oValori.Sum(Function(v) Convert.ToDecimal(v))
                    Case "MIN" : If oValori.Any Then dtrNew(oCampo(2)) = oValori.Min
                    Case "MAX" : If oValori.Any Then dtrNew(oCampo(2)) = oValori.Max
                    ' FIRST and plain columns take the first row's value, even when it is null.
                    Case Else : dtrNew(oCampo(2)) = grp.First()(oCampo(1))
                End Select
            Next
            dttDest.Rows.Add(dtrNew)
        Next
        ' The new rows become Unchanged instead of Added.
        dttDest.AcceptChanges()
        Return True
    End Function

End Class
