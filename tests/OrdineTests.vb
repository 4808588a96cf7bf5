Imports Xunit

''' <summary>
''' Tests for customer orders (R) on CLEORGSOR: the defaults of a new order, saving and opening
''' again, numbering, deleting, field checks, payment instalments and locks between users.
''' </summary>
Public Class OrdineTests
    Inherits EntityTest

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    <Fact>
    Public Sub NuovoOrdineHaIDefaultDelPrimoCommit()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Assert.True(oEnt.ApriOrdine("PROVA", True, "R", Today.Year, " ", 0, Nothing))
        Assert.True(oEnt.bNew)
        ' The header table is the very TESTA table of the shared dataset, not a copy of it.
        Assert.Same(oEnt.dsShared.Tables("TESTA"), oEnt.dttET)
        With oEnt.dttET.Rows(0)
            Assert.Equal("N", CStr(.Item("et_flevas")))
            Assert.Equal("N", CStr(.Item("et_scorpo")))
            ' The operator name is the test user's.
            Assert.Equal("tester", CStr(.Item("et_opnome")))
            Assert.Equal(Today, CDate(.Item("et_datdoc")).Date)
        End With
        Dim dtr As DataRow = oEnt.dttEC.NewRow
        ' Adding the row to dttEC is what fills its defaults: flag 'C', factor 1, the header's
        ' type, and the next row number, 1 on an empty order.
        oEnt.dttEC.Rows.Add(dtr)
        Assert.Equal("C", CStr(dtr("ec_flevas")))
        Assert.Equal(1D, CDec(dtr("ec_perqta")))
        Assert.Equal("R", CStr(dtr("ec_tipork")))
        Assert.Equal(1, CInt(dtr("ec_riga")))
        ' a handler run through the dispatcher: the original delivery date follows on a new order
        dtr("ec_datcons") = New Date(2026, 3, 1)
        Assert.Equal(New Date(2026, 3, 1), CDate(dtr("ec_datconsor")))
    End Sub

    <Fact>
    Public Sub OrdineMancanteLasciaTestaVuota()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' A missing number still returns True, but with no header row, so callers must check the
        ' row count and not only the result.
        Assert.True(Apri(oEnt, "R", 999999))
        Assert.Equal(0, oEnt.dttET.Rows.Count)
    End Sub

    <Fact>
    Public Sub SalvaERiapre()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, "R", 1001)
        AggiungiRiga(oEnt, "ART1", 3, 10)
        AggiungiRiga(oEnt, "ART2", 2, 5)
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        ' The update stamp written by the save; it is what the stale-copy check below compares.
        Dim dtUltagg As Date = CDate(oEnt.dttET.Rows(0)("et_ultagg"))
        Dim lNum As Integer = Numero(oEnt)

        Dim oAltra As CLEORGSOR = NuovaEntity()
        Assert.True(Apri(oAltra, "R", lNum))
        Assert.False(oAltra.bNew)
        Assert.Equal(1001, CInt(oAltra.dttET.Rows(0)("et_conto")))
        ' The reopened header carries the same stamp, so the update from oAltra is accepted.
        Assert.Equal(dtUltagg, CDate(oAltra.dttET.Rows(0)("et_ultagg")))
        Assert.Equal(2, oAltra.dttEC.Rows.Count)
        Assert.Equal("ART2", CStr(oAltra.dttEC.Rows(1)("ec_codart")))
        Assert.Equal(2D, CDec(oAltra.dttEC.Rows(1)("ec_quant")))
        Assert.Equal("PZ", CStr(oAltra.dttEC.Rows(0)("ec_unmis")))

        ' save U after the reopen is accepted; the first session's copy is now stale and refused
        oAltra.dttEC.Rows(0)("ec_quant") = 4
        Assert.True(oAltra.SalvaOrdine("U"), String.Join("; ", Messaggi))
        ' oEnt still holds the older stamp. Clearing bNew makes the "U" save take the update path,
        ' where the stamp mismatch refuses it.
        oEnt.bNew = False
        Assert.False(oEnt.SalvaOrdine("U"))
        Assert.Contains("modificato da un altro utente", Messaggi.Last)
        ' The database keeps oAltra's quantity 4, so the refused save wrote nothing.
        Assert.Equal(4D, CDec(Db.Valore("SELECT mo_quant FROM movord WHERE codditt = 'PROVA' AND mo_tipork = 'R' AND mo_numord = " & lNum & " AND mo_riga = 1")))
    End Sub

    <Fact>
    Public Sub NumeroGiaUsatoPrendeIlSuccessivo()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, "R", 1002)
        AggiungiRiga(oEnt, "ART1", 1, 10)
        Assert.True(oEnt.SalvaOrdine("N"))
        Dim lNum As Integer = Numero(oEnt)

        Dim oAltra As CLEORGSOR = NuovaEntity()
        ' A new order given a number that is already saved: the save moves it to a later number,
        ' warns, and renumbers its rows too.
        oAltra.ApriOrdine("PROVA", True, "R", Today.Year, " ", lNum, Nothing)
        oAltra.dttET.Rows(0)("et_conto") = 1002
        AggiungiRiga(oAltra, "ART1", 1, 10)
        Assert.True(oAltra.SalvaOrdine("N"))
        Assert.True(Numero(oAltra) > lNum)
        Assert.Contains("già utilizzato", Messaggi.Last)
        Assert.Equal(Numero(oAltra), CInt(oAltra.dttEC.Rows(0)("ec_numord")))
    End Sub

    <Fact>
    Public Sub CancellaTuttoERifiutaRigaEvasa()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, "R", 1001)
        AggiungiRiga(oEnt, "ART1", 5, 10)
        AggiungiRiga(oEnt, "ART2", 1, 5)
        Assert.True(oEnt.SalvaOrdine("N"))
        Dim lNum As Integer = Numero(oEnt)
        ' One evaded unit on row 1 is enough to block deleting the whole order.
        Db.Esegui("UPDATE movord SET mo_quaeva = 1 WHERE codditt = 'PROVA' AND mo_tipork = 'R' AND mo_numord = " & lNum & " AND mo_riga = 1")

        Assert.True(Apri(oEnt, "R", lNum))
        Assert.False(oEnt.SalvaOrdine("D"))
        Assert.Contains("quantità evasa o prenotata", Messaggi.Last)

        Db.Esegui("UPDATE movord SET mo_quaeva = 0 WHERE codditt = 'PROVA' AND mo_tipork = 'R' AND mo_numord = " & lNum)
        ' The order is opened again so that the entity reloads the cleared quantities before the
        ' delete.
        Assert.True(Apri(oEnt, "R", lNum))
        Assert.True(oEnt.SalvaOrdine("D"))
        Assert.Equal(0L, CLng(Db.Valore("SELECT COUNT(*) FROM testord WHERE codditt = 'PROVA' AND td_tipork = 'R' AND td_numord = " & lNum)))
        Assert.Equal(0L, CLng(Db.Valore("SELECT COUNT(*) FROM movord WHERE codditt = 'PROVA' AND mo_tipork = 'R' AND mo_numord = " & lNum)))
    End Sub

    <Fact>
    Public Sub PersonaSconosciutaRifiutata()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, "R", 1001)
        ' The check runs on the assignment itself: the message appears at once and the field is
        ' put back to 0.
        oEnt.dttET.Rows(0)("et_organig") = 4711
        Assert.Contains("La persona non esiste", Messaggi.Last)
        Assert.Equal(0, CInt(oEnt.dttET.Rows(0)("et_organig")))
    End Sub

    <Fact>
    Public Sub BloccaChiusuraConNotaDiPrelievoAperta()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, "R", 1001)
        AggiungiRiga(oEnt, "ART1", 5, 10)
        Assert.True(oEnt.SalvaOrdine("N"))
        Dim lNum As Integer = Numero(oEnt)
        Db.Esegui("UPDATE movord SET mo_quapre = 2 WHERE codditt = 'PROVA' AND mo_tipork = 'R' AND mo_numord = " & lNum)
        ' An open picking note ('P' number 77, flag 'C') linked to row 1, alongside 2 units booked
        ' on the row.
        Db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga, mm_flevas, mm_quant)" &
                  " VALUES ('PROVA', 'P', " & Today.Year & ", ' ', 77, 1, 'R', " & Today.Year & ", ' ', " & lNum & ", 1, 'C', 2)")

        Assert.True(Apri(oEnt, "R", lNum))
        oEnt.dttEC.Rows(0)("ec_flevas") = "S"
        ' Closing the row is refused while the linked note is open. Once the note is marked 'S',
        ' the same save goes through.
        Assert.False(oEnt.RecordSalva(0, False, Nothing))
        Assert.Contains("Nota di Prelievo n°77", Messaggi.Last)

        Db.Esegui("UPDATE movmag SET mm_flevas = 'S' WHERE codditt = 'PROVA' AND mm_numdoc = 77")
        Assert.True(oEnt.RecordSalva(0, False, Nothing))
    End Sub

    <Fact>
    Public Sub ScadenzeDalPagamento()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' Payment 3 has 2 instalments, the first after 30 days and the next 30 days later. For 1 ×
        ' 100 that gives 50 and 50, with the second due on today + 60.
        Db.Esegui("INSERT INTO tabpaga (codditt, tb_codpaga, tb_despaga, tb_tippaga, tb_nrate, tb_ggprima, tb_ggtrarate) VALUES ('PROVA', 3, '30-60', 1, 2, 30, 30) ON CONFLICT DO NOTHING")
        NuovoOrdine(oEnt, "R", 1001)
        oEnt.dttET.Rows(0)("et_codpaga") = 3
        AggiungiRiga(oEnt, "ART1", 1, 100)
        Assert.True(oEnt.SalvaOrdine("N"))
        With oEnt.dttET.Rows(0)
            Assert.Equal(50D, CDec(.Item("et_impsca_1")))
            Assert.Equal(50D, CDec(.Item("et_impsca_2")))
            Assert.Equal(Today.AddDays(60), CDate(.Item("et_datsca_2")))
            Assert.Equal(0D, CDec(.Item("et_impsca_3")))
        End With
        Assert.True(Apri(oEnt, "R", Numero(oEnt)))
        ' Payment 0 on save clears the instalments: amount 0 and a null date.
        oEnt.dttET.Rows(0)("et_codpaga") = 0
        Assert.True(oEnt.SalvaOrdine("U"))
        Assert.Equal(0D, CDec(oEnt.dttET.Rows(0)("et_impsca_1")))
        Assert.True(IsDBNull(oEnt.dttET.Rows(0)("et_datsca_1")))
    End Sub

    <Fact>
    Public Sub ApriScadenzeMostraLeRateDelDocumentoCorrente()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Db.Esegui("INSERT INTO tabpaga (codditt, tb_codpaga, tb_despaga, tb_tippaga, tb_nrate, tb_ggprima, tb_ggtrarate) VALUES ('PROVA', 3, '30-60', 1, 2, 30, 30)," &
                  " ('PROVA', 4, '30-60-90', 1, 3, 30, 30) ON CONFLICT DO NOTHING")
        NuovoOrdine(oEnt, "R", 1001)
        AggiungiRiga(oEnt, "ART1", 3, 10)
        AggiungiRiga(oEnt, "ART2", 2, 5)
        oEnt.dttET.Rows(0)("et_codpaga") = 4
        ' ApriScadenze works on the unsaved document as it stands, with no save needed.
        Assert.True(oEnt.ApriScadenze())
        Assert.NotEqual(0D, CDec(oEnt.dttET.Rows(0)("et_impsca_3")))

        oEnt.dttET.Rows(0)("et_codpaga") = 3
        ' Switching from 4 to 3 instalments spreads 3×10 + 2×5 = 40 as 20 and 20. The third amount
        ' and date left by payment 4 are cleared.
        Assert.True(oEnt.ApriScadenze())
        With oEnt.dttET.Rows(0)
            Assert.Equal({20D, 20D, 0D}, {CDec(.Item("et_impsca_1")), CDec(.Item("et_impsca_2")), CDec(.Item("et_impsca_3"))})
            Assert.True(IsDBNull(.Item("et_datsca_3")))
        End With
    End Sub

    <Fact>
    Public Sub DocumentoInUsoDaAltroUtenteESolaLettura()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, "R", 1001)
        AggiungiRiga(oEnt, "ART1", 1, 10)
        Assert.True(oEnt.SalvaOrdine("N"))
        Dim lNum As Integer = Numero(oEnt)
        Assert.True(Apri(oEnt, "R", lNum))

        Dim oAltra As CLEORGSOR = NuovaEntity()
        ' A different operator name makes the second open meet the first user's lock.
        oAltra.oApp.User.Nome = "altro"
        Assert.True(Apri(oAltra, "R", lNum))
        Assert.Contains("in uso dall'operatore tester", Messaggi.Last)
        ' The document opened under another user's lock is read-only, so its save is refused.
        Assert.False(oAltra.SalvaOrdine("U"))

        ' the user's edits are undone and the lock released
        oEnt.dttEC.Rows(0)("ec_quant") = 9
        ' RipristinaDocumento reloads the saved quantity 1 and releases the lock, so the next open
        ' by 'altro' is not read-only.
        Assert.True(oEnt.RipristinaDocumento())
        Assert.Equal(1D, CDec(oEnt.dttEC.Rows(0)("ec_quant")))
        Assert.True(Apri(oAltra, "R", lNum))
        Assert.False(oAltra.bDocumentLockNoSave)
    End Sub
End Class
