''' <summary> What the entity tells its caller through RemoteEvent: a message or a YES/NO question </summary>
Public Class NTSEventArgs
    Inherits EventArgs

    ''' <summary> "", "MSG_YESNO", "MSG_NOYES", "MSG_INFO", "MSG_PASSWORD", "SCHEDATRAS:", "GRIAGG" </summary>
    Public strTipo As String
    Public strMsg As String
    ''' <summary> The caller's answer to a question: "YES" or "NO"; for MSG_PASSWORD the text the user typed </summary>
    Public RetValue As String = ""

    Public Sub New(ByVal strTipo As String, ByVal strMsg As String)
        Me.strTipo = strTipo
        Me.strMsg = strMsg
    End Sub
End Class

Public Class NTSException
    Inherits Exception

    Public Sub New(ByVal strMsg As String)
        MyBase.New(strMsg)
    End Sub
End Class
