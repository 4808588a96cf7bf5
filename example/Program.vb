''' <summary> The host's part: starts the order entity and runs its jobs as an order form would </summary>
Module Program

    Sub Main()
        ' The database connection string comes from the SYTAVAN_DB environment variable, for the
        ' company "PROVA".
        Dim oApp As New CLE__APP With {.Ditta = "PROVA", .ConnectionString = Environment.GetEnvironmentVariable("SYTAVAN_DB")}
        oApp.User.Nome = "example"
        Dim oEnt As New CLEORGSOR
        ' Messages the entity raises are printed to the console.
        AddHandler oEnt.RemoteEvent, Sub(sender, e) Console.WriteLine("RemoteEvent: " & e.strMsg)
        Dim oMenu As Object = New CLELBMENU(oApp)
        ' InitExt is called only after Init.
        oEnt.Init(oApp, Nothing, oMenu, "", False, "", "")
        oEnt.InitExt()

        Dim strDescr As String = ""
        Dim bOk As Boolean = oEnt.Bnorseor_edConto_Validated(1001, strDescr)
        Console.WriteLine("Account 1001 valid: " & bOk & ", description: " & strDescr)

        ' a new customer commitment with two rows, saved and opened again
        oEnt.ApriOrdine("PROVA", True, "R", Today.Year, " ", 0, Nothing)
        oEnt.dttET.Rows(0)("et_conto") = 1001
        oEnt.dttET.Rows(0)("et_datdoc") = Today
        oEnt.dttET.Rows(0)("et_datcons") = Today
        For Each oRiga As Object() In {New Object() {"ART1", 3D, 10D}, New Object() {"ART2", 2D, 5D}}
            Dim dtr As DataRow = oEnt.dttEC.NewRow
            ' The row is added to the table before its fields are set, so IndexOf gives
            ' RecordSalva a valid index.
            oEnt.dttEC.Rows.Add(dtr)
            dtr("ec_codart") = oRiga(0)
            dtr("ec_quant") = oRiga(1)
            dtr("ec_prezzo") = oRiga(2)
            ' The value is quantity times price: 3 × 10 = 30 for ART1 and 2 × 5 = 10 for ART2.
            dtr("ec_valore") = CDec(oRiga(1)) * CDec(oRiga(2))
            oEnt.RecordSalva(oEnt.dttEC.Rows.IndexOf(dtr), False, Nothing)
        Next
        If Not oEnt.SalvaOrdine("N") Then Return
        ' The number is read only after the save, because the data layer writes a new et_numdoc
        ' when the requested number is already in use.
        Dim lNumord As Integer = CInt(oEnt.dttET.Rows(0)("et_numdoc"))
        oEnt.ApriOrdine("PROVA", False, "R", Today.Year, " ", lNumord, Nothing)
        With oEnt.dttET.Rows(0)
            Console.WriteLine("Order R " & .Item("et_anno").ToString & "/" & lNumord & " of " & CDate(.Item("et_datdoc")).ToShortDateString & ", account " & .Item("et_conto").ToString)
        End With
        For Each dtr As DataRow In oEnt.dttEC.Rows
            ' "0.###" prints up to three decimals, so a quantity of 3 prints as "3".
            Console.WriteLine("  row " & dtr("ec_riga").ToString & ": " & dtr("ec_codart").ToString & " " & dtr("ec_descr").ToString & ", " & CDec(dtr("ec_quant")).ToString("0.###") & " " & dtr("ec_unmis").ToString & " x " & CDec(dtr("ec_prezzo")).ToString("0.00"))
        Next
    End Sub

End Module
