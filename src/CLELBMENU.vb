''' <summary> The menu object the host hands to Init (oCleComm): shared lookups and conversions </summary>
Public Class CLELBMENU

    ''' <summary> Data access of the menu object, on the connection of the application </summary>
    Public oCld As New CLD__BASE
    Protected oApp As CLE__APP

    Public Sub New(ByVal oApp As CLE__APP)
        Me.oApp = oApp
        oCld.Init(oApp)
    End Sub

    Public Overridable Sub AccconfGetBlocchi(ByVal strDitta As String, ByVal strTipork As String, ByRef dttAccconf As DataTable)
        oCld.OpenRecordset("SELECT * FROM accconf WHERE codditt = @p0 AND ak_tipork = @p1", dttAccconf, strDitta, strTipork)
    End Sub

    ''' <summary> True when warehouse nMagaz is a subcontractor's (tb_flclavo "T") </summary>
    Public Overridable Function IsTerzista(ByVal strDitta As String, ByVal nMagaz As Integer) As Boolean
        Return NTSCStr(oCld.ExecuteScalar("SELECT tb_flclavo FROM tabmaga WHERE codditt = @p0 AND tb_codmaga = @p1", strDitta, nMagaz)) = "T"
    End Function

    ''' <summary> The account's own code of the article, "" when the account has none for it </summary>
    Public Overridable Function TrovaCodarfoDaCodart(ByVal strCodart As String, ByVal lConto As Integer, ByVal strDitta As String, ByVal bBD_CodArfo As Boolean, ByVal strMatric As String) As String
        Return NTSCStr(oCld.ExecuteScalar("SELECT caf_codarfo FROM codarfo WHERE codditt = @p0 AND caf_codart = @p1 AND caf_conto = @p2", strDitta, strCodart, lConto))
    End Function

    ''' <summary>
    ''' How much of the row's unit strUnmis one package of the article holds: a package is one of the article's second
    ''' unit (ar_unmis2) and is worth ar_conver of its main unit (ar_unmis), or one main unit when there is no factor.
    ''' 0 when the unit is neither of the article's; the article's record goes into dttArt (no rows: unknown article).
    ''' </summary>
    Private Function QuantitaPerCollo(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, ByRef dttArt As DataTable) As Decimal
        If Not oCld.ValCodiceDb(strCodart, strDitta, "ARTICO", "S", "", dttArt) Then Return 0
        With dttArt.Rows(0)
            If NTSCStr(.Item("ar_unmis2")).Trim <> "" And strUnmis.Trim = NTSCStr(.Item("ar_unmis2")).Trim Then Return 1
            If strUnmis.Trim = NTSCStr(.Item("ar_unmis")).Trim Then Return If(NTSCDec(.Item("ar_conver")) = 0, 1, NTSCDec(.Item("ar_conver")))
        End With
        Return 0
    End Function

    ''' <summary> The inverse of ConvQuantUMP: dQuant, in the row's unit strUnmis, as packages </summary>
    Public Overridable Function ConvQuantUM(ByVal strDitta As String, ByVal strCodart As String, ByVal strUmp As String, ByVal dQuant As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strUnmis As String, ByRef dColli As Decimal, ByRef strMsg As String, ByVal nDecimali As Integer, ByVal str12 As String, ByVal str13 As String, ByVal d14 As Decimal, ByVal str15 As String, ByVal d16 As Decimal, ByVal str17 As String, ByVal str18 As String) As Boolean
        Dim dttArt As New DataTable
        Dim dPerCollo As Decimal = QuantitaPerCollo(strDitta, strCodart, strUnmis, dttArt)
        strMsg = ""
        If dttArt.Rows.Count = 0 Then
            strMsg = oApp.Tr(Me, 0, "Articolo |" & strCodart & "| inesistente: impossibile calcolare i colli")
            Return False
        End If
        If dPerCollo = 0 Then
            strMsg = oApp.Tr(Me, 0, "Unità di misura |" & strUnmis & "| non prevista per l'articolo |" & strCodart & "|: impossibile calcolare i colli")
            Return False
        End If
        dColli = ArrDbl(dQuant / dPerCollo, nDecimali)
        Return True
    End Function

    ''' <summary>
    ''' Converts dColli packages of article strCodart into dQuant, the quantity in the row's unit strUnmis,
    ''' rounded to nDecimali. The conversion uses only the article's units and factor. False, with the reason
    ''' in strErr, when the article or the unit is not known.
    ''' </summary>
    Public Overridable Function ConvQuantUMP(ByVal strDitta As String, ByVal strCodart As String, ByVal strUnmis As String, ByVal dColli As Decimal, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByRef dQuant As Decimal, ByVal b9 As Boolean, ByRef strErr As String, ByVal nDecimali As Integer, ByVal str12 As String, ByVal str13 As String, ByVal d14 As Decimal, ByVal str15 As String, ByVal d16 As Decimal, ByVal str17 As String, ByVal str18 As String) As Boolean
        Dim dttArt As New DataTable
        Dim dPerCollo As Decimal = QuantitaPerCollo(strDitta, strCodart, strUnmis, dttArt)
        strErr = ""
        If dttArt.Rows.Count = 0 Then
            strErr = oApp.Tr(Me, 134186410000000005, "Articolo |" & strCodart & "| inesistente")
            Return False
        End If
        If dPerCollo = 0 Then
            strErr = oApp.Tr(Me, 134186410000000006, "Unità di misura |" & strUnmis & "| non prevista per l'articolo |" & strCodart & "|")
            Return False
        End If
        dQuant = ArrDbl(dColli * dPerCollo, nDecimali)
        Return True
    End Function

End Class
