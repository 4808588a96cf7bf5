Imports Xunit

''' <summary> The save's dual analytic-accounting (CA2) checks on stored R and H orders of series "9" </summary>
Public Class AnaliticaCa2Tests
    Inherits EntityTest

    ' CA accounts 9101 (free), 9102 ('giro'), 9111..9116 each requiring one dimension, 9121 period, 9122 none
    Private Const DATI As String =
        "insert into tabesca (codditt, tb_codesca, tb_datini, tb_datfin, tb_flca2) values ('PROVA', 2026, '2026-01-01', '2026-12-31', 'S');" &
        "insert into anagca (codditt, ac_conto, ac_accperi, ac_richcena, ac_richcomm, ac_richcfam, ac_richdivi, ac_richcli, ac_richstab) values" &
        " ('PROVA', 9101, 'D', ' ', ' ', ' ', ' ', ' ', ' '), ('PROVA', 9102, 'D', ' ', ' ', ' ', ' ', ' ', ' ')," &
        " ('PROVA', 9111, 'D', 'S', ' ', ' ', ' ', ' ', ' '), ('PROVA', 9112, 'D', ' ', 'S', ' ', ' ', ' ', ' '), ('PROVA', 9113, 'D', ' ', ' ', 'S', ' ', ' ', ' ')," &
        " ('PROVA', 9114, 'D', ' ', ' ', ' ', 'S', ' ', ' '), ('PROVA', 9115, 'D', ' ', ' ', ' ', ' ', 'S', ' '), ('PROVA', 9116, 'D', ' ', ' ', ' ', ' ', ' ', 'S')," &
        " ('PROVA', 9121, 'S', ' ', ' ', ' ', ' ', ' ', ' '), ('PROVA', 9122, 'N', ' ', ' ', ' ', ' ', ' ', ' ');" &
        "update anagca set ac_richarti = 'N', ac_richcli = 'N', ac_richstab = 'N' where codditt = 'PROVA' and ac_conto in (9101, 9102);" &
        "insert into tabcaum (codditt, tb_codcaum, tb_esist, tb_testci, tb_codcacadd, tb_codcacalv) values ('PROVA', 91, 1, 'S', 91, 91), ('PROVA', 92, 1, 'S', 0, 0);" &
        "insert into tabtpbf (codditt, tb_codtpbf, tb_tcaumag) values ('PROVA', 91, 91), ('PROVA', 92, 92);" &
        "insert into tabcove (codditt, tb_codcove, tb_concova, tb_concova2, tb_concovag) values ('PROVA', 91, 9101, 9101, 9102), ('PROVA', 92, 9101, 0, 0), ('PROVA', 93, 9111, 0, 9102);" &
        "insert into tabcove (codditt, tb_codcove, tb_concove, tb_concova, tb_concovag) values ('PROVA', 94, 9001, 9101, 9102), ('PROVA', 95, 9002, 9101, 9102), ('PROVA', 96, 0, 9121, 9102);" &
        "insert into anagca (codditt, ac_conto, ac_accperi) values ('PROVA', 9002, 'S');" &
        "insert into tabcena (codditt, tb_codcena, tb_tipcena) values ('PROVA', 91, 'P'), ('PROVA', 92, 'A');" &
        "insert into tabcaca (codditt, tb_codcaca, tb_dval, tb_dqtapr) values ('PROVA', 91, 'S', 'S'), ('PROVA', 92, 'N', 'N'), ('PROVA', 93, 'N', 'S');" &
        "insert into artico (codditt, ar_codart, ar_unmis, ar_gescomm) values ('PROVA', 'CA_A', 'PZ', 'N');" &
        "insert into testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_codcli, td_datord, td_datcons, td_tipobf, td_magaz, td_magimp) values" &
        " ('PROVA', 'R', 2026, '9', 1, 1001, 1001, '2026-03-17', '2026-03-17', 91, 1, 1), ('PROVA', 'R', 2026, '9', 2, 1001, 1001, '2026-03-17', '2026-03-17', 91, 1, 1), ('PROVA', 'H', 2026, '9', 1, 1001, 1001, '2026-03-17', '2026-03-17', 91, 1, 1);" &
        "insert into movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_unmis, mo_quant, mo_valore, mo_controp, mo_contocontr, mo_magaz, mo_datcons, mo_datini, mo_datfin) values" &
        " ('PROVA', 'R', 2026, '9', 1, 1, 'CA_A', 'PZ', 1, 10, 91, 9101, 1, '2026-03-17', '2026-03-17', '2026-03-31'), ('PROVA', 'R', 2026, '9', 2, 1, 'CA_A', 'PZ', 1, 10, 91, 9101, 1, '2026-03-17', '2026-03-17', '2026-03-31'), ('PROVA', 'H', 2026, '9', 1, 1, 'CA_A', 'PZ', 1, 10, 91, 9101, 1, '2026-03-17', '2026-03-17', '2026-03-31');" &
        "insert into attivit (codditt, at_tipork, at_anno, at_serie, at_numord, at_riga, at_fase, at_qtapr) values ('PROVA', 'H', 2026, '9', 1, 1, 1, 1);" &
        "insert into assris (codditt, as_tipork, as_anno, as_serie, as_numord, as_riga, as_fase, as_progr, as_valore, as_controp, as_contocontr) values ('PROVA', 'H', 2026, '9', 1, 1, 1, 1, 5, 91, 9101);"
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this shared flag keeps the DATI
    ''' script from being run more than once per test run. Every test then works on the same stored
    ''' orders.
    ''' </summary>
    Private Shared bDati As Boolean = False
    ' the H order's other save checks read its work centres: its CA checks run on their own
    Private bSoloCa2 As Boolean = False

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
        ' The first instance loads the tax year, the CA accounts and the three orders that every
        ' test opens.
        If Not bDati Then db.Esegui(DATI) : bDati = True
    End Sub

    ''' <summary>
    ''' Opens R or H order 2026/9/nNumord of company PROVA. SalvaSaltaCa2SenzaModuloOEsercizio saves
    ''' successfully with lModuliSupDittaDitt at 0 after failing on a missing CA counterpart with
    ''' &amp;H80, so &amp;H80 is the setting under which these tests expect the CA2 checks to run.
    ''' </summary>
    Private Function Apri(ByVal strTipork As String, Optional ByVal nNumord As Integer = 1) As CLEORGSOR
        Dim oEnt As CLEORGSOR = NuovaEntity()
        oEnt.lModuliSupDittaDitt = &H80
        Assert.True(oEnt.ApriOrdine("PROVA", False, strTipork, 2026, "9", nNumord, Nothing))
        Return oEnt
    End Function

    ''' <summary> Sets the given columns of the row (or of the header when dtr is Nothing), then runs the save's checks </summary>
    Private Function Prova(ByVal oEnt As CLEORGSOR, ByVal dtr As DataRow, ByVal ParamArray oValori As Object()) As Boolean
        ' With Nothing, the columns go to the first row of dttET, the order header.
        If dtr Is Nothing Then dtr = oEnt.dttET.Rows(0)
        ' oValori holds name/value pairs, for example "ec_contocontr", 0. An odd count makes the
        ' last pair index past the end.
        For i As Integer = 0 To oValori.Length - 1 Step 2
            dtr(CStr(oValori(i))) = oValori(i + 1)
        Next
        ' Clearing Messaggi first makes Messaggi.Last the message of this check alone.
        Messaggi.Clear()
        ' bSoloCa2 chooses between only the CA2 check and the whole pre-save check.
        Return If(bSoloCa2, oEnt.TestPreSalvaTestord_CheckCa2(), oEnt.TestPreSalvaTestord())
    End Function

    Private Sub Rifiuta(ByVal strAtteso As String, ByVal oEnt As CLEORGSOR, ByVal dtr As DataRow, ByVal ParamArray oValori As Object())
        Assert.False(Prova(oEnt, dtr, oValori))
        ' When the check fails, every message is shown, joined by " ## ", so the wrong rejection
        ' is visible.
        Assert.True(Messaggi.Last.Contains(strAtteso), String.Join(" ## ", Messaggi))
    End Sub

    <Fact>
    Public Sub SalvaSaltaCa2SenzaModuloOEsercizio()
        ' Order 2 is used because this test really saves, so what it stores does not reach order
        ' 1, which the other tests open.
        Dim oEnt As CLEORGSOR = Apri("R", 2)
        oEnt.dttEC.Rows(0)("ec_contocontr") = 0
        Assert.False(oEnt.SalvaOrdine("U"))
        Assert.Contains("non è indicata la contropartita di CA", Messaggi.Last)
        oEnt.lModuliSupDittaDitt = 0
        ' With the module setting at 0, the same row with no CA counterpart is saved.
        Assert.True(oEnt.SalvaOrdine("U"))
        oEnt.lModuliSupDittaDitt = &H80
        ' The CA flag tb_flca2 is set only for tax year 2026 in tabesca, so a 2025 document skips
        ' the checks.
        Assert.True(Prova(oEnt, Nothing, "et_anno", 2025, "et_datdoc", New Date(2025, 3, 17), "et_datcons", New Date(2025, 3, 17)))
    End Sub

    <Fact>
    Public Sub RigaSenzaCausaleContoOGiroRifiutata()
        Dim oEnt As CLEORGSOR = Apri("R")
        Dim dtr As DataRow = oEnt.dttEC.Rows(0)
        Assert.True(Prova(oEnt, dtr))
        ' Type 92 leads through tabtpbf and tabcaum to tb_codcacadd 0, so the order has no CA
        ' causale.
        Rifiuta("non è indicata la causale di Contabilità analitica", oEnt, Nothing, "et_tipobf", 92)
        oEnt.dttET.Rows(0)("et_tipobf") = 91
        ' Counterpart 91 is kept, but its CA account is cleared.
        Rifiuta("per il codice 91 non è indicata la contropartita di CA", oEnt, dtr, "ec_contocontr", 0)
        ' 9199 has no anagca row.
        Rifiuta("sul conto 9199 che non risulta essere presente nel piano dei conti di CA", oEnt, dtr, "ec_contocontr", 9199)
        dtr("ec_contocontr") = 9101
        ' tabcove 92 has tb_concovag 0, so the 'giro' account is missing.
        Rifiuta("non è indicata la contropartita di 'giro'", oEnt, dtr, "ec_controp", 92)
        ' a counterpart whose GL account is not kept in CA needs nothing; one kept in CA needs the same date kind
        Assert.True(Prova(oEnt, dtr, "ec_controp", 94, "ec_contocontr", 0))
        ' 94's GL account 9001 has no anagca row, so nothing is required. 95's account 9002 has
        ' date kind 'S', while CA account 9101 has 'D', so the kinds differ.
        Rifiuta("del 'RICHIEDI DATE' non è lo stesso sui conti coinvolti (conto CG 9002)", oEnt, dtr, "ec_controp", 95, "ec_contocontr", 9101)
    End Sub

    <Fact>
    Public Sub DateDiCompetenzaSecondoIlConto()
        Dim oEnt As CLEORGSOR = Apri("R")
        Dim dtr As DataRow = oEnt.dttEC.Rows(0)
        ' 9121 has ac_accperi 'S', a period, so a start date equal to the end date is refused.
        Rifiuta("DEVE essere DIVERSA dalla data di fine", oEnt, dtr, "ec_contocontr", 9121, "ec_datfin", dtr("ec_datini"))
        ' With 'D', a start date of 1 March, before the document date of 17 March, passes but
        ' leaves a warning.
        Assert.True(Prova(oEnt, dtr, "ec_contocontr", 9101, "ec_datini", New Date(2026, 3, 1)))
        Assert.Contains("INFERIORE alla data del documento", Messaggi.Last)
        ' With 'N', the start date is put back to the document date, 17 March.
        Assert.True(Prova(oEnt, dtr, "ec_contocontr", 9122))
        Assert.Equal(New Date(2026, 3, 17), CDate(dtr("ec_datini")))
    End Sub

    <Fact>
    Public Sub DatiRichiestiMancantiRifiutati()
        Dim oEnt As CLEORGSOR = Apri("R")
        Dim dtr As DataRow = oEnt.dttEC.Rows(0)
        ' Each of the accounts 9111 to 9114 requires exactly one dimension, and the rows carry
        ' none.
        Rifiuta("del centro di costo/ricavo.", oEnt, dtr, "ec_contocontr", 9111)
        Rifiuta("della commessa.", oEnt, dtr, "ec_contocontr", 9112)
        Rifiuta("della linea/famiglia.", oEnt, dtr, "ec_contocontr", 9113)
        Rifiuta("della divisione.", oEnt, dtr, "ec_contocontr", 9114)
        dtr("ec_contocontr") = 9115
        ' 9115 requires the CA client, which is read from the header et_codcli.
        Rifiuta("del cliente di CA in testata documento", oEnt, Nothing, "et_codcli", 0)
        Assert.True(Prova(oEnt, Nothing, "et_codcli", 1001))
        ' 9116 requires a store. Here warehouse 2 is refused and warehouse 1 is accepted.
        Rifiuta("dello stabilimento/filiale/negozio", oEnt, dtr, "ec_contocontr", 9116, "ec_magaz", 2)
        Assert.True(Prova(oEnt, dtr, "ec_magaz", 1))
    End Sub

    <Fact>
    Public Sub CentroNonPrincipaleConAltroDatoRifiutato()
        Dim oEnt As CLEORGSOR = Apri("R")
        Dim dtr As DataRow = oEnt.dttEC.Rows(0)
        ' Centre 92 is of type 'A' and is accepted alone. Once a job code is added, the centre
        ' must be of type 'P'.
        Assert.True(Prova(oEnt, dtr, "ec_codcena", 92))
        Rifiuta("deve essere di tipo 'Principale'", oEnt, dtr, "ec_commeca", 5)
        ' Centre 91 is of type 'P', so it passes with the job code still set.
        Assert.True(Prova(oEnt, dtr, "ec_codcena", 91))
    End Sub

    <Fact>
    Public Sub SpeseDiPiedeControllateComeUnaRiga()
        Dim oEnt As CLEORGSOR = Apri("R")
        Dim dtrPecx As DataRow = oEnt.dttPecx.Rows(0)
        ' Accessory expenses of 12 are refused while tb_covespeacc in dttPecx names no
        ' counterpart.
        Rifiuta("spese accessorie da rilevare in CA ma in 'personalizzazione CA per ditta'", oEnt, Nothing, "et_speacc", 12)
        dtrPecx("tb_covespeacc") = 93
        ' Counterpart 93 maps to 9111, so the footer is checked like a row and needs the header
        ' centre.
        Rifiuta("del centro di costo/ricavo in testata.", oEnt, Nothing)
        Assert.True(Prova(oEnt, Nothing, "et_codcena", 91))
        dtrPecx("tb_covespeimb") = 92
        ' Counterpart 92 has tb_concovag 0, so the packing expenses lack their 'giro' account.
        Rifiuta("spese di imballo del documento sono da rilevare in CA ma", oEnt, Nothing, "et_speimb", 3)
        dtrPecx("tb_covespeimb") = 96
        ' Counterpart 96 maps to period account 9121, but footer expenses may only fall on the
        ' document date.
        Rifiuta("le spese di piede sono di competenza della sola data del documento", oEnt, Nothing)
    End Sub

    <Fact>
    Public Sub ProduzioneLavorazioniEQuantitaProdotta()
        Dim oEnt As CLEORGSOR = Apri("H")
        ' The H order's CA checks run alone, because its other checks read work centres.
        bSoloCa2 = True
        Dim dtrAs As DataRow = oEnt.dttASSRIS.Rows(0)
        Rifiuta("non è indicata la causale di CA da utilizzare per le lavorazioni", oEnt, Nothing, "et_tipobf", 92)
        oEnt.dttET.Rows(0)("et_tipobf") = 91
        ' The checks here reach the assris work row, not only the order rows.
        Rifiuta("per il codice 91 non è indicata la contropartita di CA", oEnt, dtrAs, "as_contocontr", 0)
        Rifiuta("non è indicata la contropartita di 'giro'", oEnt, dtrAs, "as_contocontr", 9101, "as_controp", 92)
        oEnt.dttET.Rows(0)("et_codcli") = 0
        ' Account 9115 requires the client, which was cleared in the header, and the message names
        ' the failing row.
        Rifiuta("indicata sulla riga 1.", oEnt, dtrAs, "as_controp", 91, "as_contocontr", 9115)
        dtrAs("as_contocontr") = 9101
        ' The tabcaca row chosen for the produced quantity must have tb_dval 'N' and tb_dqtapr
        ' 'S'. 91 moves value, 92 does not ask for quantity, and 93 meets both.
        Rifiuta("non è indicata la causale da utilizzare per rilevare la quantità prodotta", oEnt, oEnt.dttPecx.Rows(0), "tb_cauqtapro", 0)
        Rifiuta("che non movimenta il VALORE", oEnt, oEnt.dttPecx.Rows(0), "tb_cauqtapro", 91)
        Rifiuta("Richiesta quantità prodotto", oEnt, oEnt.dttPecx.Rows(0), "tb_cauqtapro", 92)
        Assert.True(Prova(oEnt, oEnt.dttPecx.Rows(0), "tb_cauqtapro", 93))
    End Sub
End Class
