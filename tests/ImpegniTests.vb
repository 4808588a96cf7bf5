Imports Xunit

''' <summary> Production orders (H): master data and a saved H order opened again </summary>
Public MustInherit Class ProduzioneBase
    Inherits EntityTest
    Implements IDisposable

    Protected Sub New(ByVal db As DbFixture)
        MyBase.New(db)
        ' bill PROD_DB: 2 PROD_COMP1 and 0.5 PROD_COMP2 per unit; PROD_DBT: 1 sized PROD_TAGL; warehouse 601 own,
        ' 602 and 604 of subcontractor 2001, 603 of 2002, each centre in the warehouse of its number
        Db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_coddb, ar_codtagl) VALUES ('PROVA', 'PROD_PADRE', 'Padre', 'PZ', 'PROD_DB', 0)," &
                  " ('PROVA', 'PROD_PADRET', 'Padre T', 'PZ', 'PROD_DBT', 0), ('PROVA', 'PROD_COMP1', 'C1', 'PZ', '', 0), ('PROVA', 'PROD_COMP2', 'C2', 'KG', '', 0)," &
                  " ('PROVA', 'PROD_TAGL', 'CT', 'PZ', '', 1) ON CONFLICT DO NOTHING;" &
                  "INSERT INTO diba VALUES ('PROVA', 'PROD_DB', 'PROD_COMP1', 2), ('PROVA', 'PROD_DB', 'PROD_COMP2', 0.5), ('PROVA', 'PROD_DBT', 'PROD_TAGL', 1) ON CONFLICT DO NOTHING;" &
                  "INSERT INTO tabmaga (codditt, tb_codmaga, tb_flclavo, tb_conto) VALUES ('PROVA', 601, ' ', 0), ('PROVA', 602, 'T', 2001), ('PROVA', 603, 'T', 2002), ('PROVA', 604, 'T', 2001);" &
                  "INSERT INTO tabcent (codditt, tb_codcent, tb_magterz) VALUES ('PROVA', 601, 601), ('PROVA', 602, 602), ('PROVA', 603, 603), ('PROVA', 604, 604) ON CONFLICT DO NOTHING")
    End Sub

    ''' <summary> The warehouses go, so that other tests see the sample's only </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Esegui("DELETE FROM tabmaga WHERE codditt = 'PROVA' AND tb_codmaga BETWEEN 601 AND 604")
    End Sub

    ''' <summary> A new H order on warehouse nMagimp, one row of strCodart per quantity, each with its commitments from the bill </summary>
    Protected Function NuovoH(ByVal nMagimp As Integer, ByVal strCodart As String, ByVal ParamArray dQuant As Decimal()) As CLEORGSOR
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, "H", 1001)
        oEnt.dttET.Rows(0)("et_magimp") = nMagimp
        For Each dQta As Decimal In dQuant
            Dim dtr As DataRow = AggiungiRiga(oEnt, strCodart, dQta, 0)
            oEnt.ScriviRigheDaDiba(dtr, strCodart, 0, dQta, 1001, 0, " ", 0, Today, " ", 1, " ", "PZ", " ", 0, False)
        Next
        Return oEnt
    End Function

    ''' <summary> The H order saved, then opened in another entity </summary>
    Protected Function HAperto(ByVal nMagimp As Integer, ByVal strCodart As String, ByVal ParamArray dQuant As Decimal()) As CLEORGSOR
        Dim oEnt As CLEORGSOR = NuovoH(nMagimp, strCodart, dQuant)
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        Dim oAperto As CLEORGSOR = NuovaEntity()
        Assert.True(Apri(oAperto, "H", Numero(oEnt)))
        Return oAperto
    End Function

    ''' <summary> An activity of the row (planning its quantity) on the work centre </summary>
    Protected Sub Fase(ByVal oEnt As CLEORGSOR, ByVal nRiga As Integer, ByVal nFase As Integer, ByVal nCodcent As Integer)
        Dim dtrAtt As DataRow = oEnt.dttATTIVIT.NewRow
        dtrAtt("at_riga") = nRiga
        dtrAtt("at_fase") = nFase
        oEnt.dttATTIVIT.Rows.Add(dtrAtt)
        Dim dtrRis As DataRow = oEnt.dttASSRIS.NewRow
        dtrRis("as_riga") = nRiga
        dtrRis("as_fase") = nFase
        dtrRis("as_progr") = 1
        dtrRis("as_codcent") = nCodcent
        oEnt.dttASSRIS.Rows.Add(dtrRis)
        oEnt.ValorizzaProduzione(oEnt.dttEC.Select("ec_riga = " & nRiga)(0))
    End Sub

    Protected Function Impegni(ByVal oEnt As CLEORGSOR, ByVal nRiga As Integer) As DataRow()
        Return oEnt.dttECIMP.Select("ec_rigaor = " & nRiga, "ec_codart")
    End Function
End Class

Public Class ImpegniTests
    Inherits ProduzioneBase

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    <Fact>
    Public Sub SalvaERiapreConGliImpegni()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRE", 10, 4)
        Assert.Equal({20D, 5D}, Impegni(oEnt, 1).Select(Function(r) CDec(r("ec_quant"))))
        ' written again for row 1: the commitments it wrote before are replaced
        oEnt.ScriviRigheDaDiba(oEnt.dttEC.Rows(0), "PROD_PADRE", 0, 3, 1001, 7, "S", 5, Today, "F", 1, " ", "PZ", " ", 0, False)
        ' the stamp of the Y document taken at the open lets the save through
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))

        Dim oAperto As CLEORGSOR = NuovaEntity()
        Assert.True(Apri(oAperto, "H", Numero(oEnt)))
        Assert.Equal(4, oAperto.dttECIMP.Rows.Count)
        Dim dtrImp As DataRow() = Impegni(oAperto, 1)
        Assert.Equal({"PROD_COMP1", "PROD_COMP2"}, dtrImp.Select(Function(r) CStr(r("ec_codart"))))
        Assert.Equal({6D, 1.5D}, dtrImp.Select(Function(r) CDec(r("ec_quant"))))
        Assert.Equal("KG", CStr(dtrImp(1)("ec_unmis")))
        Assert.Equal({601, 7, 5}, {CInt(dtrImp(1)("ec_magaz")), CInt(dtrImp(1)("ec_commeca")), CInt(dtrImp(1)("ec_codcena"))})
        Assert.Equal("F", CStr(dtrImp(1)("ec_codcfam")))
        Assert.Equal({8D, 2D}, Impegni(oAperto, 2).Select(Function(r) CDec(r("ec_quant"))))
    End Sub

    <Fact>
    Public Sub DataConsegnaSpostaGliImpegniDellaRiga()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRE", 10, 4)
        oEnt.dttEC.Rows(0)("ec_datcons") = Today.AddDays(5)
        Assert.True(oEnt.RecordSalva(0, False, Nothing))
        Assert.All(Impegni(oEnt, 1), Sub(r) Assert.Equal(Today.AddDays(5), CDate(r("ec_datcons"))))
        Assert.All(Impegni(oEnt, 2), Sub(r) Assert.Equal(Today, CDate(r("ec_datcons"))))

        oEnt.dttEC.Rows(0)("ec_datcons") = Today.AddDays(2)
        Assert.True(oEnt.RecordSalva(0, False, Nothing))
        Assert.All(Impegni(oEnt, 1), Sub(r) Assert.Equal(Today.AddDays(2), CDate(r("ec_datcons"))))
    End Sub

    <Fact>
    Public Sub FaseConQuantitaDiversaRifiutataFinoAValorizzaProduzione()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRE", 10)
        Dim dtrAtt As DataRow = oEnt.dttATTIVIT.NewRow
        dtrAtt("at_riga") = 1
        dtrAtt("at_fase") = 1
        dtrAtt("at_qtapr") = 7
        oEnt.dttATTIVIT.Rows.Add(dtrAtt)
        Assert.False(oEnt.SalvaOrdine("U"))
        Assert.Contains("non è uguale a quella ordinata", Messaggi.Last)

        oEnt.dttEC.Rows(0)("ec_quant") = 12
        oEnt.ValorizzaProduzione(oEnt.dttEC.Rows(0))
        Assert.Equal(12D, CDec(dtrAtt("at_qtapr")))
        Assert.Equal({24D, 6D}, Impegni(oEnt, 1).Select(Function(r) CDec(r("ec_quant"))))
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))
    End Sub
End Class
