''' <summary> The host's part: starts the order entity and runs one job </summary>
Module Program

    Sub Main()
        Dim oApp As New CLE__APP With {.Ditta = "PROVA", .ConnectionString = Environment.GetEnvironmentVariable("SYTAVAN_DB")}
        oApp.User.Nome = "example"
        Dim oEnt As New CLEORGSOR
        AddHandler oEnt.RemoteEvent, Sub(sender, e) Console.WriteLine("RemoteEvent: " & e.strMsg)
        Dim oMenu As Object = New CLELBMENU
        oEnt.Init(oApp, Nothing, oMenu, "", False, "", "")
        oEnt.InitExt()

        Dim strDescr As String = ""
        Dim bOk As Boolean = oEnt.Bnorseor_edConto_Validated(1001, strDescr)
        Console.WriteLine("Account 1001 valid: " & bOk & ", description: " & strDescr)
    End Sub

End Module
