Imports Xunit

''' <summary> The demo grid of CLEORGSOR.DemoZoomScadenze.vb, joined as a caller joins it, and the cast dataset </summary>
Public Class DemoTests
    Inherits EntityTest

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    ''' <summary> A DEMO table with one committed row per article/unit, hooked to the entity's demo handlers </summary>
    Private Function Griglia(ByVal oEnt As CLEORGSOR, ByVal ParamArray strArtUm As String()) As DataTable
        Dim dtt As New DataTable("DEMO")
        dtt.Columns.Add("ec_codart", GetType(String))
        dtt.Columns.Add("ec_unmis", GetType(String))
        For Each strCol As String In {"ec_colli", "ec_quant", "ec_misura1", "ec_misura2", "ec_misura3"}
            ' A zero default lets rows be added with just article and unit.
            dtt.Columns.Add(strCol, GetType(Decimal)).DefaultValue = 0D
        Next
        For Each strAu As String In strArtUm
            ' Each argument is article/unit; D/ gives article D with an empty unit.
            dtt.Rows.Add(strAu.Split("/"c)(0), strAu.Split("/"c)(1))
        Next
        ' AcceptChanges marks the rows Unchanged before the handlers are attached, so only the
        ' tests' edits count as changes and a restore has a baseline.
        dtt.AcceptChanges()
        oEnt.dsDemoShared = New DataSet
        oEnt.dsDemoShared.Tables.Add(dtt)
        AddHandler dtt.ColumnChanging, AddressOf oEnt.DemoBeforeColUpdate
        AddHandler dtt.ColumnChanged, AddressOf oEnt.DemoAfterColUpdate
        Return dtt
    End Function

    <Fact>
    Public Sub ColliConvertitiInQuantita()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim dtt As DataTable = Griglia(oEnt, "ART1/PZ", "ART1/CF", "D/", "ART1/KG")
        For Each dtr As DataRow In dtt.Rows
            ' Each ec_colli write fires the entity's column handlers, which fill ec_quant row by
            ' row.
            dtr("ec_colli") = 3D
        Next
        Assert.Equal(30D, CDec(dtt.Rows(0)("ec_quant")))     ' main unit: packages x conversion factor
        Assert.Equal(3D, CDec(dtt.Rows(1)("ec_quant")))      ' second unit: one package each
        Assert.Equal(3D, CDec(dtt.Rows(2)("ec_quant")))      ' descriptive article: quantity = packages
        Assert.Equal(0D, CDec(dtt.Rows(3)("ec_quant")))      ' unit the article lacks: refused, quantity 0
        ' The last message comes from the KG row, the last one edited.
        Assert.Contains("KG", Messaggi.Last)
        Assert.True(oEnt.DemoRecordIsChanged)
    End Sub

    <Fact>
    Public Sub ValoreUgualeRipristinoESalva()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim dtt As DataTable = Griglia(oEnt, "ART1/PZ", "ART1/PZ")
        ' Writing the 0 already there is not counted as a change.
        dtt.Rows(0)("ec_colli") = 0D
        Assert.False(oEnt.DemoRecordIsChanged)

        dtt.Rows(0)("ec_colli") = 2D
        dtt.Rows(1)("ec_colli") = 4D
        Assert.True(oEnt.DemoRecordIsChanged)
        ' Restoring row 0 puts back 0 and Unchanged, and the changed flag clears although row 1
        ' keeps 4 x 10 = 40.
        Assert.True(oEnt.DemoRipristina(0, ""))
        Assert.Equal(0D, CDec(dtt.Rows(0)("ec_quant")))
        Assert.Equal(DataRowState.Unchanged, dtt.Rows(0).RowState)
        Assert.Equal(40D, CDec(dtt.Rows(1)("ec_quant")))
        Assert.False(oEnt.DemoRecordIsChanged)

        dtt.Rows(1)("ec_colli") = 5D
        ' Saving accepts row 1's edit, so a later restore has nothing to undo and returns False.
        Assert.True(oEnt.DemoSalva(False))
        Assert.Equal(DataRowState.Unchanged, dtt.Rows(1).RowState)
        Assert.False(oEnt.DemoRecordIsChanged)
        Assert.False(oEnt.DemoRipristina(5, ""))
    End Sub

    <Fact>
    Public Sub CastApriTieneIlDataSetDelChiamante()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim ds As New DataSet
        ds.Tables.Add("CAST").Columns.Add("x", GetType(Integer))
        ds.Tables(0).Rows.Add(1)
        ' CastApri is expected to keep the caller's DataSet itself, without marking it changed.
        Assert.True(oEnt.CastApri(ds))
        Assert.Same(ds, oEnt.dsCastShared)
        Assert.False(ds.HasChanges)
    End Sub
End Class
