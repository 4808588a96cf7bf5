''' <summary> The application object: company, user, connection and message services </summary>
Public Class CLE__APP

    Public Class CLE__USER
        Public Nome As String = ""
    End Class

    ''' <summary> Company code </summary>
    Public Ditta As String = ""
    Public User As New CLE__USER
    ''' <summary> Npgsql connection string of the company database, set by the caller </summary>
    Public ConnectionString As String = ""
    Public InfoError As String = ""
    Public ErrorLogFile As String = ""
    Public FormatSconti As String = "0.00"
    Public NDecQta As Integer = 3

    ''' <summary> The message text with its '|' markers of variable parts removed </summary>
    Public Function Tr(ByVal oSender As Object, ByVal lIdMsg As Long, ByVal strMsg As String) As String
        Return strMsg.Replace("|", "")
    End Function

End Class
