''' <summary> Data layer of the orders </summary>
Public Class CLDORGSOR
    Inherits CLD__BASE

    Public Overridable Function BloccaEvasione(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dtChkEva As DataTable) As Boolean
        ' the open picking-note rows taken from the order line
        Return OpenRecordset("SELECT mm_numdoc, mm_serie, mm_anno, mm_riga FROM movmag WHERE codditt = @p0 AND mm_ortipo = @p1 AND mm_oranno = @p2" &
                             " AND mm_orserie = @p3 AND mm_ornum = @p4 AND mm_orriga = @p5 AND mm_flevas <> 'S' ORDER BY mm_anno, mm_numdoc, mm_riga",
                             dtChkEva, strDitta, strTipork, nAnno, strSerie, lNumdoc, nRiga)
    End Function

    Public Overridable Function BloccaEvasioneY(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dtChkEva As DataTable) As Boolean
        ' the open picking-note rows taken from the commitments (Y) linked to the production order line
        Return OpenRecordset("SELECT mm_numdoc, mm_serie, mm_anno, mm_riga FROM movmag JOIN movord ON movord.codditt = movmag.codditt" &
                             " AND mo_tipork = mm_ortipo AND mo_anno = mm_oranno AND mo_serie = mm_orserie AND mo_numord = mm_ornum AND mo_riga = mm_orriga" &
                             " WHERE movmag.codditt = @p0 AND mm_ortipo = 'Y' AND mm_oranno = @p1 AND mm_orserie = @p2 AND mm_ornum = @p3 AND mo_rigaor = @p4" &
                             " AND mm_flevas <> 'S' ORDER BY mm_anno, mm_numdoc, mm_riga", dtChkEva, strDitta, nAnno, strSerie, lNumdoc, nRiga)
    End Function

    Public Overridable Function ApriOrdineGetOfaSalcon(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttMO As DataTable) As Boolean
        ' Each row of the order that comes from an open order, with the fulfilment state of its source line
        Return OpenRecordset("SELECT m.mo_riga, o.mo_flevas FROM movord m INNER JOIN movord o ON o.codditt = m.codditt AND o.mo_tipork = m.mo_oatipo" &
                             " AND o.mo_anno = m.mo_oaanno AND o.mo_serie = m.mo_oaserie AND o.mo_numord = m.mo_oanum AND o.mo_riga = m.mo_oariga" &
                             " WHERE m.codditt = @p0 AND m.mo_tipork = @p1 AND m.mo_anno = @p2 AND m.mo_serie = @p3 AND m.mo_numord = @p4 AND m.mo_oanum <> 0" &
                             " ORDER BY m.mo_riga", dttMO, strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)
    End Function

    ''' <summary> True when a document of that type, year, series and number is stored </summary>
    Public Overridable Function EsisteOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer) As Boolean
        Return NTSCInt(ExecuteScalar("SELECT COUNT(*) FROM testord WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4",
                                     strDitta, strTipork, nAnno, strSerie, lNumord)) > 0
    End Function

    ''' <summary>
    ''' Copies the attachments of the source document to the new one. False when the database refuses
    ''' the copy (the new key already holds attachments): the caller then removes the new key's ones.
    ''' </summary>
    Public Overridable Function DuplicaDocAllole(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal strNewTipork As String, ByVal nNewAnno As Integer, ByVal strNewSerie As String, ByVal lNewNumord As Integer) As Boolean
        Try
            Execute("INSERT INTO allole (codditt, ao_tipork, ao_anno, ao_serie, ao_numord, ao_progr, ao_nomfile, ao_descr)" &
                    " SELECT codditt, @p5, @p6, @p7, @p8, ao_progr, ao_nomfile, ao_descr FROM allole" &
                    " WHERE codditt = @p0 AND ao_tipork = @p1 AND ao_anno = @p2 AND ao_serie = @p3 AND ao_numord = @p4",
                    strDitta, strTipork, nAnno, strSerie, lNumord, strNewTipork, nNewAnno, strNewSerie, lNewNumord)
            Return True
        Catch ex As Npgsql.PostgresException
            Return False
        End Try
    End Function

    ''' <summary> Removes the attachments of the document </summary>
    Public Overridable Sub DeleteDocAllole(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal bArg6 As Boolean, ByVal oArg7 As Object)
        Execute("DELETE FROM allole WHERE codditt = @p0 AND ao_tipork = @p1 AND ao_anno = @p2 AND ao_serie = @p3 AND ao_numord = @p4",
                strDitta, strTipork, nAnno, strSerie, lNumord)
    End Sub

    ''' <summary> Fills dttRegistro with the register of the documents of type strTipork, the latest first </summary>
    Public Overridable Function GetRegistroDoc(ByVal strDitta As String, ByVal strTipork As String, ByRef dttRegistro As DataTable) As Boolean
        Return OpenRecordset("SELECT t.td_tipork, t.td_anno, t.td_serie, t.td_numord, t.td_datord, t.td_conto, a.an_descr1" &
                             " FROM testord t LEFT JOIN anagra a ON a.codditt = t.codditt AND a.an_conto = t.td_conto" &
                             " WHERE t.codditt = @p0 AND t.td_tipork = @p1 ORDER BY t.td_anno DESC, t.td_numord DESC", dttRegistro, strDitta, strTipork)
    End Function

    Public Overridable Function SalvaOrdine(ByRef ds As DataSet, ByVal strState As String, ByVal bEliminaTestord As Boolean, ByVal bModPM As Boolean, ByVal bModRA As Boolean, ByVal bModTCO As Boolean, ByVal bProgrCambiato As Boolean, ByVal bNuovoDaPrev As Boolean, ByVal strTipoPrev As String, ByVal nAnnoPrev As Integer, ByVal strSeriePrev As String, ByVal lNumPrev As Integer, ByVal bNuovoDaImportExport As Boolean, ByRef strMsgAvviso As String, ByVal strNetProDB As String) As Boolean
        ' Header, rows, commitments, size rows, activities and resources go in one transaction: the stored
        ' parts of the order are replaced by those of the DataSet (et_/ec_ written back as td_/mo_).
        Dim dtrT As DataRow = ds.Tables("TESTA").Rows(0)
        Dim strDitta As String = NTSCStr(dtrT("codditt"))
        Dim strTipork As String = NTSCStr(dtrT("et_tipork"))
        Dim nAnno As Integer = NTSCInt(dtrT("et_anno"))
        Dim strSerie As String = NTSCStr(dtrT("et_serie"))
        Dim lNumord As Integer = NTSCInt(dtrT("et_numdoc"))
        Dim strTipiDoc As String() = If(strTipork = "H", {"H", "Y"}, {strTipork})
        Using dbConn As Npgsql.NpgsqlConnection = ApriConnessione()
            Using dbTr As Npgsql.NpgsqlTransaction = dbConn.BeginTransaction()
                If strState = "N" Then
                    If NTSCInt(CreaComando(dbConn, "SELECT COUNT(*) FROM testord WHERE codditt = @p0 AND td_tipork = ANY(@p1) AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4",
                                           {strDitta, strTipiDoc, nAnno, strSerie, lNumord}, dbTr).ExecuteScalar()) > 0 Then
                        Dim lNumUsato As Integer = lNumord
                        lNumord = NTSCInt(CreaComando(dbConn, "SELECT COALESCE(MAX(td_numord), 0) + 1 FROM testord WHERE codditt = @p0 AND td_tipork = ANY(@p1) AND td_anno = @p2 AND td_serie = @p3",
                                                      {strDitta, strTipiDoc, nAnno, strSerie}, dbTr).ExecuteScalar())
                        dtrT("et_numdoc") = lNumord
                        strMsgAvviso = "*N*" & oApp.Tr(Me, 0, "Il numero |" & lNumUsato & "| è già utilizzato: il documento è stato salvato con il numero |" & lNumord & "|.")
                    End If
                Else
                    AggiornaEvasoOrigine(dbConn, dbTr, strDitta, strTipork, nAnno, strSerie, lNumord, -1)
                End If
                Dim oChiave As Object() = {strDitta, strTipiDoc, nAnno, strSerie, lNumord}
                For Each strTabella As String In {"movord", "movordtc"}
                    CreaComando(dbConn, "DELETE FROM " & strTabella & " WHERE codditt = @p0 AND mo_tipork = ANY(@p1) AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4", oChiave, dbTr).ExecuteNonQuery()
                Next
                CreaComando(dbConn, "DELETE FROM attivit WHERE codditt = @p0 AND at_tipork = ANY(@p1) AND at_anno = @p2 AND at_serie = @p3 AND at_numord = @p4", oChiave, dbTr).ExecuteNonQuery()
                CreaComando(dbConn, "DELETE FROM assris WHERE codditt = @p0 AND as_tipork = ANY(@p1) AND as_anno = @p2 AND as_serie = @p3 AND as_numord = @p4", oChiave, dbTr).ExecuteNonQuery()
                CreaComando(dbConn, "DELETE FROM proesec WHERE codditt = @p0 AND pe_tipork = ANY(@p1) AND pe_anno = @p2 AND pe_serie = @p3 AND pe_numord = @p4", oChiave, dbTr).ExecuteNonQuery()
                CreaComando(dbConn, "DELETE FROM testord WHERE codditt = @p0 AND td_tipork = ANY(@p1) AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4", oChiave, dbTr).ExecuteNonQuery()
                If strState <> "D" Then
                    ' PostgreSQL keeps microseconds: the stamp kept in the DataSet is the stored one
                    Dim dtUltagg As Date = NTSCDate(dtrT("et_ultagg"))
                    dtUltagg = dtUltagg.AddTicks(-(dtUltagg.Ticks Mod 10))
                    dtrT("et_ultagg") = dtUltagg
                    If bNuovoDaPrev And strState = "N" Then
                        ' the quote the new order was made from: the orders born from a quote are read through it
                        dtrT("et_tipoprev") = strTipoPrev
                        dtrT("et_annoprev") = nAnnoPrev
                        dtrT("et_serieprev") = strSeriePrev
                        dtrT("et_numprev") = lNumPrev
                    End If
                    For Each strTipoDoc As String In strTipiDoc
                        ScriviRighe(dbConn, dbTr, "testord", ds.Tables("TESTA").Rows.Cast(Of DataRow), strTipoDoc, nAnno, strSerie, lNumord, dtUltagg)
                    Next
                    ScriviRighe(dbConn, dbTr, "movord", ds.Tables("CORPO").Rows.Cast(Of DataRow), strTipork, nAnno, strSerie, lNumord, dtUltagg)
                    ScriviRighe(dbConn, dbTr, "movordtc", ds.Tables("CORPOTC").Rows.Cast(Of DataRow), strTipork, nAnno, strSerie, lNumord, dtUltagg)
                    If strTipork = "H" Then
                        ScriviRighe(dbConn, dbTr, "movord", ds.Tables("CORPOIMP").Rows.Cast(Of DataRow), "Y", nAnno, strSerie, lNumord, dtUltagg)
                        ScriviRighe(dbConn, dbTr, "movordtc", ds.Tables("CORPOIMPTC").Rows.Cast(Of DataRow), "Y", nAnno, strSerie, lNumord, dtUltagg)
                    End If
                    ScriviRighe(dbConn, dbTr, "attivit", ds.Tables("ATTIVIT").Rows.Cast(Of DataRow), strTipork, nAnno, strSerie, lNumord, dtUltagg)
                    ScriviRighe(dbConn, dbTr, "assris", ds.Tables("ASSRIS").Rows.Cast(Of DataRow), strTipork, nAnno, strSerie, lNumord, dtUltagg)
                    AggiornaEvasoOrigine(dbConn, dbTr, strDitta, strTipork, nAnno, strSerie, lNumord, 1)
                    CreaComando(dbConn, "INSERT INTO numera (codditt, nu_tipork, nu_serie, nu_anno, nu_numero) VALUES (@p0, @p1, @p2, @p3, @p4)" &
                                " ON CONFLICT (codditt, nu_tipork, nu_serie, nu_anno) DO UPDATE SET nu_numero = GREATEST(numera.nu_numero, EXCLUDED.nu_numero)",
                                {strDitta, TipoNumeratore(strTipork), strSerie, nAnno, lNumord}, dbTr).ExecuteNonQuery()
                End If
                dbTr.Commit()
            End Using
        End Using
        ds.AcceptChanges()
        Return True
    End Function

    ''' <summary>
    ''' bRAGGR True when counterpart nControp posts to an account that requires a valid accrual period (ac_accperi
    ''' "S"): its GL account, and with analytic accounting (module bit 128) its CA account too
    ''' </summary>
    Public Overridable Function SalvaDocumentoTestDataComp(ByVal strDitta As String, ByVal nControp As Integer, ByVal bModulo128 As Boolean, ByRef bRAGGR As Boolean) As Boolean
        bRAGGR = NTSCInt(ExecuteScalar("SELECT COUNT(*) FROM tabcove t JOIN anagca a ON a.codditt = t.codditt" &
                                       " AND (a.ac_conto = t.tb_concove OR (@p2 AND a.ac_conto = t.tb_concova))" &
                                       " WHERE t.codditt = @p0 AND t.tb_codcove = @p1 AND a.ac_conto <> 0 AND a.ac_accperi = 'S'",
                                       strDitta, nControp, bModulo128)) > 0
        Return True
    End Function

    Public Overridable Function GetDatdocLastOrd(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String) As Date
        Return NTSCDate(ExecuteScalar("SELECT MAX(td_datord) FROM testord WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3",
                                      strDitta, strTipork, nAnno, strSerie))
    End Function

    Public Overridable Function CheckOrdInAvlavp(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef dttOut As DataTable) As Boolean
        ' the work phases of the order already started or completed
        Return OpenRecordset("SELECT lce_orriga, lce_codart, lce_progr FROM avlavp WHERE codditt = @p0 AND lce_tipork = @p1 AND lce_anno = @p2" &
                             " AND lce_serie = @p3 AND lce_numord = @p4 ORDER BY lce_progr", dttOut, strDitta, strTipork, nAnno, strSerie, lNumord)
    End Function

    ''' <summary> Fills dttSide with the record of the warehouse of work centre nCodcent (no row when there is none) </summary>
    Public Overridable Function GetTabmagaTerzFromTabcent(ByVal strDitta As String, ByVal nCodcent As Integer, ByRef dttSide As DataTable) As Boolean
        Return OpenRecordset("SELECT tabmaga.* FROM tabcent INNER JOIN tabmaga ON tabmaga.codditt = tabcent.codditt AND tabmaga.tb_codmaga = tabcent.tb_magterz" &
                             " WHERE tabcent.codditt = @p0 AND tabcent.tb_codcent = @p1", dttSide, strDitta, nCodcent)
    End Function

    ''' <summary> True when the CA fiscal year that holds the date (a short date of the current culture) is kept in CA2 </summary>
    Public Overridable Function CheckEsercizioInCa2(ByVal strDitta As String, ByVal strData As String) As Boolean
        Dim dtData As Date = Date.Parse(strData, Globalization.CultureInfo.CurrentCulture).Date
        Return NTSCInt(ExecuteScalar("SELECT COUNT(*) FROM tabesca WHERE codditt = @p0 AND tb_flca2 = 'S' AND @p1 BETWEEN tb_datini AND tb_datfin",
                                     strDitta, dtData)) > 0
    End Function

    ''' <summary> Type of the CA2 cost centre nCodcena ("P" principal); "*" when the centre is not in the table, so no type to check </summary>
    Public Overridable Function GetTipcenaCa2(ByVal strDitta As String, ByVal nCodcena As Integer) As String
        Dim oTipo As Object = ExecuteScalar("SELECT tb_tipcena FROM tabcena WHERE codditt = @p0 AND tb_codcena = @p1", strDitta, nCodcena)
        If oTipo Is Nothing OrElse IsDBNull(oTipo) Then Return "*"
        Return oTipo.ToString.ToUpper
    End Function

    Public Overridable Function CheckRDAcollegate(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer) As Boolean
        Return NTSCInt(ExecuteScalar("SELECT COUNT(*) FROM rdacoll WHERE codditt = @p0 AND rc_tipork = @p1 AND rc_anno = @p2 AND rc_serie = @p3 AND rc_numord = @p4",
                                     strDitta, strTipork, nAnno, strSerie, lNumord)) > 0
    End Function

    ''' <summary> Parameters @p0..@p9 of the released-quantity lookups: the source line (o), and the stored rows (m) of this order linked to it </summary>
    Private Const strRigaOrigine As String = "o.codditt = @p0 AND o.mo_tipork = @p5 AND o.mo_anno = @p6 AND o.mo_serie = @p7 AND o.mo_numord = @p8 AND o.mo_riga = @p9"
    Private Const strRigheLegate As String = "m.codditt = @p0 AND m.mo_tipork = @p1 AND m.mo_anno = @p2 AND m.mo_serie = @p3 AND m.mo_numord = @p4" &
        " AND m.mo_oatipo = @p5 AND m.mo_oaanno = @p6 AND m.mo_oaserie = @p7 AND m.mo_oanum = @p8 AND m.mo_oariga = @p9"

    Public Overridable Function GetQuaevaOFA(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal strOatipo As String, ByVal nOaanno As Integer, ByVal strOaserie As String, ByVal lOanum As Integer, ByVal nOariga As Integer, ByRef decQuaOFA As Decimal, ByRef decQuaEvasa As Decimal, ByRef decColEvasa As Decimal, ByRef decValEvasa As Decimal, ByRef dttTmp1 As DataTable) As Boolean
        ' The source line's residual (quantity, packages, value) and, beside it, what the stored rows of this
        ' order already released from it (nothing for a new order, lNumord 0)
        OpenRecordset("SELECT o.mo_flevas, o.mo_quant, o.mo_quant - o.mo_quaeva AS ""QuaDiff"", o.mo_colli - o.mo_coleva AS ""ColDiff""," &
                      " o.mo_valore - o.mo_valeva AS mo_valore, e.* FROM movord o CROSS JOIN (SELECT COALESCE(SUM(m.mo_oaqtadis), 0) AS xx_quaevasa," &
                      " COALESCE(SUM(m.mo_oacoldis), 0) AS xx_colevasa, COALESCE(SUM(m.mo_oavaldis), 0) AS xx_valevasa FROM movord m WHERE " & strRigheLegate & ") e" &
                      " WHERE " & strRigaOrigine, dttTmp1, strDitta, strTipork, nAnno, strSerie, lNumord, strOatipo, nOaanno, strOaserie, lOanum, nOariga)
        decQuaOFA = 0 : decQuaEvasa = 0 : decColEvasa = 0 : decValEvasa = 0
        If dttTmp1.Rows.Count > 0 Then
            decQuaOFA = NTSCDec(dttTmp1.Rows(0)("mo_quant"))
            decQuaEvasa = NTSCDec(dttTmp1.Rows(0)("xx_quaevasa"))
            decColEvasa = NTSCDec(dttTmp1.Rows(0)("xx_colevasa"))
            decValEvasa = NTSCDec(dttTmp1.Rows(0)("xx_valevasa"))
        End If
        Return True
    End Function

    Public Overridable Function GetQuaevaOFAtc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal strOatipo As String, ByVal nOaanno As Integer, ByVal strOaserie As String, ByVal lOanum As Integer, ByVal nOariga As Integer, ByRef decScar() As Decimal, ByRef dttRows As DataTable) As Boolean
        ' Per size: the source line's residual (QuaDiff01..24) and its state (FLEVAS); into decScar(1..24) what the
        ' stored rows of this order already released from it
        Dim dttScar As New DataTable
        Dim strResidui As String = ""
        Dim strScar As String = ""
        For i As Integer = 1 To 24
            strResidui &= ", t.mo_quant" & i.ToString("00") & " - t.mo_quaeva" & i.ToString("00") & " AS ""QuaDiff" & i.ToString("00") & """"
            strScar &= IIf(i = 1, "", ", ").ToString & "COALESCE(SUM(t.mo_qtadis" & i.ToString("00") & "), 0) AS xx_scar" & i.ToString("00")
        Next
        OpenRecordset("SELECT o.mo_flevas AS ""FLEVAS""" & strResidui & " FROM movord o INNER JOIN movordtc t USING (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga)" &
                      " WHERE " & strRigaOrigine, dttRows, strDitta, strTipork, nAnno, strSerie, lNumord, strOatipo, nOaanno, strOaserie, lOanum, nOariga)
        OpenRecordset("SELECT " & strScar & " FROM movord m INNER JOIN movordtc t USING (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga)" &
                      " WHERE " & strRigheLegate, dttScar, strDitta, strTipork, nAnno, strSerie, lNumord, strOatipo, nOaanno, strOaserie, lOanum, nOariga)
        For i As Integer = 1 To 24
            decScar(i) = NTSCDec(dttScar.Rows(0)("xx_scar" & i.ToString("00")))
        Next
        Return True
    End Function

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
    ''' and packages. False, with the reason in strMsg, when the order is missing, another user holds it open or the
    ''' database refuses.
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
                    ' Another user's changes would overwrite the recomputed values
                    Dim strLock As String = GetDocumentLock(strDitta, strTipork, nAnno, strSerie, lNumord, 0, oApp.User.Nome)
                    If strLock <> "" Then
                        strMsg = oApp.Tr(Me, 129381701250546875, "Ordine/impegno in uso da |" & strLock & "|: storno non effettuato.")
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
        Return NTSCDate(ExecuteScalar("SELECT td_ultagg FROM testord WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4",
                                      strDitta, strTipork, nAnno, strSerie, lNumord))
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
        ' The quotes of the lead account in the currency (SQL text on testord for the caller's lookup)
        Return "testord.codditt = " & CStrSQL(strDitta) & " AND td_tipork = 'Q' AND td_conto = " & CDblSQL(lContoLead) & " AND td_valuta = " & CDblSQL(nValuta)
    End Function

    Public Overridable Function GetNnchiam(ByVal strDitta As String, ByVal nCodchia As Integer, ByRef dttCHIAM As DataTable) As Boolean
        Return OpenRecordset("SELECT * FROM nnchiam WHERE codditt = @p0 AND op_codchia = @p1", dttCHIAM, strDitta, nCodchia)
    End Function

    Public Overridable Function GetMovoff(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nVers As Integer, ByVal strSoloConfermate As String, ByRef dttMovOf As DataTable) As Boolean
        ' The rows of the quote's version; with strSoloConfermate "S" only the confirmed ones
        Return OpenRecordset("SELECT * FROM movord WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4" &
                             " AND mo_vers = @p5" & IIf(strSoloConfermate = "S", " AND mo_confermato = 'S'", "").ToString & " ORDER BY mo_riga",
                             dttMovOf, strDitta, strTipork, nAnno, strSerie, lNumord, nVers)
    End Function

    Public Overridable Function GetFirstTabcove(ByVal strDitta As String) As Integer
        Return NTSCInt(ExecuteScalar("SELECT MIN(tb_codcove) FROM tabcove WHERE codditt = @p0", strDitta))
    End Function

    Public Overridable Function GetWhereHlmoOfa(ByVal strDitta As String, ByVal strTipork As String, ByVal bScorpo As Boolean, ByVal fSelContoDiv As Boolean, ByVal lConto As Integer, ByVal nValuta As Integer, ByVal bVisPrecOrd As Boolean) As String
        ' The open rows (not closed) of the open orders a document of type strTipork imports: open supplier
        ' orders ($) for a supplier order, open customer commitments (V) otherwise; their header in the
        ' document's currency and VAT-included mode and, unless fSelContoDiv, of its account; orders of
        ' earlier years only with bVisPrecOrd (SQL text on movord for the caller's lookup)
        Dim strWhere As String = "movord.codditt = " & CStrSQL(strDitta) & " AND mo_tipork = " & CStrSQL(IIf(strTipork = "O", "$", "V")) & " AND mo_flevas <> 'S'" &
            " AND EXISTS (SELECT 1 FROM testord WHERE testord.codditt = movord.codditt AND td_tipork = mo_tipork AND td_anno = mo_anno" &
            " AND td_serie = mo_serie AND td_numord = mo_numord AND td_valuta = " & CDblSQL(nValuta) & " AND td_scorpo " & IIf(bScorpo, "= 'S'", "<> 'S'").ToString
        If Not fSelContoDiv Then strWhere &= " AND td_conto = " & CDblSQL(lConto)
        strWhere &= ")"
        If Not bVisPrecOrd Then strWhere &= " AND mo_anno >= " & CDblSQL(Now.Year)
        Return strWhere
    End Function

    Public Overridable Function GetTestord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef dttTmp As DataTable) As Boolean
        Return OpenRecordset("SELECT * FROM testord WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4",
                             dttTmp, strDitta, strTipork, nAnno, strSerie, lNumord)
    End Function

    ''' <summary>
    ''' The order search: table TESTORD with the stored headers of company strDitta, type strTipork, year nAnno and
    ''' series strSerie, with the account's name an_descr1, that match: accounts lContoDa..lContoA (not for a CRM
    ''' user with the CRM module on: their search leaves out the customer/supplier filter); order and delivery dates
    ''' in the ranges given (dates as the current culture writes them, "" = no bound); fulfilled strEvaso, blocked strBlocco, suspended strSospeso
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

    ''' <summary> Register of a document type: V orders number in their own register "VV" </summary>
    Public Function TipoNumeratore(ByVal strTipork As String) As String
        Return If(strTipork = "V", "VV", strTipork)
    End Function

    ''' <summary>
    ''' Loads the stored order (or, with bNuovo, the same empty structure) into ds, in tables named as the
    ''' stored ones, with the computed xx_/xxo_ columns added. For H orders MOVORDIMP holds the Y commitments.
    ''' </summary>
    Public Overridable Function ApriOrdine(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef ds As DataSet) As Boolean
        Dim strFiltro As String = If(bNuovo, " AND false", "")
        Dim strRighe As String = "SELECT m.*, COALESCE(a.ar_codtagl, 0) AS xxo_codtagl, COALESCE(NULLIF(a.ar_gescomm, ' '), 'N')::varchar AS xxo_gescomm," &
            " NULLIF(a.ar_coddb, '') AS xxo_coddb, COALESCE(NULLIF(a.ar_geslotti, ' '), 'N')::varchar AS xxo_geslotti, ''::varchar AS xxo_codarfo," &
            " ' '::varchar AS xxo_darave, ' '::varchar AS xxo_destask, 'C'::varchar AS xxo_flevasass, ''::varchar AS xxo_gestcost, 0::numeric AS xxo_pmqtadisda," &
            " 0::numeric AS xxo_pmqtares, 0::numeric AS xxo_pmqtarim, ''::varchar AS xxo_pmtaskid, 0::numeric AS xxo_pmvaldisda, 0::numeric AS xxo_pmvalres," &
            " 0::numeric AS xxo_pmvalrim, ''::varchar AS xxo_prevgrup, 0::numeric AS xxo_qtadaass" &
            " FROM movord m LEFT JOIN artico a ON a.codditt = m.codditt AND a.ar_codart = m.mo_codart" &
            " WHERE m.codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4" & strFiltro & " ORDER BY mo_riga"
        Dim strTipoImp As String = If(strTipork = "H" And Not bNuovo, "Y", "")
        ' the descriptions of the header's contracts and person, as their handlers set them
        Dim strDescrContratti As String = String.Concat({"", "2", "3", "4", "5", "6"}.Select(Function(n) ", COALESCE((SELECT cc_descr FROM contrcli c WHERE c.codditt = t.codditt AND c.cc_codice = t.td_codtes" & n & "), '')::varchar AS xx_codtes" & n))
        Dim oTabelle As String()() = {
            New String() {"TESTORD", "SELECT t.*" & strDescrContratti & ", COALESCE((SELECT TRIM(concat(og_descont, ' ', og_descont2)) FROM organig o WHERE o.codditt = t.codditt AND o.og_progr = t.td_organig), '')::varchar AS xx_organig" &
                " FROM testord t WHERE codditt = @p0 AND td_tipork = @p1 AND td_anno = @p2 AND td_serie = @p3 AND td_numord = @p4" & strFiltro, strTipork},
            New String() {"MOVORD", strRighe, strTipork},
            New String() {"MOVORDIMP", strRighe, strTipoImp},
            New String() {"MOVORDTC", "SELECT * FROM movordtc WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4" & strFiltro & " ORDER BY mo_riga", strTipork},
            New String() {"MOVORDIMPTC", "SELECT * FROM movordtc WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4" & strFiltro & " ORDER BY mo_riga", strTipoImp},
            New String() {"ATTIVIT", "SELECT * FROM attivit WHERE codditt = @p0 AND at_tipork = @p1 AND at_anno = @p2 AND at_serie = @p3 AND at_numord = @p4" & strFiltro & " ORDER BY at_riga, at_fase", strTipork},
            New String() {"ASSRIS", "SELECT * FROM assris WHERE codditt = @p0 AND as_tipork = @p1 AND as_anno = @p2 AND as_serie = @p3 AND as_numord = @p4" & strFiltro & " ORDER BY as_riga, as_fase, as_progr", strTipork},
            New String() {"PROESEC", "SELECT * FROM proesec WHERE codditt = @p0 AND pe_tipork = @p1 AND pe_anno = @p2 AND pe_serie = @p3 AND pe_numord = @p4" & strFiltro, strTipork}}
        ds = New DataSet
        For Each oTabella As String() In oTabelle
            Dim dtt As DataTable = ds.Tables.Add(oTabella(0))
            OpenRecordset(oTabella(1), dtt, strDitta, oTabella(2), nAnno, strSerie, lNumord)
        Next
        ' the text columns know their stored lengths, so that a longer value is refused before the save
        Dim dttLunghezze As New DataTable
        OpenRecordset("SELECT table_name, column_name, character_maximum_length FROM information_schema.columns WHERE table_schema = current_schema() AND character_maximum_length IS NOT NULL", dttLunghezze)
        For Each dtt As DataTable In ds.Tables
            For Each dtrLun As DataRow In dttLunghezze.Select("table_name = '" & dtt.TableName.Replace("IMP", "").ToLower & "'")
                If dtt.Columns.Contains(dtrLun("column_name").ToString) Then dtt.Columns(dtrLun("column_name").ToString).MaxLength = NTSCInt(dtrLun("character_maximum_length"))
            Next
        Next
        Return True
    End Function

    ''' <summary> Inserts the rows of an entity table into a stored table under the given key, its stored columns only </summary>
    Protected Sub ScriviRighe(ByVal dbConn As Npgsql.NpgsqlConnection, ByVal dbTr As Npgsql.NpgsqlTransaction, ByVal strTabella As String, ByVal oRighe As IEnumerable(Of DataRow),
                              ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal dtUltagg As Date)
        Dim strPrefisso As String = strTabella.Substring(0, 2)
        Dim dttCol As New DataTable
        Using dbDa As New Npgsql.NpgsqlDataAdapter(CreaComando(dbConn, "SELECT column_name FROM information_schema.columns WHERE table_schema = current_schema() AND table_name = @p0", {strTabella}, dbTr))
            dbDa.Fill(dttCol)
        End Using
        Dim oColonne As HashSet(Of String) = dttCol.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToHashSet
        Dim strPrefNum As String = If(strTabella = "testord", "td_", If(strTabella = "attivit", "at_", If(strTabella = "assris", "as_", "mo_")))
        Dim oChiave As New Dictionary(Of String, Object) From {{"codditt", oApp.Ditta}, {strPrefNum & "tipork", strTipork}, {strPrefNum & "anno", nAnno},
                                                               {strPrefNum & "serie", strSerie}, {strPrefNum & "numord", lNumord}, {strPrefNum & "ultagg", dtUltagg}}
        For Each dtr As DataRow In oRighe
            If dtr.RowState = DataRowState.Deleted Then Continue For
            Dim oValori As New Dictionary(Of String, Object)
            For Each dtc As DataColumn In dtr.Table.Columns
                Dim strNome As String = dtc.ColumnName.ToLower
                If strNome = "et_numdoc" Then strNome = "td_numord"
                If strNome = "et_datdoc" Then strNome = "td_datord"
                If strNome.StartsWith("et_") Then strNome = "td_" & strNome.Substring(3)
                If strNome.StartsWith("ec_") Then strNome = "mo_" & strNome.Substring(3)
                If oColonne.Contains(strNome) Then oValori(strNome) = dtr(dtc)
            Next
            For Each oCampo As KeyValuePair(Of String, Object) In oChiave
                If oColonne.Contains(oCampo.Key) Then oValori(oCampo.Key) = oCampo.Value
            Next
            Dim strNomi As String() = oValori.Keys.ToArray
            CreaComando(dbConn, "INSERT INTO " & strTabella & " (" & String.Join(", ", strNomi) & ") VALUES (" &
                        String.Join(", ", strNomi.Select(Function(n, i) "@p" & i)) & ")", oValori.Values.ToArray, dbTr).ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' Applies to the source rows (ec_oa* links) what the stored rows of this order released: nSegno -1 before
    ''' the stored rows are replaced or deleted (takes it back), +1 once the new rows are written.
    ''' </summary>
    Protected Overridable Sub AggiornaEvasoOrigine(ByVal dbConn As Npgsql.NpgsqlConnection, ByVal dbTr As Npgsql.NpgsqlTransaction, ByVal strDitta As String, ByVal strTipork As String,
                                                  ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nSegno As Integer)
        ' per source line: the released quantity, packages and value (and per size the released quantities)
        ' of the stored rows linked to it; a row closing it (mo_oasalcon 'S') closes it, and taking it back reopens it
        Dim oParams As Object() = {strDitta, strTipork, nAnno, strSerie, lNumord, nSegno}
        ' the sums r (columns strCampi over the rows m, and t for sizes) of each source line o
        Dim Legami = Function(strCampi As String, strRighe As String) As String
                         Return " FROM (SELECT m.codditt, m.mo_oatipo, m.mo_oaanno, m.mo_oaserie, m.mo_oanum, m.mo_oariga" & strCampi & " FROM " & strRighe &
                                " WHERE m.codditt = @p0 AND m.mo_tipork = @p1 AND m.mo_anno = @p2 AND m.mo_serie = @p3 AND m.mo_numord = @p4 AND m.mo_oanum <> 0" &
                                " GROUP BY m.codditt, m.mo_oatipo, m.mo_oaanno, m.mo_oaserie, m.mo_oanum, m.mo_oariga) r WHERE o.codditt = r.codditt AND o.mo_tipork = r.mo_oatipo" &
                                " AND o.mo_anno = r.mo_oaanno AND o.mo_serie = r.mo_oaserie AND o.mo_numord = r.mo_oanum AND o.mo_riga = r.mo_oariga"
                     End Function
        CreaComando(dbConn, "UPDATE movord o SET mo_quaeva = o.mo_quaeva + @p5 * r.xx_qta, mo_coleva = o.mo_coleva + @p5 * r.xx_col, mo_valeva = o.mo_valeva + @p5 * r.xx_val," &
                    " mo_flevas = CASE WHEN NOT r.xx_saldo THEN o.mo_flevas WHEN @p5 > 0 THEN 'S' ELSE 'C' END" &
                    Legami(", SUM(m.mo_oaqtadis) AS xx_qta, SUM(m.mo_oacoldis) AS xx_col, SUM(m.mo_oavaldis) AS xx_val, bool_or(m.mo_oasalcon = 'S') AS xx_saldo", "movord m"),
                    oParams, dbTr).ExecuteNonQuery()
        Dim strSet As String = ""
        Dim strSomme As String = ""
        For i As Integer = 1 To 24
            strSet &= IIf(i = 1, "", ", ").ToString & "mo_quaeva" & i.ToString("00") & " = o.mo_quaeva" & i.ToString("00") & " + @p5 * r.xx_qta" & i.ToString("00")
            strSomme &= ", SUM(t.mo_qtadis" & i.ToString("00") & ") AS xx_qta" & i.ToString("00")
        Next
        CreaComando(dbConn, "UPDATE movordtc o SET " & strSet & Legami(strSomme, "movord m INNER JOIN movordtc t USING (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga)"),
                    oParams, dbTr).ExecuteNonQuery()
    End Sub

    ''' <summary> Last number used in the register of the type, series and year </summary>
    Public Overridable Function GetUltimoNumero(ByVal strDitta As String, ByVal strTipork As String, ByVal strSerie As String, ByVal nAnno As Integer) As Integer
        Return NTSCInt(ExecuteScalar("SELECT nu_numero FROM numera WHERE codditt = @p0 AND nu_tipork = @p1 AND nu_serie = @p2 AND nu_anno = @p3",
                                     strDitta, TipoNumeratore(strTipork), strSerie, nAnno))
    End Function

    ''' <summary> The user holding the document's lock, "" when nobody or the user itself holds it </summary>
    Public Overridable Function GetDocumentLock(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nVers As Integer, ByVal strUtente As String) As String
        Return NTSCStr(ExecuteScalar("SELECT dl_utente || ' (' || to_char(dl_data, 'DD/MM/YYYY HH24:MI') || ')' FROM doclock WHERE codditt = @p0 AND dl_tipork = @p1 AND dl_anno = @p2" &
                                     " AND dl_serie = @p3 AND dl_numord = @p4 AND dl_vers = @p5 AND dl_utente <> @p6", strDitta, strTipork, nAnno, strSerie, lNumord, nVers, strUtente))
    End Function

    Public Overridable Sub AddDocumentLock(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nVers As Integer, ByVal strUtente As String)
        Execute("INSERT INTO doclock (codditt, dl_tipork, dl_anno, dl_serie, dl_numord, dl_vers, dl_utente, dl_data) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7) ON CONFLICT DO NOTHING",
                strDitta, strTipork, nAnno, strSerie, lNumord, nVers, strUtente, Date.Now)
    End Sub

    Public Overridable Sub RemoveDocumentLock(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nVers As Integer, ByVal strUtente As String)
        Execute("DELETE FROM doclock WHERE codditt = @p0 AND dl_tipork = @p1 AND dl_anno = @p2 AND dl_serie = @p3 AND dl_numord = @p4 AND dl_vers = @p5 AND dl_utente = @p6",
                strDitta, strTipork, nAnno, strSerie, lNumord, nVers, strUtente)
    End Sub

End Class
