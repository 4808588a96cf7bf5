Imports Xunit

''' <summary> Importing stored quotes (Q, with their version) into an order </summary>
Public Class OfferteTests
    Inherits EntityTest

    ''' <summary>
    ''' The current year at construction; every seeded quote uses it, so the quotes fall in the year
    ''' that NuovoOrdine gives the new order.
    ''' </summary>
    Private ReadOnly A As Integer = Today.Year

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
        ' The seeded quotes for account 7001 are 7101 (version 2, with the code block 7, payment 2
        ' and a reference), 7102 (exemption code 5 and a lock row held by user 'altro') and 7103
        ' (plain). The others are 7104 (account 7002), 7105 (currency 1) and 7106 (type R). Quote
        ' 7101 has two confirmed rows and one unconfirmed row. ON CONFLICT DO NOTHING lets each
        ' test's constructor run again on the same database.
        Db.Esegui($"INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo) VALUES ('PROVA', 7001, 'Cliente 7', 'C') ON CONFLICT DO NOTHING;
INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_unmis2, ar_conver) VALUES ('PROVA', 'IMP_A', 'A', 'PZ', 'CF', 10), ('PROVA', 'IMP_B', 'B', 'KG', '', 0) ON CONFLICT DO NOTHING;
INSERT INTO nnchiam VALUES ('PROVA', 7, 70, 71, 'F7') ON CONFLICT DO NOTHING;
INSERT INTO testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_valuta, td_vers, td_codchia, td_codpaga, td_codese, td_riferim) VALUES
 ('PROVA', 'Q', {A}, ' ', 7101, 7001, 0, 2, 7, 2, 0, 'RIF7'), ('PROVA', 'Q', {A}, ' ', 7102, 7001, 0, 0, 0, 0, 5, ''),
 ('PROVA', 'Q', {A}, ' ', 7103, 7001, 0, 0, 0, 0, 0, ''), ('PROVA', 'Q', {A}, ' ', 7104, 7002, 0, 0, 0, 0, 0, ''),
 ('PROVA', 'Q', {A}, ' ', 7105, 7001, 1, 0, 0, 0, 0, ''), ('PROVA', 'R', {A}, ' ', 7106, 7001, 0, 0, 0, 0, 0, '') ON CONFLICT DO NOTHING;
INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_vers, mo_codart, mo_quant, mo_prezzo, mo_confermato, mo_consggconf, mo_datcons) VALUES
 ('PROVA', 'Q', {A}, ' ', 7101, 1, 2, 'IMP_A', 5, 10, 'S', 10, NULL), ('PROVA', 'Q', {A}, ' ', 7101, 2, 2, 'IMP_B', 3, 4, 'S', 0, '2030-01-15'),
 ('PROVA', 'Q', {A}, ' ', 7101, 3, 2, 'IMP_B', 1, 4, 'N', 0, NULL), ('PROVA', 'Q', {A}, ' ', 7102, 1, 0, 'IMP_A', 1, 1, 'S', 0, NULL),
 ('PROVA', 'Q', {A}, ' ', 7103, 1, 0, 'IMP_B', 2, 1, 'S', 0, NULL) ON CONFLICT DO NOTHING;
INSERT INTO doclock VALUES ('PROVA', 'Q', {A}, ' ', 7102, 0, 'altro', now()) ON CONFLICT DO NOTHING")
    End Sub

    ''' <summary> A new R order for account 7001 and the quotes picked by the quote lookup (GetWhereHlof) </summary>
    Private Function Prepara(ByVal oEnt As CLEORGSOR, ByVal strNumeri As String) As DataTable
        Dim dtt As New DataTable
        NuovoOrdine(oEnt, "R", 7001)
        ' The new R order is opened before the lookup runs. strNumeri is pasted into the SQL as a
        ' comma-separated list. The ORDER BY fixes the order in which the quotes are imported.
        oEnt.oCldGsor.OpenRecordset("SELECT * FROM testord WHERE " & oEnt.GetWhereHlof(7001, 0) & " AND td_numord IN (" & strNumeri & ") ORDER BY td_numord", dtt)
        Return dtt
    End Function

    <Fact>
    Public Sub ImportaOffertaCopiaTestataERighe()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim dttOff As DataTable = Prepara(oEnt, "7101")
        ' With only confirmed rows allowed, row 3 of 7101 (marked 'N') is left out, which is why
        ' two rows arrive.
        oEnt.strSoloConfermate = "S"
        Assert.True(oEnt.ImportaOfferte(dttOff))
        With oEnt.dttET.Rows(0)
            ' The codes 70, 71 and 'F7' are the values of the nnchiam row keyed by the quote's
            ' code 7. Payment and reference are copied straight from the quote header.
            Assert.Equal(70, CInt(.Item("et_commeca")))
            Assert.Equal(71, CInt(.Item("et_codcena")))
            Assert.Equal("F7", CStr(.Item("et_codcfam")))
            Assert.Equal(2, CInt(.Item("et_codpaga")))
            Assert.Equal("RIF7", CStr(.Item("et_riferim")))
        End With
        ' the confirmed rows of version 2; delivery from the days of confirmation, else the row's date
        Assert.Equal(2, oEnt.dttEC.Rows.Count)
        ' Row 1 has no date and 10 days of confirmation, so its delivery is today + 10. Row 2
        ' keeps its stored date.
        Assert.Equal(Today.AddDays(10), CDate(oEnt.dttEC.Rows(0)("ec_datcons")).Date)
        Assert.Equal(New Date(2030, 1, 15), CDate(oEnt.dttEC.Rows(1)("ec_datcons")))
        Assert.Equal(2, CInt(oEnt.dttEC.Rows(1)("ec_oqvers")))
        ' no counterpart on the row: the company's first one, with a warning
        Assert.Equal(1, CInt(oEnt.dttEC.Rows(0)("ec_controp")))
        Assert.Contains(Messaggi, Function(m) m.Contains("'IMP_A' non ha il cod. contropartita"))

        ' Importing the same quotes a second time adds nothing, so the count stays 2.
        Assert.True(oEnt.ImportaOfferte(dttOff))
        Assert.Equal(2, oEnt.dttEC.Rows.Count)
    End Sub

    <Fact>
    Public Sub EsenzioneDiversaNoSaltaSoloQuellOfferta()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' This queued answer refuses the question raised by 7102's exemption code 5, which differs
        ' from the order's. Only that quote is skipped, and 7103 still arrives.
        Risposte.Enqueue("NO")
        Assert.True(oEnt.ImportaOfferte(Prepara(oEnt, "7102, 7103")))
        Assert.Contains(Messaggi, Function(m) m.Contains("- Codice esenzione 5"))
        Assert.Equal(1, oEnt.dttEC.Rows.Count)
        Assert.Equal(7103, CInt(oEnt.dttEC.Rows(0)("ec_oqnum")))
    End Sub

    <Fact>
    Public Sub OffertaInUsoAnnullaConConcorrenza()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' With the concurrency check on, the lock row on 7102 cancels the whole import. No rows
        ' arrive, not even those of 7103, and the entity is flagged not to save.
        oEnt.nControllaConcorrenzaOggetti = 1
        Assert.False(oEnt.ImportaOfferte(Prepara(oEnt, "7102, 7103")))
        Assert.True(oEnt.bDocumentLockNoSave)
        Assert.Contains("Importazione offerte annullata", Messaggi.Last)
        Assert.Equal(0, oEnt.dttEC.Rows.Count)
    End Sub

    <Fact>
    Public Sub RigaOffertaInErroreLasciaLeRigheDellOrdine()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Dim dttMf As New DataTable
        NuovoOrdine(oEnt, "R", 7001)
        oEnt.oCldGsor.OpenRecordset("SELECT * FROM movord WHERE codditt = 'PROVA' AND mo_tipork = 'Q' AND mo_numord = 7103", dttMf)
        ' A null year makes the duplicate-check filter fail.
        dttMf.Rows(0)("mo_anno") = DBNull.Value
        ' the duplicate-check filter fails before the row is added: the error is reported, the order's rows stay
        Assert.False(oEnt.ScriviRigaOff(dttMf.Rows(0)))
        AggiungiRiga(oEnt, "IMP_B", 1, 1)
        ' The same failure with one row already in the order leaves that row alone.
        Assert.False(oEnt.ScriviRigaOff(dttMf.Rows(0)))
        Assert.Equal(1, oEnt.dttEC.Rows.Count)
    End Sub

    <Fact>
    Public Sub FiltroOfferteDelContoNellaValuta()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        ' Of 7101 to 7106, only the three quotes of account 7001 in currency 0 and of type Q pass
        ' the filter.
        Assert.Equal("7101,7102,7103", CStr(Db.Valore("SELECT string_agg(td_numord::text, ',' ORDER BY td_numord) FROM testord WHERE " & oEnt.GetWhereHlof(7001, 0) & " AND td_numord BETWEEN 7100 AND 7199")))
    End Sub
End Class
