''' <summary> Conversions and error handling shared by the entities </summary>
Public Module CLN__STD

    ''' <summary> App-wide switch: errors are rethrown as NTSException instead of being reported </summary>
    Public bGestErrorCallThrow As Boolean = False

    Private ReadOnly dtNullDate As Date = New Date(1900, 1, 1)

    Private Function IsVuoto(ByVal oValue As Object) As Boolean
        Return oValue Is Nothing OrElse IsDBNull(oValue) OrElse (TypeOf oValue Is String AndAlso CStr(oValue).Trim = "")
    End Function

    Public Function NTSCInt(ByVal oValue As Object) As Integer
        If IsVuoto(oValue) Then Return 0
        If TypeOf oValue Is Boolean Then Return If(CBool(oValue), -1, 0)
        Return CInt(Val(oValue.ToString.Replace(",", ".")))
    End Function

    Public Function NTSCDec(ByVal oValue As Object) As Decimal
        If IsVuoto(oValue) Then Return 0
        If TypeOf oValue Is String Then Return CDec(Val(CStr(oValue).Replace(",", ".")))
        Return Convert.ToDecimal(oValue)
    End Function

    Public Function NTSCStr(ByVal oValue As Object) As String
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return oValue.ToString
    End Function

    Public Function NTSCDate(ByVal oValue As Object) As Date
        If IsVuoto(oValue) Then Return dtNullDate
        If TypeOf oValue Is Date Then Return CDate(oValue)
        Dim dtRet As Date
        ' strings come from Date.ToString/ToShortDateString, so the current culture first, then the dd/MM/yyyy of IntSetDate
        If Date.TryParse(oValue.ToString, dtRet) Then Return dtRet
        If Date.TryParseExact(oValue.ToString.Trim, {"dd/MM/yyyy", "dd/MM/yyyy HH:mm:ss", "d/M/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtRet) Then Return dtRet
        Return dtNullDate
    End Function

    Public Function IntSetDate(ByVal strData As String) As Date
        Return Date.ParseExact(strData, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function ArrDbl(ByVal dValue As Decimal, ByVal nDecimali As Integer) As Decimal
        Return Math.Round(dValue, nDecimali, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary> The value as a quoted string literal for SQL and DataTable filters </summary>
    Public Function CStrSQL(ByVal oValue As Object) As String
        Return "'" & NTSCStr(oValue).Replace("'", "''") & "'"
    End Function

    ''' <summary> The number written invariantly for a filter expression </summary>
    Public Function CDblSQL(ByVal dValue As Decimal) As String
        Return dValue.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function GestErrorCallThrow() As Boolean
        Return bGestErrorCallThrow
    End Function

    ''' <summary> The error's text; written to the log file when one is named </summary>
    Public Function GestError(ByVal ex As Exception, ByVal oSender As Object, Optional ByVal strArg3 As String = "", Optional ByVal strInfoError As String = "", Optional ByVal strErrorLogFile As String = "", Optional ByVal bSoloLog As Boolean = False) As String
        Dim strErr As String = ex.Message
        If strInfoError <> "" Then strErr &= vbCrLf & strInfoError
        If strErrorLogFile <> "" Then
            IO.File.AppendAllText(strErrorLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & TypeName(oSender) & ": " & ex.ToString & Environment.NewLine)
        End If
        Return strErr
    End Function

    ''' <summary> Runs the custom class's public method of the same name, when it has one </summary>
    Public Function CheckInvokeCustomFunction(ByVal oCustomClass As Object, ByVal oCaller As Object, ByVal oMethod As System.Reflection.MethodBase, ByVal aParams As ArrayList, ByRef oResult As Object) As Boolean
        If oCustomClass Is Nothing Then Return False
        Dim oParams As Object() = aParams.ToArray
        Dim oTypes As Type() = Array.ConvertAll(oMethod.GetParameters, Function(p) p.ParameterType)
        Dim oCustom As System.Reflection.MethodInfo = oCustomClass.GetType.GetMethod(oMethod.Name, oTypes)
        If oCustom Is Nothing Then Return False
        oResult = oCustom.Invoke(oCustomClass, oParams)
        For i As Integer = 0 To oParams.Length - 1
            aParams(i) = oParams(i)
        Next
        Return True
    End Function

End Module
