Partial Public Class CLEORGSOR

    Public Overridable Sub LeggiRegistroDoc(ByVal strTipork As String)
        Throw New NotImplementedException("LeggiRegistroDoc")
    End Sub

    Public Overridable Function TestPreSalvaTestord_CheckEvasioneSaldo() As Boolean
        Throw New NotImplementedException("TestPreSalvaTestord_CheckEvasioneSaldo")
    End Function

    Public Overridable Function TestPreSalvaTestord_CheckCa2_SpesePiede() As Boolean
        Throw New NotImplementedException("TestPreSalvaTestord_CheckCa2_SpesePiede")
    End Function

    Public Overridable Function ApriOrdine(ByVal strDitta As String, ByVal bArg2 As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef ds As DataSet) As Boolean
        Throw New NotImplementedException("ApriOrdine")
    End Function

    Public Overridable Function ScriviRigaOrd_Pers(ByRef dtrNew As DataRow, ByRef dtrMo As DataRow) As Boolean
        Throw New NotImplementedException("ScriviRigaOrd_Pers")
    End Function
End Class
