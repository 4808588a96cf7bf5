Imports Xunit

''' <summary> OrdStornaImportExport: the recompute of an order from the orders imported from it, with its log </summary>
Public Class StornoTests
    Inherits EntityTest

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    ''' <summary> An R order of year 2010 and its rows ("riga, quant, colli, quaeva, 'flevas'") </summary>
    Private Sub Ordine(ByVal lNum As Integer, ByVal strFlevas As String, ParamArray strRighe As String())
        Db.Esegui($"insert into testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_datord, td_flevas) values ('PROVA', 'R', 2010, ' ', {lNum}, 1001, '2010-01-10', '{strFlevas}')")
        For Each strRiga As String In strRighe
            ' Each strRiga is spliced in verbatim after mo_numord, so it must hold five SQL
            ' literals in order. For "1, 10, 1, 7, 'S'", row 1 gets mo_quant 10, mo_colli 1,
            ' mo_quaeva 7 and mo_flevas 'S'.
            Db.Esegui($"insert into movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_quant, mo_colli, mo_quaeva, mo_flevas, mo_codart, mo_unmis) values ('PROVA', 'R', 2010, ' ', {lNum}, {strRiga}, 'ART1', 'PZ')")
        Next
    End Sub

    ''' <summary> Row riga of order lNum, imported from row nOariga of order lOanum (quant, oaqtadis, oacoldis, oasalcon) </summary>
    Private Sub Importata(ByVal lNum As Integer, ByVal nRiga As Integer, ByVal lOanum As Integer, ByVal nOariga As Integer, ByVal strQuant As String, ByVal strQtadis As String, ByVal strColdis As String, ByVal strSalcon As String)
        ' The mo_oa* columns point this row back to row nOariga of R order lOanum in the same year
        ' and series. mo_oaqtadis and mo_oacoldis hold the quantity and packages recorded as taken
        ' from that row, and mo_oasalcon holds its flag.
        Db.Esegui($"insert into movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_quant, mo_oatipo, mo_oaanno, mo_oaserie, mo_oanum, mo_oariga, mo_oaqtadis, mo_oacoldis, mo_oasalcon) values ('PROVA', 'R', 2010, ' ', {lNum}, {nRiga}, 'ART1', {strQuant}, 'R', 2010, ' ', {lOanum}, {nOariga}, {strQtadis}, {strColdis}, '{strSalcon}')")
    End Sub

    Private Function Riga(ByVal lNum As Integer, ByVal nRiga As Integer) As String
        ' Returns quaeva/coleva/flevas with both quantities rounded to three decimals, e.g.
        ' "4.000/0.400/C", so one string comparison checks all three values a recompute writes.
        Return CStr(Db.Valore($"select round(mo_quaeva, 3) || '/' || round(mo_coleva, 3) || '/' || mo_flevas from movord where codditt = 'PROVA' and mo_tipork = 'R' and mo_anno = 2010 and mo_numord = {lNum} and mo_riga = {nRiga}"))
    End Function

    Private Function Testata(ByVal lNum As Integer) As String
        Return CStr(Db.Valore($"select td_flevas from testord where codditt = 'PROVA' and td_tipork = 'R' and td_anno = 2010 and td_numord = {lNum}"))
    End Function

    ''' <summary>
    ''' Reads the log from the current working directory, so a test that changes
    ''' Environment.CurrentDirectory reads the log written there. FileShare.ReadWrite lets the open
    ''' succeed while another handle still has the file open for writing.
    ''' </summary>
    Friend Shared Function LeggiLog() As String
        Using fs As New IO.FileStream(IO.Path.Combine(Environment.CurrentDirectory, "CLEORGSOR_tester.log"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Return New IO.StreamReader(fs).ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub StornoRicalcolaEvasoDagliOrdiniImportati()
        ' Stored as if an importing order had been deleted (row 1) and as if an import had not been counted (row 2)
        Ordine(1, "S", "1, 10, 1, 7, 'S'", "2, 5, 0, 0, 'C'")
        ' Order 2 imports 4 from row 1 and 5 from row 2 of order 1. Order 1, however, stores 7 and
        ' 0 as evaded on those rows.
        Ordine(2, "N")
        Importata(2, 1, 1, 1, "4", "4", "0.4", "C")
        Importata(2, 2, 1, 2, "5", "5", "0", "S")
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' This queued answer is for the closing question about viewing the log; NO keeps the
        ' viewer from starting.
        Risposte.Enqueue("NO")

        ' The final True lets the call show its messages, which is why Messaggi fills here but
        ' stays empty when False is passed.
        Assert.True(oEnt.OrdStornaImportExport("PROVA", "R", 2010, " ", 1, True))
        ' Row 1's stored 7 is expected to become 4, with 0.4 packages and flag C, which are the
        ' values order 2 row 1 records. Row 2 goes from 0 to 5 with flag S, and the header flag
        ' moves from S to N.
        Assert.Equal("4.000/0.400/C", Riga(1, 1))
        Assert.Equal("5.000/0.000/S", Riga(1, 2))
        Assert.Equal("N", Testata(1))
        Assert.Equal(3, oEnt.nCountLog)
        Assert.Contains("effettuato regolarmente", Messaggi(0))
        Assert.Contains("Visualizzare il file?", Messaggi.Last)
        Dim strLog As String = LeggiLog()
        Assert.StartsWith("OrdStorna", strLog)
        Assert.Contains("chiamata metodo OrdStorna", strLog)
        Assert.Contains("effettuato regolarmente", strLog)
    End Sub

    <Fact>
    Public Sub ConAgganciRiallineaILegami()
        ' The importing row was changed to 3 after the import of 4: with the links extension the link follows it
        Ordine(3, "N", "1, 3, 0, 0, 'C'")
        Ordine(4, "N")
        ' The importing row now holds 3, while mo_oaqtadis still records 4 taken from order 3 row
        ' 1.
        Importata(4, 1, 3, 1, "3", "4", "0", "C")
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' dt_moduliext is company data shared by all tests, so it is set only around the call and
        ' reset in Finally even if the assertion fails.
        Db.Esegui("update tabditt set dt_moduliext = 4 where codditt = 'PROVA'")
        Try
            Assert.True(oEnt.OrdStornaImportExport("PROVA", "R", 2010, " ", 3, False))
        Finally
            Db.Esegui("update tabditt set dt_moduliext = 0 where codditt = 'PROVA'")
        End Try
        ' With the extension on, row 1 counts the importing row's current 3 and closes with S, the
        ' header follows, and the link in order 4 is rewritten from 4 to 3.
        Assert.Equal("3.000/0.000/S", Riga(3, 1))
        Assert.Equal("S", Testata(3))
        Assert.Equal(3D, CDec(Db.Valore("select mo_oaqtadis from movord where codditt = 'PROVA' and mo_tipork = 'R' and mo_anno = 2010 and mo_numord = 4")))
    End Sub

    <Fact>
    Public Sub ProduzioneRifiutataConLaRigaNelLog()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' This test inserts no H or Y order, so the rejection rests on the type alone. The log
        ' names the type as production order for H and commitment for Y.
        For Each strTipo As String In {"H", "Y"}
            Assert.False(oEnt.OrdStornaImportExport("PROVA", strTipo, 2010, " ", 1, False))
            ' The count is 3 after each call, so it does not add up across calls on the same
            ' entity.
            Assert.Equal(3, oEnt.nCountLog)
            Assert.Contains("ERRORE: L'ordine/impegno è di tipo '" & If(strTipo = "H", "Ordine", "Impegno") & " di produzione' quindi non calcolabile.", LeggiLog())
        Next
        Assert.Empty(Messaggi)
    End Sub

    <Fact>
    Public Sub MovimentiProjectManagementRifiutano()
        Ordine(6, "N", "1, 10, 0, 0, 'C'")
        ' A movpm row ties order 6 to a Project Management movement, which blocks the recompute
        ' only while dt_moduli holds the value set below.
        Db.Esegui("insert into movpm (codditt, pm_progr, pm_tipork, pm_anno, pm_serie, pm_numord) values ('PROVA', 1, 'R', 2010, ' ', 6)")
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Db.Esegui("update tabditt set dt_moduli = 131072 where codditt = 'PROVA'")
        Try
            Assert.False(oEnt.OrdStornaImportExport("PROVA", "R", 2010, " ", 6, False))
            Assert.Contains("movimenta attività del Project Management", LeggiLog())
            ' Without the production module the movements don't matter
            Db.Esegui("update tabditt set dt_moduli = 0 where codditt = 'PROVA'")
            Assert.True(oEnt.OrdStornaImportExport("PROVA", "R", 2010, " ", 6, False))
        Finally
            Db.Esegui("update tabditt set dt_moduli = 0 where codditt = 'PROVA'")
        End Try
    End Sub

    <Fact>
    Public Sub OrdineInesistenteSenzaRigheOInUsoRifiutato()
        Ordine(5, "N")
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' Three rejections are checked in turn in the log: a number with no header, a header with
        ' no rows, and an order held in doclock by another user, whose name and date appear in the
        ' message.
        Assert.False(oEnt.OrdStornaImportExport("PROVA", "R", 2010, " ", 999, False))
        Assert.Contains("numero: 999 inesistente.", LeggiLog())
        Assert.False(oEnt.OrdStornaImportExport("PROVA", "R", 2010, " ", 5, False))
        Assert.Contains("non possiede righe nel corpo.", LeggiLog())
        Ordine(7, "N", "1, 10, 0, 0, 'C'")
        Db.Esegui("insert into doclock (codditt, dl_tipork, dl_anno, dl_serie, dl_numord, dl_vers, dl_utente, dl_data) values ('PROVA', 'R', 2010, ' ', 7, 0, 'altro', '2010-01-10')")
        Assert.False(oEnt.OrdStornaImportExport("PROVA", "R", 2010, " ", 7, False))
        Assert.Contains("Ordine/impegno in uso da altro (10/01/2010 00:00): storno non effettuato.", LeggiLog())
    End Sub

    <Fact>
    Public Sub SiAllaDomandaMostraIlLog()
        Dim strDirPrima As String = Environment.CurrentDirectory
        Dim strDir As String = IO.Directory.CreateTempSubdirectory("i10").FullName
        ' The viewer found next to the program: the notepad stand-in the build put there, its output kept in a file of the working folder
        Dim strViewer As String = IO.Path.Combine(AppContext.BaseDirectory, "notepad.exe")
        IO.File.Move(strViewer, strViewer & ".orig")
        ' The script sends the viewer's output to visto.tmp and renames it to visto.txt only after
        ' the viewer exits, so visto.txt is complete once it exists. Its relative paths resolve in
        ' the viewer's working directory, which the test expects to be strDir.
        IO.File.WriteAllText(strViewer, $"#!/bin/sh{vbLf}'{strViewer}.orig' ""$@"" > visto.tmp && mv visto.tmp visto.txt{vbLf}")
        IO.File.SetUnixFileMode(strViewer, CType(&O755, IO.UnixFileMode))
        Dim strVisto As String = IO.Path.Combine(strDir, "visto.txt")
        Try
            Environment.CurrentDirectory = strDir
            Dim oEnt As CLEORGSOR = NuovaEntity()
            Risposte.Enqueue("NO")
            ' After NO the viewer must not start; the half-second wait gives a wrongly started
            ' viewer time to write its file.
            Assert.False(oEnt.OrdStornaImportExport("PROVA", "H", 2010, " ", 1, True))
            Threading.Thread.Sleep(500)
            Assert.False(IO.File.Exists(strVisto))

            Risposte.Enqueue("YES")
            ' YES starts the viewer, and the loop waits up to 100 × 100 ms, ten seconds in all,
            ' for visto.txt.
            Assert.False(oEnt.OrdStornaImportExport("PROVA", "Y", 2010, " ", 1, True))
            For i As Integer = 1 To 100
                If IO.File.Exists(strVisto) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(LeggiLog(), IO.File.ReadAllText(strVisto))
            Assert.Contains("Impegno di produzione", IO.File.ReadAllText(strVisto))
        Finally
            ' The working directory is restored before its folder is deleted, and the original
            ' viewer is moved back over the script with overwrite on.
            Environment.CurrentDirectory = strDirPrima
            IO.Directory.Delete(strDir, True)
            IO.File.Move(strViewer & ".orig", strViewer, True)
        End Try
    End Sub
End Class
