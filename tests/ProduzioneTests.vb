Imports Xunit

''' <summary> Production orders (H): saved twice, the header date push, a new subcontracting order </summary>
Public Class ProduzioneTests
    Inherits ProduzioneBase

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    <Fact>
    Public Sub SalvatoDueVolteSenzaRiaprireFinchéNessunAltroCambiaGliImpegni()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRE", 10)
        oEnt.dttEC.Rows(0)("ec_descr") = "Prima modifica"
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))
        oEnt.dttEC.Rows(0)("ec_descr") = "Seconda modifica"
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))

        ' another session stores the Y document again
        Db.Esegui("UPDATE testord SET td_ultagg = td_ultagg + interval '1 second' WHERE codditt = 'PROVA' AND td_tipork = 'Y' AND td_numord = " & Numero(oEnt))
        Assert.False(oEnt.SalvaOrdine("U"))
        Assert.Contains("IMPEGNO DI PRODUZIONE", Messaggi.Last)
    End Sub

    <Fact>
    Public Sub DataDiTestataSpostaGliImpegniUnaVoltaSola()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRE", 10, 4)
        ' the push is answered YES: rows and commitments take the date
        oEnt.dttET.Rows(0)("et_datcons") = Today.AddDays(20)
        Assert.True(oEnt.RecordSalva(0, False, Nothing))
        Assert.All(Impegni(oEnt, 1), Sub(r) Assert.Equal(Today.AddDays(20), CDate(r("ec_datcons"))))

        ' a date the user moves after the push moves the row's commitments by the same days
        oEnt.dttEC.Rows(1)("ec_datcons") = Today.AddDays(23)
        Assert.True(oEnt.RecordSalva(1, False, Nothing))
        Assert.All(Impegni(oEnt, 2), Sub(r) Assert.Equal(Today.AddDays(23), CDate(r("ec_datcons"))))
    End Sub

    <Fact>
    Public Sub NuovoOrdineDiTerzistaLavoraSuiSuoiCentri()
        Dim oEnt As CLEORGSOR = NuovoH(602, "PROD_PADRE", 10)
        Fase(oEnt, 1, 1, 602)
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
    End Sub
End Class
