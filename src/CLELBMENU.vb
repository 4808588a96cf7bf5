''' <summary> The menu object the host hands to Init (oCleComm): shared lookups and conversions </summary>
Public Class CLELBMENU

    ''' <summary> Data access of the menu object, on the connection of the application </summary>
    Public oCld As New CLD__BASE

    Public Sub New(ByVal oApp As CLE__APP)
        oCld.Init(oApp)
    End Sub

    Public Overridable Sub AccconfGetBlocchi(ByVal strDitta As String, ByVal strTipork As String, ByRef dttAccconf As DataTable)
        oCld.OpenRecordset("SELECT * FROM accconf WHERE codditt = @p0 AND ak_tipork = @p1", dttAccconf, strDitta, strTipork)
    End Sub

    Public Overridable Function IsTerzista(ByVal strDitta As String, ByVal nMagaz As Integer) As Boolean
        Throw New NotImplementedException("IsTerzista")
    End Function

    ''' <summary> The account's own code of the article, "" when the account has none for it </summary>
    Public Overridable Function TrovaCodarfoDaCodart(ByVal strCodart As String, ByVal lConto As Integer, ByVal strDitta As String, ByVal bBD_CodArfo As Boolean, ByVal strMatric As String) As String
        Return NTSCStr(oCld.ExecuteScalar("SELECT caf_codarfo FROM codarfo WHERE codditt = @p0 AND caf_codart = @p1 AND caf_conto = @p2", strDitta, strCodart, lConto))
    End Function

    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUmp As String, ByVal dQuant As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strUnmis As String, ByRef dColli As Decimal, ByRef strMsg As String, ByVal nDecimali As Integer, ByVal str12 As String, ByVal str13 As String, ByVal d14 As Decimal, ByVal str15 As String, ByVal d16 As Decimal, ByVal str17 As String, ByVal str18 As String) As Boolean
        Throw New NotImplementedException("ConvQuantUM")
    End Function

    Public Overridable Function ConvQuantUMP(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, ByVal dColli As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByRef dQuant As Decimal, ByVal b9 As Boolean, ByRef strErr As String, ByVal nDecimali As Integer, ByVal str12 As String, ByVal str13 As String, ByVal d14 As Decimal, ByVal str15 As String, ByVal d16 As Decimal, ByVal str17 As String, ByVal str18 As String) As Boolean
        Throw New NotImplementedException("ConvQuantUMP")
    End Function

End Class
