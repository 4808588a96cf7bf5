''' <summary> Data layer of the orders </summary>
Public Class CLDORGSOR
    Inherits CLD__BASE

    Public Overridable Function BloccaEvasione(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dtChkEva As DataTable) As Boolean
        Throw New NotImplementedException("BloccaEvasione")
    End Function

    Public Overridable Function BloccaEvasioneY(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dtChkEva As DataTable) As Boolean
        Throw New NotImplementedException("BloccaEvasioneY")
    End Function

    Public Overridable Function ApriOrdineGetOfaSalcon(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttMO As DataTable) As Boolean
        Throw New NotImplementedException("ApriOrdineGetOfaSalcon")
    End Function

    Public Overridable Function EsisteOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer) As Boolean
        Throw New NotImplementedException("EsisteOrdine")
    End Function

    Public Overridable Function DuplicaDocAllole(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal strNewTipork As String, ByVal nNewAnno As Integer, ByVal strNewSerie As String, ByVal lNewNumord As Integer) As Boolean
        Throw New NotImplementedException("DuplicaDocAllole")
    End Function

    Public Overridable Sub DeleteDocAllole(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal bArg6 As Boolean, ByVal oArg7 As Object)
        Throw New NotImplementedException("DeleteDocAllole")
    End Sub

    Public Overridable Function SalvaOrdine(ByRef ds As DataSet, ByVal strState As String, ByVal bEliminaTestord As Boolean, ByVal bModPM As Boolean, ByVal bModRA As Boolean, ByVal bModTCO As Boolean, ByVal bProgrCambiato As Boolean, ByVal bNuovoDaPrev As Boolean, ByVal strTipoPrev As String, ByVal nAnnoPrev As Integer, ByVal strSeriePrev As String, ByVal lNumPrev As Integer, ByVal bNuovoDaImportExport As Boolean, ByRef strMsgAvviso As String, ByVal strNetProDB As String) As Boolean
        Throw New NotImplementedException("SalvaOrdine")
    End Function

    Public Overridable Function SalvaDocumentoTestDataComp(ByVal strDitta As String, ByVal nControp As Integer, ByVal bModulo128 As Boolean, ByRef bRAGGR As Boolean) As Boolean
        Throw New NotImplementedException("SalvaDocumentoTestDataComp")
    End Function

    Public Overridable Function GetDatdocLastOrd(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String) As Date
        Throw New NotImplementedException("GetDatdocLastOrd")
    End Function

    Public Overridable Function CheckOrdInAvlavp(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("CheckOrdInAvlavp")
    End Function

    Public Overridable Function GetTebmagaTerzFormTabcent(ByVal strDitta As String, ByVal nCodcent As Integer, ByRef dttSide As DataTable) As Boolean
        Throw New NotImplementedException("GetTebmagaTerzFormTabcent")
    End Function

    Public Overridable Function CheckEsercizioInCa2(ByVal strDitta As String, ByVal strData As String) As Boolean
        Throw New NotImplementedException("CheckEsercizioInCa2")
    End Function

    Public Overridable Function GetTipcenaCa2(ByVal strDitta As String, ByVal nCodcena As Integer) As String
        Throw New NotImplementedException("GetTipcenaCa2")
    End Function

    Public Overridable Function CheckRDAcollegate(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer) As Boolean
        Throw New NotImplementedException("CheckRDAcollegate")
    End Function

    Public Overridable Function GetQuaevaOFA(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal strOatipo As String, ByVal nOaanno As Integer, ByVal strOaserie As String, ByVal lOanum As Integer, ByVal nOariga As Integer, ByRef decQuaOFA As Decimal, ByRef decQuaEvasa As Decimal, ByRef decColEvasa As Decimal, ByRef decValEvasa As Decimal, ByRef dttTmp1 As DataTable) As Boolean
        Throw New NotImplementedException("GetQuaevaOFA")
    End Function

    Public Overridable Function GetQuaevaOFAtc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal strOatipo As String, ByVal nOaanno As Integer, ByVal strOaserie As String, ByVal lOanum As Integer, ByVal nOariga As Integer, ByRef decScar() As Decimal, ByRef dttRows As DataTable) As Boolean
        Throw New NotImplementedException("GetQuaevaOFAtc")
    End Function

    Public Overridable Function CheckPM(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef dtt As DataTable) As Boolean
        Throw New NotImplementedException("CheckPM")
    End Function

    Public Overridable Function OrdStornaImportExport(ByVal strDitta As String, ByVal bExt As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef strMsg As String) As Boolean
        Throw New NotImplementedException("OrdStornaImportExport")
    End Function

    Public Overridable Function GetTimeStampTestord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer) As Date
        Throw New NotImplementedException("GetTimeStampTestord")
    End Function

    Public Overridable Function ScriviMotransPerCreaNota(ByVal strDitta As String, ByVal lIIMotrans As Integer, ByVal dttEC As DataTable) As Boolean
        Throw New NotImplementedException("ScriviMotransPerCreaNota")
    End Function

    Public Overridable Function GetWhereHlof(ByVal strDitta As String, ByVal lContoLead As Integer, ByVal nValuta As Integer) As String
        Throw New NotImplementedException("GetWhereHlof")
    End Function

    Public Overridable Function GetNnchiam(ByVal strDitta As String, ByVal nCodchia As Integer, ByRef dttCHIAM As DataTable) As Boolean
        Throw New NotImplementedException("GetNnchiam")
    End Function

    Public Overridable Function GetMovoff(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nVers As Integer, ByVal strSoloConfermate As String, ByRef dttMovOf As DataTable) As Boolean
        Throw New NotImplementedException("GetMovoff")
    End Function

    Public Overridable Function GetFirstTabcove(ByVal strDitta As String) As Integer
        Throw New NotImplementedException("GetFirstTabcove")
    End Function

    Public Overridable Function GetWhereHlmoOfa(ByVal strDitta As String, ByVal strTipork As String, ByVal bScorpo As Boolean, ByVal fSelContoDiv As Boolean, ByVal lConto As Integer, ByVal nValuta As Integer, ByVal bVisPrecOrd As Boolean) As String
        Throw New NotImplementedException("GetWhereHlmoOfa")
    End Function

    Public Overridable Function GetTestord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef dttTmp As DataTable) As Boolean
        Throw New NotImplementedException("GetTestord")
    End Function

    Public Overridable Function ZoomSeor(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lContoDa As Integer, ByVal lContoA As Integer, ByVal strDataDa As String, ByVal strDataA As String, ByVal strDatConsDa As String, ByVal strDatConsA As String, ByVal strEvaso As String, ByVal strRiferim As String, ByVal strDitta As String, ByVal strBlocco As String, ByVal strSospeso As String, ByVal bModuloCRM As Boolean, ByVal bIsCRMUser As Boolean, ByVal nSedoCodageAccdito As Integer, ByVal strWhereFiltriEstesi As String, ByVal strWhereFiltriEstesiRighe As String) As DataSet
        Throw New NotImplementedException("ZoomSeor")
    End Function

    Public Overridable Function RitornaCodcageAccdito(ByVal strDitta As String) As Integer
        Throw New NotImplementedException("RitornaCodcageAccdito")
    End Function

End Class
