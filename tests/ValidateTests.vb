Imports Xunit

Public Class ValidateTests
    Inherits EntityTest

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    <Fact>
    Public Sub InitStartsDataLayerAndCaches()
        ' Creating the entity connects the data layer, sets the company and fills the caches. The
        ' counts follow the fixture's data, and TABCOVE gains the xx_flci column.
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Assert.IsType(Of CLDORGSOR)(oEnt.oCldGsor)
        Assert.Equal("PROVA", oEnt.strDittaCorrente)
        Assert.Equal(2, oEnt.dsTabmaga.Tables("TABMAGA").Rows.Count)
        Assert.True(oEnt.dsTabcove.Tables("TABCOVE").Columns.Contains("xx_flci"))
        Assert.Equal(1, oEnt.dttPecx.Rows.Count)
        Assert.True(oEnt.bPrelistIvato)
    End Sub

    <Fact>
    Public Sub ContoValidated()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim strDescr As String = ""
        Assert.True(oEnt.Bnorseor_edConto_Validated(1001, strDescr))
        Assert.Equal("Rossi Mario Spa", strDescr)
        Assert.Empty(Messaggi)

        ' 4242 has no account, while 1999 is refused with a message about sottoconto; both calls
        ' return False.
        Assert.False(oEnt.Bnorseor_edConto_Validated(4242, strDescr))
        Assert.Contains("inesistente", Messaggi.Last)

        Assert.False(oEnt.Bnorseor_edConto_Validated(1999, strDescr))
        Assert.Contains("sottoconto", Messaggi.Last)

        strDescr = "x"
        ' Zero counts as an empty field: it is accepted and clears the description.
        Assert.True(oEnt.Bnorseor_edConto_Validated(0, strDescr))
        Assert.Equal("", strDescr)
    End Sub

    <Fact>
    Public Sub TipoBfValidated()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim strDescr As String = ""
        ' A known type fills the description, an unknown 77 is refused, and zero clears the
        ' description.
        Assert.True(oEnt.Bnorseor_edTipoBf_Validated(1, strDescr))
        Assert.Equal("Ordine cliente", strDescr)
        Assert.False(oEnt.Bnorseor_edTipoBf_Validated(77, strDescr))
        Assert.Contains("inesistente", Messaggi.Last)
        strDescr = "x"
        Assert.True(oEnt.Bnorseor_edTipoBf_Validated(0, strDescr))
        Assert.Equal("", strDescr)
    End Sub
End Class
