Imports Xunit

''' <summary> ZoomSeor, the order search, with RitornaCodcageAccdito; ScriviMotransPerCreaNota, the transit rows </summary>
Public Class ZoomTests
    Inherits EntityTest

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
        ' The data outlives each test instance in the shared database, so it is seeded only while
        ' account 10001 is missing. R 2011 order 1 has account 10001, delivery 2011-02-01 and
        ' agent 55; order 2 has flag S; order 3 is dated 2011-05-31 17:00 with blocco B; the O
        ' order is kept out by type.
        If CLng(db.Valore("select count(*) from anagra where an_conto = 10001")) = 0 Then
            db.Esegui("insert into anagra (codditt, an_conto, an_descr1, an_tipo) values ('PROVA', 10001, 'I10 Uno', 'C'), ('PROVA', 10002, 'I10 Due', 'C'), ('PROVA', 10003, 'I10 Tre', 'C');" &
                      "insert into testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_datord, td_datcons, td_flevas, td_blocco, td_codagen) values" &
                      " ('PROVA', 'R', 2011, ' ', 1, 10001, '2011-01-10', '2011-02-01', 'N', 'N', 55), ('PROVA', 'R', 2011, ' ', 2, 10002, '2011-03-15', '2011-04-01', 'S', 'N', 0)," &
                      " ('PROVA', 'R', 2011, ' ', 3, 10003, '2011-05-31 17:00', '2011-06-01', 'N', 'B', 0), ('PROVA', 'O', 2011, ' ', 1, 10001, '2011-01-10', null, 'N', 'N', 0);" &
                      "insert into movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart) values" &
                      " ('PROVA', 'R', 2011, ' ', 1, 1, 'ART1'), ('PROVA', 'R', 2011, ' ', 2, 1, 'ART1'), ('PROVA', 'R', 2011, ' ', 3, 1, 'ART2')")
        End If
    End Sub

    Private Shared Function Numeri(ByVal ds As DataSet) As String
        ' Joins the TESTORD order numbers with commas in result order, e.g. "1,2".
        Return String.Join(",", ds.Tables("TESTORD").Rows.Cast(Of DataRow).Select(Function(r) r("td_numord").ToString))
    End Function

    <Fact>
    Public Sub ZoomPerTipoEConti()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim ds As DataSet = oEnt.ZoomSeor("R", 2011, " ", 10001, 10002, "", "", "", "", "*", "", "PROVA")
        Assert.Equal("1,2", Numeri(ds))
        Assert.Equal("I10 Uno", CStr(ds.Tables("TESTORD").Rows(0)("an_descr1")))
        ' A CRM user's search leaves the accounts out
        oEnt.bModuloCRM = True : oEnt.bIsCRMUser = True
        ' With both CRM flags set the account range is ignored, so order 3 appears as well.
        Assert.Equal("1,2,3", Numeri(oEnt.ZoomSeor("R", 2011, " ", 10001, 10002, "", "", "", "", "*", "", "PROVA")))
    End Sub

    <Fact>
    Public Sub ZoomFiltri()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' Order 3, dated 17:00 on 2011-05-31, still counts, so the end date covers the whole day.
        Assert.Equal("2,3", Numeri(oEnt.ZoomSeor("R", 2011, " ", 10001, 10003, New Date(2011, 3, 1).ToShortDateString, New Date(2011, 5, 31).ToShortDateString, "", "", "*", "", "PROVA")))
        ' Only order 1, with delivery 2011-02-01, is returned for 2011-03-15; orders 2 and 3
        ' deliver later.
        Assert.Equal("1", Numeri(oEnt.ZoomSeor("R", 2011, " ", 10001, 10003, "", "", "", New Date(2011, 3, 15).ToShortDateString, "*", "", "PROVA")))
        ' Flag N drops order 2, which is stored as S.
        Assert.Equal("1,3", Numeri(oEnt.ZoomSeor("R", 2011, " ", 10001, 10003, "", "", "", "", "N", "", "PROVA")))
        Assert.Equal("3", Numeri(oEnt.ZoomSeor("R", 2011, " ", 10001, 10003, "", "", "", "", "*", "", "PROVA", "", "mo_codart = 'ART2'")))
        Assert.Equal("2", Numeri(oEnt.ZoomSeor("R", 2011, " ", 10001, 10003, "", "", "", "", "*", "", "PROVA", "td_conto = 10002", "")))
        ' With strBlocco B only order 3, whose td_blocco is B, is returned.
        oEnt.strBlocco = "B"
        Assert.Equal("3", Numeri(oEnt.ZoomSeor("R", 2011, " ", 10001, 10003, "", "", "", "", "*", "", "PROVA")))
    End Sub

    <Fact>
    Public Sub ZoomDelloStudioAssociato()
        ' The rows are inserted with progr 2 first. RitornaCodcageAccdito is expected to return
        ' 55, the code of progr 1, and the search then keeps only order 1, whose td_codagen is 55.
        Db.Esegui("insert into accdito (codditt, ad_progr, ad_codcage) values ('PROVA', 2, 77), ('PROVA', 1, 55)")
        Try
            Dim oEnt As CLEORGSOR = NuovaEntity()
            oEnt.nSedoCodageAccdito = oEnt.RitornaCodcageAccdito()
            Assert.Equal(55, oEnt.nSedoCodageAccdito)
            Assert.Equal("1", Numeri(oEnt.ZoomSeor("R", 2011, " ", 10001, 10003, "", "", "", "", "*", "", "PROVA")))
        Finally
            Db.Esegui("delete from accdito where codditt = 'PROVA'")
        End Try
    End Sub

    <Fact>
    Public Sub ScriviMotransConLeRigheDaAssegnare()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' The older transit row uses the same mt_ii 4242 but points at order 2011/9.
        Db.Esegui("insert into testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_datord) values ('PROVA', 'R', 2012, ' ', 1, 1001, '2012-01-10');" &
                  "insert into movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_quant) values ('PROVA', 'R', 2012, ' ', 1, 1, 'ART1', 5), ('PROVA', 'R', 2012, ' ', 1, 2, 'ART2', 8), ('PROVA', 'R', 2012, ' ', 1, 3, 'ART1', 4);" &
                  "insert into motrans (codditt, mt_ii, mt_tipork, mt_anno, mt_serie, mt_numord, mt_riga) values ('PROVA', 4242, 'R', 2011, ' ', 9, 1)")
        Assert.True(oEnt.ApriOrdine("PROVA", False, "R", 2012, " ", 1, Nothing))
        ' Quantities to assign are set on rows 1 and 3 only, and only row 3 also gets a flag.
        oEnt.dttEC.Select("ec_riga = 1")(0)("xxo_qtadaass") = 2
        oEnt.dttEC.Select("ec_riga = 3")(0)("xxo_qtadaass") = 1.5
        oEnt.dttEC.Select("ec_riga = 3")(0)("xxo_flevasass") = "S"

        ' The expected rows show that row 2 is not written, the 2011/9 row no longer appears under
        ' 4242, and row 1 gets flag C when none was set.
        Assert.True(oEnt.ScriviMotransPerCreaNota(4242))
        Dim dtt As New DataTable
        Using dbConn As New Npgsql.NpgsqlConnection(Db.ConnectionString)
            Using dbDa As New Npgsql.NpgsqlDataAdapter("select mt_tipork || mt_anno || mt_numord || '/' || mt_riga || ' ' || mt_codart || ' ' || round(mt_quant, 3) || ' ' || mt_flevas from motrans where mt_ii = 4242 order by mt_riga", dbConn)
                dbDa.Fill(dtt)
            End Using
        End Using
        Assert.Equal({"R20121/1 ART1 2.000 C", "R20121/3 ART1 1.500 S"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
    End Sub
End Class
