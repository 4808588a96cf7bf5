' Stand-in for outside code: the script engine's interface that the host hands to Init.
' The real engine is not part of this project; nothing calls its members.
Namespace Global.NS__Script
    Public Interface INT__SCRIPT
    End Interface
End Namespace
