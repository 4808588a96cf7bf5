Imports Xunit

''' <summary> Master data of the save's checks, and a new order of the type for the account, with rows (article, quantity, price) </summary>
Public MustInherit Class ControlliSalvataggioBase
    Inherits EntityTest

    Protected Sub New(ByVal db As DbFixture)
        MyBase.New(db)
        ' Seeds account 4001 with an_blocco 'I' and no limit, account 4002 with limit 100,
        ' articles differing in ar_tipo, ar_gescomm and costs, counterparts 40 and 41 with their
        ' CA accounts, and two items on 4002: 30 unsettled and 500 settled. ON CONFLICT DO NOTHING
        ' lets every derived class rerun the seed against the shared database.
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo, an_blocco, an_fido) VALUES ('PROVA', 4001, 'Insolvente', 'C', 'I', 0)," &
                  " ('PROVA', 4002, 'Con fido', 'C', 'N', 100) ON CONFLICT DO NOTHING;" &
                  "INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_tipo, ar_stainv, ar_gescomm, ar_costo, ar_ultcos, ar_cosmed) VALUES" &
                  " ('PROVA', 'CTR_COMM', 'PZ', ' ', ' ', 'S', 0, 0, 0), ('PROVA', 'CTR_A', 'PZ', 'A', 'S', ' ', 0, 0, 0)," &
                  " ('PROVA', 'CTR_B', 'PZ', 'B', 'S', ' ', 0, 0, 0), ('PROVA', 'CTR_C', 'PZ', ' ', ' ', ' ', 6, 8, 0) ON CONFLICT DO NOTHING;" &
                  "INSERT INTO tabcove (codditt, tb_codcove, tb_concove, tb_concova) VALUES ('PROVA', 40, 4100, 0), ('PROVA', 41, 4300, 4200) ON CONFLICT DO NOTHING;" &
                  "INSERT INTO anagca (codditt, ac_conto, ac_accperi) VALUES ('PROVA', 4100, 'S'), ('PROVA', 4200, 'S'), ('PROVA', 4300, 'N') ON CONFLICT DO NOTHING;" &
                  "INSERT INTO scaden (codditt, sc_progr, sc_conto, sc_impsca, sc_flsaldato) VALUES ('PROVA', 4001, 4002, 30, 'N'), ('PROVA', 4002, 4002, 500, 'S') ON CONFLICT DO NOTHING")
    End Sub

    ''' <summary>
    ''' Rows come in triples of article, quantity and price, so oRighe must hold a multiple of three
    ''' values; a leftover one or two would index past its end.
    ''' </summary>
    Protected Function Ordine(ByVal strTipork As String, ByVal lConto As Integer, ParamArray oRighe As Object()) As CLEORGSOR
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' the password the user types, from the answers
        AddHandler oEnt.RemoteEvent, Sub(s, e) If e.strTipo = "MSG_PASSWORD" Then e.RetValue = Risposte.Dequeue()
        NuovoOrdine(oEnt, strTipork, lConto)
        For i As Integer = 0 To oRighe.Length - 1 Step 3
            AggiungiRiga(oEnt, CStr(oRighe(i)), CDec(oRighe(i + 1)), CDec(oRighe(i + 2)))
        Next
        Return oEnt
    End Function

    Protected Sub Rifiutato(ByVal oEnt As CLEORGSOR, ByVal strTesto As String)
        ' Runs only the pre-save check, not SalvaOrdine; a refusal must leave a message containing
        ' the text.
        Assert.False(oEnt.TestPreSalvaTestord())
        Assert.Contains(strTesto, Messaggi.Last)
    End Sub

    Protected Sub Opzione(ByVal strChiave As String, ByVal strValore As String)
        ' Deletes every settings row with the key, whatever its program or section, then inserts
        ' it under BSORGSOR/OPZIONI unless strValore is Nothing. Passing Nothing therefore removes
        ' the option, which the Finally blocks use so one test's option does not reach others on
        ' the shared database.
        Db.Esegui("DELETE FROM settings WHERE st_chiave = '" & strChiave & "'" & If(strValore Is Nothing, "", "; INSERT INTO settings VALUES ('PROVA', 'BSORGSOR', 'OPZIONI', '.', '" & strChiave & "', '" & strValore & "')"))
    End Sub
End Class

Public Class ControlliTestataTests
    Inherits ControlliSalvataggioBase
    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    <Fact>
    Public Sub TestataIncoerenteRifiutata()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001)
        oEnt.dttET.Rows(0)("et_anno") = Today.Year - 1
        Rifiutato(oEnt, "non è inclusa nell'anno")
        Rifiutato(Ordine("X", 1001), "magazzino 2 è obbligatorio")
        ' A fresh order for each case keeps the previous case's change from being the cause of the
        ' refusal.
        oEnt = Ordine("X", 1001)
        ' Type X needs a second warehouse; 1 is refused as the same as the order's other
        ' warehouse.
        oEnt.dttET.Rows(0)("et_magaz2") = 1
        Rifiutato(oEnt, "deve essere diverso dal magazzino 2")
        Rifiutato(Ordine("H", 1001), "magazzino impegni è obbligatorio")
        oEnt = Ordine("R", 1001)
        ' With lConclpriv naming the order's own account 1001, the header check refuses it.
        oEnt.lConclpriv = 1001
        Rifiutato(oEnt, "clienti generici privati")
    End Sub

    <Fact>
    Public Sub ConsegnaPrimaDelDocumentoChiedeConferma()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001)
        oEnt.dttET.Rows(0)("et_datcons") = Today.AddDays(-1)
        ' The queue answers in enqueue order: NO refuses the header, then YES accepts the same
        ' header unchanged.
        Risposte.Enqueue("NO")
        Rifiutato(oEnt, "data di consegna indicata in testata è inferiore")
        Risposte.Enqueue("YES")
        Assert.True(oEnt.TestPreSalvaTestord(), String.Join("; ", Messaggi))
    End Sub
End Class

Public Class SottoCostoTests
    Inherits ControlliSalvataggioBase
    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    <Fact>
    Public Sub RigaSottoCostoRifiutataPoiAccettataConPassword()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001, "ART2", 1, 5, "ART1", 2, 5)
        ' With both settings at B the under-cost row refuses the check outright; switching to P
        ' below turns that into a password request answered from Risposte.
        oEnt.strTestSottoCosto = "B"
        oEnt.strTestSottoCostoQuando = "B"
        Try
            Opzione("TestSottoCostoPWD", "Segreto")
            ' Only row 2 is reported: ART1 at 5 is under its cost 6.00, while ART2 at the same
            ' price is not reported.
            Rifiutato(oEnt, "Riga 2: il prezzo netto 5.00 dell'articolo ART1 è sotto costo (costo 6.00")
            oEnt.strTestSottoCosto = "P"
            Risposte.Enqueue("nts")
            ' nts is refused, and segreto then passes against the stored Segreto, so the password
            ' comparison ignores case.
            Rifiutato(oEnt, "Password errata")
            Risposte.Enqueue("segreto")
            Assert.True(oEnt.TestPreSalvaTestord(), String.Join("; ", Messaggi))
        Finally
            Opzione("TestSottoCostoPWD", Nothing)
        End Try
    End Sub

    Private Function Prova(ByVal oEnt As CLEORGSOR, ByVal dPrezzo As Decimal, ByVal strTipo As String, ByVal dRicarico As Decimal, Optional ByVal dScoRiga As Decimal = 0,
                           Optional ByVal dScoTesta As Decimal = 0, Optional ByVal strNetto As String = "N", Optional ByVal strZero As String = "N",
                           Optional ByVal bOscura As Boolean = False, Optional ByVal strCampo As String = "B") As Boolean
        ' Checks one unit of CTR_C, seeded with ar_costo 6, ar_ultcos 8 and ar_cosmed 0. dScoTesta
        ' is passed in two positions, which the worked numbers below take as the header and
        ' payment discounts, each applied to the price in turn.
        Return oEnt.TestSottoCostoSTD("CTR_C", 0, 1, dPrezzo, Today, 0, dScoRiga, 0, 0, 0, 0, 0, dScoTesta, 0, dScoTesta, " ", "NTS", strCampo, strTipo, strZero, "B",
                                      False, dRicarico, bOscura, 1, 0, strNetto)
    End Function

    <Fact>
    Public Sub PrezzoNettoControCostoDelTipoERicarico()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001)
        ' 10 less 20% on the row is 8, less 10% header and 10% payment 6.48
        Assert.True(Prova(oEnt, 10, "", 0, 20, 10))
        ' A 10% markup raises the floor to 6 x 1.10 = 6.60, above the net 6.48, so the price is
        ' refused.
        Assert.False(Prova(oEnt, 10, "", 10, 20, 10))
        Assert.Contains("prezzo netto 6.48", Messaggi.Last)
        ' strNetto S lets the price pass even with a 30% markup, whose floor 6 x 1.30 = 7.80 the
        ' net 6.48 would not reach.
        Assert.True(Prova(oEnt, 10, "", 30, 20, 10, "S"))
        ' Type U compares against the ar_ultcos value 8: 7.9 is refused and 8 passes, so a price
        ' equal to the cost is not under cost.
        Assert.False(Prova(oEnt, 7.9D, "U", 0))
        Assert.True(Prova(oEnt, 8, "U", 0))
        ' no average cost: skipped, unless such rows count
        Assert.True(Prova(oEnt, 1, "M", 0))
        ' strZero S makes an article without cost of that type a refusal instead of a skip.
        Assert.False(Prova(oEnt, 1, "M", 0, strZero:="S"))
        Assert.Contains("non ha un costo", Messaggi.Last)
    End Sub

    <Fact>
    Public Sub AvvisoECostoNascosto()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001)
        ' strCampo A only warns: the check returns True but still posts the message with the cost.
        Assert.True(Prova(oEnt, 5, "", 0, strCampo:="A"))
        Assert.Contains("costo 6.00", Messaggi.Last)
        ' bOscura hides the cost, so the message ends right after the under-cost words with no
        ' figure.
        Assert.False(Prova(oEnt, 5, "", 0, bOscura:=True))
        Assert.EndsWith("è sotto costo", Messaggi.Last)
    End Sub

    <Fact>
    Public Sub AllarmeDopoIlSalvataggioSulPrezzoNetto()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001, "ART2", 1, 5, "ART1", 1, 10)
        ' A 50% row discount takes ART2's 5 to a net 2.50, the figure the alert must report.
        oEnt.dttEC.Rows(0)("ec_scont1") = 50
        ' With alerts on, the save is expected to go through and report the under-cost row as a
        ' message rather than refuse.
        oEnt.bGestAlert = True
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        ' row 2 (ART1 at 10, cost 6) is not under cost
        Dim strAllarme As String = Assert.Single(Messaggi, Function(m) m.Contains("sotto costo"))
        Assert.StartsWith("Riga 1: il prezzo netto 2.50 dell'articolo ART2 è sotto costo", strAllarme)
    End Sub
End Class

Public Class FidoTests
    Inherits ControlliSalvataggioBase
    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    <Fact>
    Public Sub ClienteBloccatoAvvisatoMaSalvato()
        Dim oEnt As CLEORGSOR = Ordine("R", 4001, "ART1", 1, 10)
        ' The flag only adds a notice about the blocked customer; SalvaOrdine still returns True.
        oEnt.bSegnalaCreazOrdiniCliFornBloccati = True
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        Assert.Contains(Messaggi, Function(m) m.Contains("Cliente con blocco insolvente indicato in anagrafica"))
    End Sub

    <Fact>
    Public Sub BloccoInAnagraficaRifiutaERicorda()
        Dim oEnt As CLEORGSOR = Ordine("R", 4001, "ART1", 1, 10)
        ' Together these three settings make the block stored on account 4001 refuse the save; the
        ' reason is the message before the last, and the last is the refusal of the commitment.
        oEnt.strContrFidoInsolinInsOrd = "S"
        oEnt.bDocEmesso = True
        oEnt.bRilevaBloccoDaAnagra = True
        Assert.False(oEnt.SalvaOrdine("N"))
        Assert.Contains("ha in anagrafica il blocco insolvente", Messaggi(Messaggi.Count - 2))
        Assert.Contains("conferma dell' impegno impossibile", Messaggi.Last)
        Assert.Equal("I", CStr(oEnt.dttET.Rows(0)("et_blocco")))
        Assert.True(oEnt.bEraBloccato)
        ' refused again, the reason is not told twice
        Assert.False(oEnt.SalvaOrdine("N"))
        Assert.Single(Messaggi, Function(m) m.Contains("ha in anagrafica il blocco"))
    End Sub

    <Fact>
    Public Sub FidoControOrdiniApertiEPartite()
        ' unpaid 30 (a settled 500 does not count) and 40 of this order: within 100
        Dim oPrimo As CLEORGSOR = Ordine("R", 4002, "ART1", 4, 10)
        oPrimo.strContrFidoInsolinInsOrd = "S"
        oPrimo.bDocEmesso = True
        ' The first order's 4 x 10 = 40 is saved, so it counts as open in the next order's
        ' exposure.
        Assert.True(oPrimo.SalvaOrdine("N"), String.Join("; ", Messaggi))
        ' the first order's 40 too: 110
        Dim oEnt As CLEORGSOR = Ordine("R", 4002, "ART1", 4, 10)
        oEnt.strContrFidoInsolinInsOrd = "S"
        oEnt.bDocEmesso = True
        ' 30 unsettled + 40 open + 40 of this order = 110, over the limit 100; the limit message
        ' comes just before the final refusal.
        Assert.False(oEnt.SalvaOrdine("N"))
        Assert.Contains("supera il fido: esposizione 110.00", Messaggi(Messaggi.Count - 2))
        ' half of the first order delivered: 90
        Db.Esegui("UPDATE movord SET mo_quaeva = 2 WHERE codditt = 'PROVA' AND mo_tipork = 'R' AND mo_numord = " & Numero(oPrimo))
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        ' no credit limit: no check
        Dim bRet As Boolean = True
        ' bRet starts True, so the assertion shows the call sets it False for account 1002.
        oEnt.CheckFidoInsol(False, 1002, oEnt.dttET, bRet)
        Assert.False(bRet)
    End Sub
End Class

Public Class ControlliRigheTests
    Inherits ControlliSalvataggioBase
    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    <Fact>
    Public Sub ArticoloACommessaSenzaCommessa()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001, "ART1", 1, 10, "CTR_COMM", 1, 10)
        ' CTR_COMM is seeded with ar_gescomm S and the row has no ec_commeca; giving that row one
        ' lets the same check pass.
        Rifiutato(oEnt, "L'articolo CTR_COMM nella riga 2 è gestito a commessa")
        oEnt.dttEC.Rows(1)("ec_commeca") = 7
        Assert.True(oEnt.TestPreSalvaTestord(), String.Join("; ", Messaggi))
    End Sub

    <Fact>
    Public Sub PeriodoCompetenzaRichiestoDallaContropartita()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001, "ART1", 1, 10)
        Dim bRichiesto As Boolean = False
        With oEnt.dttEC.Rows(0)
            ' Counterpart 40 leads to CA account 4100 (tb_concove), seeded with ac_accperi S; a
            ' period starting and ending on the same day is refused, one day longer passes.
            .Item("ec_controp") = 40
            .Item("ec_datini") = Today
            .Item("ec_datfin") = Today
        End With
        Try
            ' ac_flrifboi S makes the company apply the period check; the Finally sets it back to
            ' N for the other tests on the shared database.
            Db.Esegui("UPDATE anaditac SET ac_flrifboi = 'S' WHERE codditt = 'PROVA'")
            Rifiutato(oEnt, "La riga 1 (articolo ART1) " & vbCrLf & "possiede una contropartita")
            oEnt.dttEC.Rows(0)("ec_datfin") = Today.AddDays(1)
            Assert.True(oEnt.TestPreSalvaTestord(), String.Join("; ", Messaggi))
        Finally
            Db.Esegui("UPDATE anaditac SET ac_flrifboi = 'N' WHERE codditt = 'PROVA'")
        End Try
        ' counterpart 41: only its CA account requires the period, which counts with analytic accounting
        Assert.True(oEnt.oCldGsor.SalvaDocumentoTestDataComp("PROVA", 41, False, bRichiesto) And Not bRichiesto)
        Assert.True(oEnt.oCldGsor.SalvaDocumentoTestDataComp("PROVA", 41, True, bRichiesto) And bRichiesto)
    End Sub

    <Fact>
    Public Sub TipiArticoloDiversiTrannePagamentoContanti()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001, "CTR_A", 1, 10, "ART1", 1, 10, "CTR_B", 1, 10)
        ' CTR_A and CTR_B are seeded with ar_tipo A and B, and strNomeCampoArtico names that
        ' column, so the two rows differ in type; the rule's start date 01/01/2000 comes before
        ' today's order, so it applies.
        oEnt.dttET.Rows(0)("et_codpaga") = 2
        oEnt.strDataInibisciArticoliDiversi = "01/01/2000"
        oEnt.nInibisciTipiArticoliDiversi = 1
        oEnt.strNomeCampoArtico = "ar_tipo"
        Rifiutato(oEnt, "articoli non descrittivi di tipologia diversa")
        ' Setting the payment exception to -1 lets the same rows pass with payment code 2.
        oEnt.nInibisciTipiArticoliDiversiTrannePagContanti = -1
        Assert.True(oEnt.TestPreSalvaTestord(), String.Join("; ", Messaggi))
    End Sub

    <Fact>
    Public Sub AssegnazioneQuantita()
        Dim oEnt As CLEORGSOR = Ordine("R", 1001, "ART1", 10, 10)
        Dim dtr As DataRow = oEnt.dttEC.Rows(0)
        oEnt.bProponiQtaDaAss = True
        ' Each step below clears the previous refusal's cause and sets up the next, so their order
        ' matters.
        dtr("xxo_qtadaass") = -1
        Rifiutato(oEnt, "quantità da assegnare negativa")
        dtr("xxo_qtadaass") = 5
        dtr("ec_flevas") = "S"
        Rifiutato(oEnt, "righe già completamente evase")
        dtr("ec_flevas") = "C"
        dtr("ec_flevapre") = "S"
        Rifiutato(oEnt, "righe già completamente prenotate")
        dtr("ec_flevapre") = "C"
        ' With ec_quaeva 3 and ec_quapre 2, an assignment of 5 is refused as reaching the limit;
        ' 4.999 stays below it, so the next refusal comes from the lot check.
        dtr("ec_quaeva") = 3
        dtr("ec_quapre") = 2
        dtr("xxo_flevasass") = "C"
        Rifiutato(oEnt, "quantità in conto, che supera o è uguale")
        dtr("xxo_qtadaass") = 4.999D
        dtr("xxo_geslotti") = "S"
        Rifiutato(oEnt, "numero lotto obbligatoria")
        dtr("ec_lotto") = 3
        Assert.True(oEnt.TestPreSalvaTestord(), String.Join("; ", Messaggi))
    End Sub

    <Fact>
    Public Sub GenerazioneCommessaSerieERighe()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        oEnt.ApriOrdine("PROVA", True, "R", Today.Year, "J", 0, Nothing)
        oEnt.bGenNumCommecaAutR = True
        oEnt.bGenNumCommecaAutR_AllaFine = True
        ' Without the options, series J passes; TipoGenNumCommeca 2 with TipoGenNumCommeca2New 1
        ' refuses any series above I.
        Assert.True(oEnt.TestPreSalvaTestord_GenAutCommeca())
        Try
            Opzione("TipoGenNumCommeca", "2")
            Opzione("TipoGenNumCommeca2New", "1")
            Assert.False(oEnt.TestPreSalvaTestord_GenAutCommeca())
            Assert.Contains("serie superiore a 'I'", Messaggi.Last)
            Opzione("TipoGenNumCommeca2New", Nothing)
            ' With the series rule removed, a row numbered 100 is refused as above 99; giving that
            ' row its own ec_commeca lets the check pass.
            AggiungiRiga(oEnt, "ART1", 1, 10)("ec_riga") = 100
            Assert.False(oEnt.TestPreSalvaTestord_GenAutCommeca())
            Assert.Contains("righe con numero superiore a 99", Messaggi.Last)
            oEnt.dttEC.Rows(0)("ec_commeca") = 7
            Assert.True(oEnt.TestPreSalvaTestord_GenAutCommeca())
        Finally
            Opzione("TipoGenNumCommeca", Nothing)
            Opzione("TipoGenNumCommeca2New", Nothing)
        End Try
    End Sub
End Class
