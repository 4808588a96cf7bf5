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

    ''' <summary> Fills dtt with one row whose column Records counts the project-management movements of the order </summary>
    Public Overridable Function CheckPM(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef dtt As DataTable) As Boolean
        Return OpenRecordset("SELECT COUNT(*) AS Records FROM movpm WHERE codditt = @p0 AND pm_tipork = @p1 AND pm_anno = @p2 AND pm_serie = @p3 AND pm_numord = @p4",
                             dtt, strDitta, strTipork, nAnno, strSerie, lNumord)
    End Function

    ''' <summary>
    ''' Recomputes, in one transaction, the order's delivered quantities (mo_quaeva), packages (mo_coleva) and
    ''' closed flags from the stored order rows imported from it (mo_oa* = its row): a row is closed (mo_flevas
    ''' "S", else "C") when one of them closed it (mo_oasalcon "S") or all its quantity is delivered, the header
    ''' (td_flevas "S", else "N") when it has rows and all are closed; td_ultagg is renewed. With bExt (the links
    ''' extension) the links of those rows (mo_oaqtadis, mo_oacoldis) are first set back to the rows' own quantity
    ''' and packages. False, with the reason in strMsg, when the order is missing or the database refuses.
    ''' </summary>
    Public Overridable Function OrdStornaImportExport(ByVal strDitta As String, ByVal bExt As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef strMsg As String) As Boolean
        Dim oChiave As Object() = {strDitta, strTipork, nAnno, strSerie, lNumord, Now}
        Dim strRighe As String = "codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4"
        ' The rows d imported from row s of the order
        Dim strImportate As String = "FROM movord d WHERE d.codditt = s.codditt AND d.mo_oatipo = s.mo_tipork AND d.mo_oaanno = s.mo_anno" &
                                     " AND d.mo_oaserie = s.mo_serie AND d.mo_oanum = s.mo_numord AND d.mo_oariga = s.mo_riga"

        Using dbConn As Npgsql.NpgsqlConnection = ApriConnessione()
            Using dbTr As Npgsql.NpgsqlTransaction = dbConn.BeginTransaction()
                Try
                    If NTSCInt(CreaComando(dbConn, "SELECT COUNT(*) FROM testord WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", oChiave, dbTr).ExecuteScalar()) = 0 Then
                        strMsg = oApp.Tr(Me, 129381701250468750, "Ordine/impegno da stornare inesistente: storno non effettuato.")
                        Return False
                    End If

                    If bExt Then
                        CreaComando(dbConn, "UPDATE movord SET mo_oaqtadis = mo_quant, mo_oacoldis = mo_colli" &
                                    " WHERE codditt = @p0 AND mo_oatipo = @p1 AND mo_oaanno = @p2 AND mo_oaserie = @p3 AND mo_oanum = @p4", oChiave, dbTr).ExecuteNonQuery()
                    End If

                    CreaComando(dbConn, "UPDATE movord s SET mo_quaeva = COALESCE((SELECT SUM(d.mo_oaqtadis) " & strImportate & "), 0)," &
                                " mo_coleva = COALESCE((SELECT SUM(d.mo_oacoldis) " & strImportate & "), 0) WHERE s." & strRighe, oChiave, dbTr).ExecuteNonQuery()
                    CreaComando(dbConn, "UPDATE movord s SET mo_flevas = CASE WHEN EXISTS (SELECT 1 " & strImportate & " AND d.mo_oasalcon = 'S')" &
                                " OR (s.mo_quant <> 0 AND ABS(s.mo_quaeva) >= ABS(s.mo_quant)) THEN 'S' ELSE 'C' END WHERE s." & strRighe, oChiave, dbTr).ExecuteNonQuery()
                    CreaComando(dbConn, "UPDATE testord SET td_ultagg = @p5, td_flevas = CASE WHEN EXISTS (SELECT 1 FROM movord WHERE " & strRighe & ")" &
                                " AND NOT EXISTS (SELECT 1 FROM movord WHERE " & strRighe & " AND mo_flevas <> 'S') THEN 'S' ELSE 'N' END" &
                                " WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", oChiave, dbTr).ExecuteNonQuery()

                    dbTr.Commit()
                    Return True
                Catch ex As Exception
                    dbTr.Rollback()
                    strMsg = oApp.Tr(Me, 129381701250625000, "Storno non effettuato: ") & ex.Message
                    Return False
                End Try
            End Using
        End Using
    End Function

    Public Overridable Function GetTimeStampTestord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer) As Date
        Throw New NotImplementedException("GetTimeStampTestord")
    End Function

    ''' <summary>
    ''' Writes under the key lIIMotrans, in place of what it held, the rows of dttEC that have a quantity to assign
    ''' (xxo_qtadaass, "in conto"/"a saldo" in xxo_flevasass): the transit rows a picking note is made from.
    ''' </summary>
    Public Overridable Function ScriviMotransPerCreaNota(ByVal strDitta As String, ByVal lIIMotrans As Integer, ByVal dttEC As DataTable) As Boolean
        Using dbConn As Npgsql.NpgsqlConnection = ApriConnessione()
            Using dbTr As Npgsql.NpgsqlTransaction = dbConn.BeginTransaction()
                CreaComando(dbConn, "DELETE FROM motrans WHERE codditt = @p0 AND mt_ii = @p1", {strDitta, lIIMotrans}, dbTr).ExecuteNonQuery()
                For Each dtrEC As DataRow In dttEC.Select("xxo_qtadaass <> 0", "ec_riga")
                    CreaComando(dbConn, "INSERT INTO motrans (codditt, mt_ii, mt_tipork, mt_anno, mt_serie, mt_numord, mt_riga, mt_codart, mt_fase, mt_magaz, mt_unmis, mt_lotto, mt_quant, mt_flevas)" &
                                " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)",
                                {strDitta, lIIMotrans, NTSCStr(dtrEC("ec_tipork")), NTSCInt(dtrEC("ec_anno")), NTSCStr(dtrEC("ec_serie")), NTSCInt(dtrEC("ec_numord")), NTSCInt(dtrEC("ec_riga")),
                                 NTSCStr(dtrEC("ec_codart")), NTSCInt(dtrEC("ec_fase")), NTSCInt(dtrEC("ec_magaz")), NTSCStr(dtrEC("ec_unmis")), NTSCInt(dtrEC("ec_lotto")),
                                 NTSCDec(dtrEC("xxo_qtadaass")), NTSCStr(dtrEC("xxo_flevasass"))}, dbTr).ExecuteNonQuery()
                Next
                dbTr.Commit()
            End Using
        End Using
        Return True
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

    ''' <summary>
    ''' The order search: table TESTORD with the stored headers of company strDitta, type strTipork, year nAnno and
    ''' series strSerie, with the account's name an_descr1, that match: accounts lContoDa..lContoA (not for a CRM
    ''' user with the CRM module on: their search leaves out the customer/supplier filter); order and delivery dates
    ''' in the ranges given (dd/MM/yyyy, "" = no bound); fulfilled strEvaso, blocked strBlocco, suspended strSospeso
    ''' ("*" = any); a reference holding strRiferim ("" = any); agent nSedoCodageAccdito (0 = any); the caller's SQL
    ''' conditions on the header (strWhereFiltriEstesi) and on its rows (strWhereFiltriEstesiRighe, "" = none).
    ''' </summary>
    Public Overridable Function ZoomSeor(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lContoDa As Integer, ByVal lContoA As Integer, ByVal strDataDa As String, ByVal strDataA As String, ByVal strDatConsDa As String, ByVal strDatConsA As String, ByVal strEvaso As String, ByVal strRiferim As String, ByVal strDitta As String, ByVal strBlocco As String, ByVal strSospeso As String, ByVal bModuloCRM As Boolean, ByVal bIsCRMUser As Boolean, ByVal nSedoCodageAccdito As Integer, ByVal strWhereFiltriEstesi As String, ByVal strWhereFiltriEstesiRighe As String) As DataSet
        Dim dsZoom As New DataSet
        Dim dttZoom As DataTable = dsZoom.Tables.Add("TESTORD")
        Dim oParams As New List(Of Object) From {strDitta, strTipork, nAnno, strSerie}
        ' Adds the value to the parameters and gives its name
        Dim Par = Function(oValore As Object) As String
                      oParams.Add(oValore)
                      Return "@p" & (oParams.Count - 1).ToString
                  End Function
        Dim strSQL As String = "SELECT t.*, a.an_descr1 FROM testord t LEFT JOIN anagra a ON a.codditt = t.codditt AND a.an_conto = t.td_conto" &
                               " WHERE t.codditt = @p0 AND t.td_tipork = @p1 AND t.td_anno = @p2 AND t.td_serie = @p3"

        If Not (bModuloCRM And bIsCRMUser) Then strSQL &= " AND t.td_conto BETWEEN " & Par(lContoDa) & " AND " & Par(lContoA)
        If strDataDa.Trim <> "" Then strSQL &= " AND t.td_datord >= " & Par(NTSCDate(strDataDa).Date)
        If strDataA.Trim <> "" Then strSQL &= " AND t.td_datord < " & Par(NTSCDate(strDataA).Date.AddDays(1))
        If strDatConsDa.Trim <> "" Then strSQL &= " AND t.td_datcons >= " & Par(NTSCDate(strDatConsDa).Date)
        If strDatConsA.Trim <> "" Then strSQL &= " AND t.td_datcons < " & Par(NTSCDate(strDatConsA).Date.AddDays(1))
        If strEvaso <> "*" Then strSQL &= " AND t.td_flevas = " & Par(strEvaso)
        If strBlocco <> "*" Then strSQL &= " AND t.td_blocco = " & Par(strBlocco)
        If strSospeso <> "*" Then strSQL &= " AND t.td_sospeso = " & Par(strSospeso)
        If strRiferim.Trim <> "" Then strSQL &= " AND t.td_riferim ILIKE " & Par("%" & strRiferim.Trim & "%")
        If nSedoCodageAccdito <> 0 Then strSQL &= " AND t.td_codagen = " & Par(nSedoCodageAccdito)
        If strWhereFiltriEstesi.Trim <> "" Then strSQL &= " AND (" & strWhereFiltriEstesi & ")"
        If strWhereFiltriEstesiRighe.Trim <> "" Then
            strSQL &= " AND EXISTS (SELECT 1 FROM movord WHERE movord.codditt = t.codditt AND movord.mo_tipork = t.td_tipork AND movord.mo_anno = t.td_anno" &
                      " AND movord.mo_serie = t.td_serie AND movord.mo_numord = t.td_numord AND (" & strWhereFiltriEstesiRighe & "))"
        End If

        OpenRecordset(strSQL & " ORDER BY t.td_numord", dttZoom, oParams.ToArray)
        Return dsZoom
    End Function

    ''' <summary> The associated firm of company strDitta, the first by ad_progr when it has several; 0 when none </summary>
    Public Overridable Function RitornaCodcageAccdito(ByVal strDitta As String) As Integer
        Return NTSCInt(ExecuteScalar("SELECT ad_codcage FROM accdito WHERE codditt = @p0 ORDER BY ad_progr LIMIT 1", strDitta))
    End Function

End Class
