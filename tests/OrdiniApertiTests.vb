Imports Xunit

''' <summary> Importing rows of open orders (V) into an order, and the quantities the order releases from them </summary>
Public Class OrdiniApertiTests
    Inherits EntityTest

    ''' <summary>
    ''' The current year at construction; the seeds use it, and A - 1 for order 7205.
    ''' </summary>
    Private ReadOnly A As Integer = Today.Year

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
        ' The seed covers V order 7201 (5% header discount, three rows, row 3 in CF) and 7202 (row
        ' 1 closed 'S' with 12 of 20 evaded, row 2 open). It also has 7203 (account 7002), 7204
        ' (scorpo 'S'), 7205 (previous year) and 7206 (type '$'), each with one row. R order 7301
        ' has its three rows linked to 7202's lines. V order 7207 and R order 7302 do the same per
        ' size for the sized article IMP_T through movordtc.
        Db.Esegui($"INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo) VALUES ('PROVA', 7001, 'Cliente 7', 'C') ON CONFLICT DO NOTHING;
INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_unmis2, ar_conver) VALUES ('PROVA', 'IMP_A', 'A', 'PZ', 'CF', 10), ('PROVA', 'IMP_B', 'B', 'KG', '', 0) ON CONFLICT DO NOTHING;
INSERT INTO artico (codditt, ar_codart, ar_codtagl) VALUES ('PROVA', 'IMP_T', 1) ON CONFLICT DO NOTHING;
INSERT INTO testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_valuta, td_datord, td_tipobf, td_magaz) VALUES
 ('PROVA', 'V', {A}, ' ', 7207, 7001, 1, NULL, 1, 1), ('PROVA', 'R', {A}, ' ', 7302, 7001, 0, now(), 1, 1) ON CONFLICT DO NOTHING;
INSERT INTO movordtc (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_quant01, mo_quaeva01, mo_qtadis01) VALUES
 ('PROVA', 'V', {A}, ' ', 7207, 1, 10, 6, 0), ('PROVA', 'R', {A}, ' ', 7302, 1, 3, 0, 3), ('PROVA', 'R', {A}, ' ', 7302, 2, 5, 0, 1) ON CONFLICT DO NOTHING;
INSERT INTO testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_scont1, td_scorpo, td_tipobf, td_magaz) VALUES
 ('PROVA', 'V', {A}, ' ', 7201, 7001, 5, 'N', 1, 1), ('PROVA', 'V', {A}, ' ', 7202, 7001, 0, 'N', 1, 1), ('PROVA', 'V', {A}, ' ', 7203, 7002, 0, 'N', 1, 1),
 ('PROVA', 'V', {A}, ' ', 7204, 7001, 0, 'S', 1, 1), ('PROVA', 'V', {A - 1}, ' ', 7205, 7001, 0, 'N', 1, 1), ('PROVA', '$', {A}, ' ', 7206, 7001, 0, 'N', 1, 1),
 ('PROVA', 'R', {A}, ' ', 7301, 7001, 0, 'N', 1, 1) ON CONFLICT DO NOTHING;
INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_quant) SELECT codditt, td_tipork, td_anno, td_serie, td_numord, 1, 1
 FROM testord WHERE codditt = 'PROVA' AND td_numord BETWEEN 7203 AND 7206 ON CONFLICT DO NOTHING;
INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_unmis, mo_quant, mo_colli, mo_quaeva, mo_coleva, mo_prezzo, mo_scont1,
 mo_valore, mo_valeva, mo_flevas, mo_oatipo, mo_oaanno, mo_oaserie, mo_oanum, mo_oariga, mo_oasalcon, mo_oaqtadis, mo_oavaldis) VALUES
 ('PROVA', 'V', {A}, ' ', 7201, 1, 'IMP_B', 'KG', 8, 8, 0, 0, 10, 10, 72, 0, 'C', '', 0, '', 0, 0, 'C', 0, 0),
 ('PROVA', 'V', {A}, ' ', 7201, 2, 'IMP_A', 'PZ', 30, 3, 10, 1, 2, 0, 60, 20, 'C', '', 0, '', 0, 0, 'C', 0, 0),
 ('PROVA', 'V', {A}, ' ', 7201, 3, 'IMP_B', 'CF', 5, 5, 0, 0, 1, 0, 5, 0, 'C', '', 0, '', 0, 0, 'C', 0, 0),
 ('PROVA', 'V', {A}, ' ', 7202, 1, 'IMP_A', 'PZ', 20, 0, 12, 0, 10, 0, 200, 120, 'S', '', 0, '', 0, 0, 'C', 0, 0),
 ('PROVA', 'V', {A}, ' ', 7202, 2, 'IMP_A', 'PZ', 5, 0, 0, 0, 10, 0, 50, 0, 'C', '', 0, '', 0, 0, 'C', 0, 0),
 ('PROVA', 'R', {A}, ' ', 7301, 1, 'IMP_A', 'PZ', 7, 0, 0, 0, 10, 0, 70, 0, 'C', 'V', {A}, ' ', 7202, 1, 'C', 7, 70),
 ('PROVA', 'R', {A}, ' ', 7301, 2, 'IMP_A', 'PZ', 4, 0, 0, 0, 10, 0, 40, 0, 'C', 'V', {A}, ' ', 7202, 1, 'S', 5, 50),
 ('PROVA', 'R', {A}, ' ', 7301, 3, 'IMP_A', 'PZ', 2, 0, 0, 0, 10, 0, 20, 0, 'C', 'V', {A}, ' ', 7202, 2, 'S', 2, 20),
 ('PROVA', 'V', {A}, ' ', 7207, 1, 'IMP_T', 'PZ', 10, 0, 6, 0, 1, 0, 10, 0, 'C', '', 0, '', 0, 0, 'C', 0, 0),
 ('PROVA', 'R', {A}, ' ', 7302, 1, 'IMP_T', 'PZ', 3, 0, 0, 0, 1, 0, 3, 0, 'C', 'V', {A}, ' ', 7207, 1, 'C', 3, 3),
 ('PROVA', 'R', {A}, ' ', 7302, 2, 'IMP_T', 'PZ', 5, 0, 0, 0, 1, 0, 5, 0, 'C', 'V', {A}, ' ', 7207, 1, 'S', 1, 1) ON CONFLICT DO NOTHING")
    End Sub

    Private Sub OrdinaModo(ByVal nModo As Integer)
        ' This is an upsert, so each test sets the mode it needs whatever an earlier test stored.
        ' ImportaOrdini reads the mode to choose the row order: 1 sorts by article, and 2 reaches
        ' the custom class as "mo_descr".
        Db.Esegui($"INSERT INTO settings VALUES ('PROVA', 'BNORGSOR', 'RECENT', '.', 'RecordOrdinaModo', '{nModo}') ON CONFLICT (codditt, st_programma, st_sezione, st_sottosez, st_chiave) DO UPDATE SET st_valore = EXCLUDED.st_valore")
    End Sub

    <Fact>
    Public Sub ImportaRigheSalvaECancellaRiportaEvaso()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim dttRighe As New DataTable
        OrdinaModo(1)
        NuovoOrdine(oEnt, "R", 7001)
        ' to take: all of row 1, 10 of the 20 left on row 2, 2 of row 3 (whose unit the article lacks)
        oEnt.oCldGsor.OpenRecordset("SELECT movord.*, CASE mo_riga WHEN 1 THEN 8 WHEN 2 THEN 10 ELSE 2 END AS xx_quadaeva, 'C'::varchar AS xx_flevasdaeva FROM movord WHERE " &
                                    oEnt.GetWhereHlmoOfa(False) & " AND mo_numord = 7201", dttRighe)
        ' The third row is in CF, which IMP_B does not have, so it is warned about and skipped,
        ' leaving two rows.
        Assert.True(oEnt.ImportaOrdini(dttRighe))
        Assert.Contains(Messaggi, Function(m) m.Contains("CF non prevista per l'articolo IMP_B"))
        Assert.Equal(2, oEnt.dttEC.Rows.Count)
        ' by article code; the part taken converted to packages (10 PZ = 1 CF); values less the header's 5%
        With oEnt.dttEC.Rows(0)
            Assert.Equal("IMP_A", CStr(.Item("ec_codart")))
            ' 10 PZ with a conversion factor of 10 gives 1 package.
            Assert.Equal(1D, CDec(.Item("ec_colli")))
            ' Only 10 of the 20 left on the line are taken, so the link stays open ('C'). The
            ' value is 10 × 2 = 20, less 5% = 19.
            Assert.Equal("C", CStr(.Item("ec_oasalcon")))
            Assert.Equal(19D, CDec(.Item("ec_valore")))
        End With
        With oEnt.dttEC.Rows(1)
            ' All 8 of the line are taken, so the link closes it ('S'). The value is 8 × 10 = 80,
            ' less the row's 10% = 72, less the header's 5% = 68.4.
            Assert.Equal(8D, CDec(.Item("ec_colli")))
            Assert.Equal("S", CStr(.Item("ec_oasalcon")))
            Assert.Equal(68.4D, CDec(.Item("ec_valore")))
        End With
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))

        Dim oOrig As CLEORGSOR = NuovaEntity()
        Assert.True(Apri(oOrig, "V", 7201))
        Assert.Equal("8S", CDec(oOrig.dttEC.Rows(0)("ec_quaeva")).ToString("0") & CStr(oOrig.dttEC.Rows(0)("ec_flevas")))
        Assert.Equal(72D, CDec(oOrig.dttEC.Rows(0)("ec_valeva")))
        Assert.Equal("20C", CDec(oOrig.dttEC.Rows(1)("ec_quaeva")).ToString("0") & CStr(oOrig.dttEC.Rows(1)("ec_flevas")))
        Assert.Equal(2D, CDec(oOrig.dttEC.Rows(1)("ec_coleva")))

        Assert.True(Apri(oEnt, "R", Numero(oEnt)))
        Assert.True(oEnt.SalvaOrdine("D"), String.Join("; ", Messaggi))
        Assert.True(Apri(oOrig, "V", 7201))
        Assert.Equal("0C", CDec(oOrig.dttEC.Rows(0)("ec_quaeva")).ToString("0") & CStr(oOrig.dttEC.Rows(0)("ec_flevas")))
        Assert.Equal(10D, CDec(oOrig.dttEC.Rows(1)("ec_quaeva")))
        Assert.Equal(20D, CDec(oOrig.dttEC.Rows(1)("ec_valeva")))
    End Sub

    <Fact>
    Public Sub ClassePersonalizzataSostituisceLImport()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim oCustom As New ImportaPersonalizzato
        OrdinaModo(2)
        NuovoOrdine(oEnt, "R", 7001)
        ' With a custom class set, ImportaOrdini hands the rows and the sort string to it and adds
        ' no rows of its own.
        oEnt.CustomClass = oCustom
        Assert.True(oEnt.ImportaOrdini(New DataTable))
        Assert.Equal("mo_descr", oCustom.strOrdine)
        Assert.Equal(0, oEnt.dttEC.Rows.Count)
    End Sub

    <Fact>
    Public Sub SaldoSullaPrimaRigaEDisimpegnoRicalcolato()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Assert.True(Apri(oEnt, "R", 7301))
        ' rows 1 and 2 take from the closed line 7202/1, row 3 from the open line 7202/2
        Assert.True(oEnt.ApriOrdineAggUnicaEvasioneSaldo("R", A, " ", 7301))
        Assert.Equal("SCC", String.Concat(oEnt.dttEC.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ec_oasalcon")))))

        ' a partial link follows the row's quantity; the closing row takes what is left of the line:
        ' its residual 8 plus the 12 this order released, less the 4 of row 2
        oEnt.dttEC.Rows(1)("ec_quant") = 4
        ' The partial row's released value follows its quantity at price 10, so 4 gives 40. The
        ' closing row's 8 gives 80 the same way.
        Assert.True(oEnt.AggDisimpegno())
        Assert.Equal(8D, CDec(oEnt.dttEC.Rows(0)("ec_oaqtadis")))
        Assert.Equal(80D, CDec(oEnt.dttEC.Rows(0)("ec_oavaldis")))
        Assert.Equal(40D, CDec(oEnt.dttEC.Rows(1)("ec_oavaldis")))
    End Sub

    <Fact>
    Public Sub DisimpegnoPerTagliaApplicatoAlSalvataggio()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' Per-size editing is switched on before the open, so that dttECTC holds the size
        ' quantities.
        oEnt.bModTCO = True
        Assert.True(Apri(oEnt, "R", 7302))
        ' Row 1's size 01 is lowered from 3 to 2.
        oEnt.dttECTC.Rows(0)("ec_quant01") = 2
        Assert.True(oEnt.AggDisimpegno())
        ' size 01: the line's residual 4 plus the 1 + 3 this order released, less the 2 of row 1
        Assert.Equal(6D, CDec(oEnt.dttECTC.Rows(1)("ec_qtadis01")))
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))
        ' 6 released, less this order's 4 taken back, plus its 2 + 6; its closing row closes the line
        Assert.Equal("10S", CStr(Db.Valore($"SELECT round(t.mo_quaeva01) || m.mo_flevas FROM movordtc t JOIN movord m USING (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga) WHERE codditt = 'PROVA' AND mo_tipork = 'V' AND mo_numord = 7207")))
    End Sub

    <Fact>
    Public Sub FiltroRigheAperteImportabili()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim strSQL As String = "SELECT string_agg(mo_numord || '/' || mo_riga, ',' ORDER BY mo_numord, mo_riga) FROM movord WHERE mo_numord BETWEEN 7200 AND 7399 AND "
        NuovoOrdine(oEnt, "R", 7001)
        ' Without the other-accounts switch, only open lines of 7201 and 7202/2 qualify; the
        ' closed 7202/1 is excluded. With it and the argument True, 7203 (account 7002) and 7205
        ' (previous year) are added. In both cases 7204, 7206, 7207 and the R rows stay out.
        Assert.Equal("7201/1,7201/2,7201/3,7202/2", CStr(Db.Valore(strSQL & oEnt.GetWhereHlmoOfa(False))))
        oEnt.fSelContoDiv = True
        Assert.Equal("7201/1,7201/2,7201/3,7202/2,7203/1,7205/1", CStr(Db.Valore(strSQL & oEnt.GetWhereHlmoOfa(True))))
    End Sub
End Class

''' <summary> A custom class that handles the import of open-order rows itself </summary>
Public Class ImportaPersonalizzato
    ''' <summary>
    ''' The sort string received, so the test can check which ordering was passed.
    ''' </summary>
    Public strOrdine As String = ""

    ''' <summary>
    ''' It records the sort, leaves the rows untouched and reports success, so the order gets no
    ''' rows.
    ''' </summary>
    Public Function ImportaOrdini(ByRef dttRighe As DataTable, ByVal strSort As String) As Boolean
        strOrdine = strSort
        Return True
    End Function
End Class
