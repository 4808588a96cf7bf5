Imports Xunit

Public Class DuplicaDocTests
    Inherits EntityTest

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
        ' Seeds DUP_A in class 81, priced 12.5 on list 8001 with a 10% discount for class 81 and
        ' supplier code F-8A for account 2001, the lot-managed DUP_L, and VAT code 8.
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_clascon, ar_geslotti) VALUES ('PROVA', 'DUP_A', 'A listino', 'PZ', 81, ' ')," &
                  " ('PROVA', 'DUP_L', 'A lotti', 'PZ', 0, 'S') ON CONFLICT DO NOTHING;" &
                  "INSERT INTO tablist VALUES ('PROVA', 8001, 'Listino 8') ON CONFLICT DO NOTHING;" &
                  "INSERT INTO listini VALUES ('PROVA', 8001, 'DUP_A', 12.5) ON CONFLICT DO NOTHING;" &
                  "INSERT INTO sconti (codditt, sc_clscan, sc_clascon, sc_scont1) VALUES ('PROVA', 0, 81, 10) ON CONFLICT DO NOTHING;" &
                  "INSERT INTO tabciva VALUES ('PROVA', 8, 'Esente art. 8') ON CONFLICT DO NOTHING;" &
                  "INSERT INTO codarfo VALUES ('PROVA', 'DUP_A', 2001, 'F-8A') ON CONFLICT DO NOTHING")
    End Sub

    ''' <summary> Saves a new order of the type for the account with the rows (article, quantity, price): its number </summary>
    Private Function Salvato(ByVal strTipork As String, ByVal lConto As Integer, ByVal ParamArray oRighe As Object()) As Integer
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, strTipork, lConto)
        ' Rows come in triples of article, quantity and price, as in the other test bases.
        For i As Integer = 0 To oRighe.Length - 1 Step 3
            AggiungiRiga(oEnt, CStr(oRighe(i)), CDec(oRighe(i + 1)), CDec(oRighe(i + 2)))
        Next
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        Return Numero(oEnt)
    End Function

    Private Function Riapri(ByVal strTipork As String, ByVal lNum As Integer) As CLEORGSOR
        Dim oEnt As CLEORGSOR = NuovaEntity()
        Assert.True(Apri(oEnt, strTipork, lNum))
        Return oEnt
    End Function

    ''' <summary> The first number no stored document of the type has </summary>
    Private Function Libero(ByVal strTipork As String) As Integer
        ' One above the highest stored number of the type, or 1 when there is none; the query
        ' reads testord across every company and year.
        Return CInt(Db.Valore("SELECT COALESCE(MAX(td_numord), 0) + 1 FROM testord WHERE td_tipork = '" & strTipork & "'"))
    End Function

    Private Function Conta(ByVal strSQL As String) As Long
        ' strSQL is the table followed by its WHERE clause, appended after FROM.
        Return CLng(Db.Valore("SELECT COUNT(*) FROM " & strSQL))
    End Function

    <Fact>
    Public Sub RaRConNuovoNumeroSalvaUnDocumentoInevaso()
        Dim lNum As Integer = Salvato("R", 1001, "ART1", 3, 10, "ART2", 2, 7)
        Dim strDoc As String = " WHERE mo_tipork = 'R' AND mo_numord = "
        ' Marks the original partly delivered and closed, adds row and header discounts, prices
        ' row 2 per package with 4 packages and backdates the order; the option makes the copy
        ' take today's date.
        Db.Esegui("UPDATE movord SET mo_quaeva = 1, mo_flevas = 'S', mo_scont1 = 10" & strDoc & lNum & ";" &
                  "UPDATE movord SET mo_umprz = 'S', mo_colli = 4" & strDoc & lNum & " AND mo_riga = 2;" &
                  "UPDATE testord SET td_scont1 = 5, td_datord = '2026-01-05' WHERE td_tipork = 'R' AND td_numord = " & lNum & ";" &
                  "INSERT INTO settings VALUES ('PROVA', 'BSORGSOR', 'OPZIONI', '.', 'UsaDataOdiernaSuDuplica', '1')")
        Dim oEnt As CLEORGSOR = Riapri("R", lNum)
        Dim lNuovo As Integer = Libero("R")
        Dim oCultura As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' The culture is switched only around the copy and restored in Finally, with the option
        ' deleted, so neither reaches other tests.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Try
            Assert.True(oEnt.DuplicaDoc("R", Today.Year, " ", lNuovo, 0, 0), String.Join("; ", Messaggi))
        Finally
            Globalization.CultureInfo.CurrentCulture = oCultura
            Db.Esegui("DELETE FROM settings WHERE st_chiave = 'UsaDataOdiernaSuDuplica'")
        End Try
        Assert.Equal(Today, CDate(oEnt.dttET.Rows(0)("et_datdoc")))
        ' 3 x 10 less 10% = 27.00, less the header's 5% = 25.65; priced per package: 4 x 7 x 0.9 x 0.95 = 23.94
        Assert.Equal(25.65D, CDec(oEnt.dttEC.Rows(0)("ec_valore")))
        Assert.Equal(23.94D, CDec(oEnt.dttEC.Rows(1)("ec_valore")))
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        ' The copy's two rows start undelivered (0, C) while the original's keep 1 and S, so
        ' copying left the source unchanged.
        Assert.Equal(2L, Conta("movord" & strDoc & lNuovo & " AND mo_quaeva = 0 AND mo_flevas = 'C'"))
        Assert.Equal(2L, Conta("movord" & strDoc & lNum & " AND mo_quaeva = 1 AND mo_flevas = 'S'"))
    End Sub

    <Fact>
    Public Sub RifiutiConIlLoroMessaggio()
        Dim lNum As Integer = Salvato("R", 1001, "ART1", 1, 10)
        Dim lQ As Integer = Salvato("Q", 1001, "ART1", 1, 10)
        ' Closing the Q document gives the last case its refusal.
        Db.Esegui("UPDATE testord SET td_flevas = 'S' WHERE td_tipork = 'Q' AND td_numord = " & lQ)
        ' Each case is source type, target type, account, last argument and expected text; two
        ' texts also set the number: 0 for the zero case and the source's own number for the
        ' existing one, a free number otherwise.
        Dim oCasi As Object()() = {
            New Object() {"R", "Q", 0, 0, "sono consentite solo"}, New Object() {"R", "R", 4242, 0, "conto 4242 inesistente"},
            New Object() {"R", "R", 1999, 0, "sottoconti"}, New Object() {"R", "H", 0, 2, "'Magazzino impegni' non impostato"},
            New Object() {"R", "R", 0, 0, "maggiore di 0"}, New Object() {"R", "R", 0, 0, "già esistente"},
            New Object() {"Q", "O", 0, 1, "Indicare un conto"}, New Object() {"Q", "O", 2001, 0, "diverso da 0"},
            New Object() {"Q", "R", 0, 0, "Preventivo già evaso"}}
        For Each oCaso As Object() In oCasi
            Dim oEnt As CLEORGSOR = Riapri(CStr(oCaso(0)), If(CStr(oCaso(0)) = "R", lNum, lQ))
            Dim lNuovo As Integer = If(CStr(oCaso(4)) = "maggiore di 0", 0, If(CStr(oCaso(4)) = "già esistente", lNum, Libero(CStr(oCaso(1)))))
            Assert.False(oEnt.DuplicaDoc(CStr(oCaso(1)), Today.Year, " ", lNuovo, CInt(oCaso(2)), CInt(oCaso(3))))
            Assert.Contains(CStr(oCaso(4)), Messaggi.Last)
        Next
    End Sub

    <Fact>
    Public Sub AllegatiCopiatiETolti()
        Dim lNum As Integer = Salvato("R", 1001, "ART1", 1, 10)
        Dim lNuovo As Integer = Libero("R")
        ' {0} is the document number and {1} both the attachment position and the file name digit,
        ' giving a1.pdf and a2.pdf on the source and a2.pdf already on lNuovo + 1.
        Dim strAllegato As String = "INSERT INTO allole VALUES ('PROVA', 'R', " & Today.Year & ", ' ', {0}, {1}, 'a{1}.pdf', '')"
        Db.Esegui(String.Format(strAllegato, lNum, 1) & ";" & String.Format(strAllegato, lNum, 2) & ";" & String.Format(strAllegato, lNuovo + 1, 2))
        Dim oEnt As CLEORGSOR = Riapri("R", lNum)
        oEnt.bDuplicaAllole = True
        Assert.True(oEnt.DuplicaDoc("R", Today.Year, " ", lNuovo, 0, 0))
        Assert.True(oEnt.SalvaOrdine("N"))
        ' In LIKE, _ matches one character, so both a1.pdf and a2.pdf count.
        Assert.Equal(2L, Conta("allole WHERE ao_numord = " & lNuovo & " AND ao_nomfile LIKE 'a_.pdf'"))
        ' the new number holds an attachment already: the copy fails and the new number is left with none
        oEnt = Riapri("R", lNum)
        oEnt.bDuplicaAllole = True
        Assert.False(oEnt.DuplicaDoc("R", Today.Year, " ", lNuovo + 1, 0, 0))
        ' The a2.pdf inserted earlier on that number is gone as well, while the source keeps its
        ' two.
        Assert.Equal(0L, Conta("allole WHERE ao_numord = " & lNuovo + 1))
        Assert.Equal(2L, Conta("allole WHERE ao_numord = " & lNum))
    End Sub

    <Fact>
    Public Sub TestataPortaControparteEsenzioneListinoSulleRighe()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, "R", 1001)
        Dim dtr As DataRow = AggiungiRiga(oEnt, "DUP_A", 4, 100)
        With oEnt.dttET.Rows(0)
            .Item("et_listino") = 8001
            ' The hand price 100 is replaced by the list price 12.5 once list 8001 is in the
            ' header, giving 4 x 12.5 = 50.
            Assert.Equal(12.5D, CDec(dtr("ec_prezzo")))
            Assert.Equal(50D, CDec(dtr("ec_valore")))
            .Item("et_controp") = 2
            .Item("et_codese") = 8
            Assert.Equal(2, CInt(dtr("ec_controp")))
            Assert.Equal(8, CInt(dtr("ec_codiva")))
            ' Each header field set to the unknown code 77 is refused with a message and keeps its
            ' previous value.
            For Each strCampo As String In {"et_listino", "et_controp", "et_codese"}
                Dim nPrima As Integer = CInt(.Item(strCampo))
                .Item(strCampo) = 77
                Assert.Contains(" 77 inesistente", Messaggi.Last)
                Assert.Equal(nPrima, CInt(.Item(strCampo)))
            Next
        End With
    End Sub

    <Fact>
    Public Sub RaOConAltroFornitoreRiprezzaEAzzeraProvvigioni()
        Dim lNum As Integer = Salvato("R", 1001, "DUP_A", 4, 100, "DUP_L", 1, 3)
        ' Gives the source commissions, lot 7, a list, a counterpart and a note; the extra O
        ' header for 2001 takes the next O number, which becomes lUltimo.
        Db.Esegui("UPDATE movord SET mo_provv = 5, mo_lotto = 7 WHERE mo_tipork = 'R' AND mo_numord = " & lNum & ";" &
                  "UPDATE testord SET td_listino = 8001, td_controp = 2, td_note = 'nota' WHERE td_tipork = 'R' AND td_numord = " & lNum & ";" &
                  "INSERT INTO testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto) VALUES ('PROVA', 'O', " & Today.Year & ", ' ', " & Libero("O") & ", 2001)")
        Dim lUltimo As Integer = Libero("O") - 1
        Dim oEnt As CLEORGSOR = Riapri("R", lNum)
        oEnt.bNonEreditaNoteDaICInOF = True
        Assert.True(oEnt.DuplicaDoc("O", Today.Year, " ", lUltimo + 1, 2001, 1), String.Join("; ", Messaggi))
        Assert.Equal("O", oEnt.strLastTiporkRegistroDoc)
        ' The register row is expected to hold lUltimo, the last O document for the account.
        Assert.Equal(lUltimo, CInt(oEnt.dttRegistro.Rows(0)("td_numord")))
        Assert.Equal("", CStr(oEnt.dttET.Rows(0)("et_note")))
        With oEnt.dttEC.Rows(0)
            ' list price 12.5 with the class discount 10%: 4 x 12.5 x 0.9
            Assert.Equal(12.5D, CDec(.Item("ec_prezzo")))
            Assert.Equal(10D, CDec(.Item("ec_scont1")))
            Assert.Equal(45D, CDec(.Item("ec_valore")))
            Assert.Equal(0D, CDec(.Item("ec_provv")))
            Assert.Equal(0D, CDec(.Item("ec_vprovv")))
            Assert.Equal("F-8A", CStr(.Item("xxo_codarfo")))
            Assert.Equal(2, CInt(.Item("ec_controp")))
            ' DUP_A is not lot-managed, so lot 7 is dropped here.
            Assert.Equal(0, CInt(.Item("ec_lotto")))
        End With
        ' the list has no price for the other article; its lot stays, the article being lot-managed
        Assert.Equal(0D, CDec(oEnt.dttEC.Rows(1)("ec_prezzo")))
        Assert.Equal(7, CInt(oEnt.dttEC.Rows(1)("ec_lotto")))
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
    End Sub

    <Fact>
    Public Sub DaPreventivoAImpegnoTieneIlRiferimento()
        Dim lNum As Integer = Salvato("Q", 1001, "ART1", 2, 10)
        Db.Esegui("UPDATE testord SET td_note = 'nota' WHERE td_tipork = 'Q' AND td_numord = " & lNum)
        Dim oEnt As CLEORGSOR = Riapri("Q", lNum)
        oEnt.bNonEreditaNoteDaPreventivoInIC = True
        Assert.True(oEnt.DuplicaDoc("R", Today.Year, " ", Libero("R"), 0, 0), String.Join("; ", Messaggi))
        Assert.True(oEnt.bNuovoDaPrev)
        Assert.Equal("", CStr(oEnt.dttET.Rows(0)("et_note")))
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        ' The new R document stores the quotation it came from as type plus number in td_tipoprev
        ' and td_numprev.
        Assert.Equal("Q" & lNum, CStr(Db.Valore("SELECT td_tipoprev || td_numprev FROM testord WHERE td_tipork = 'R' AND td_numord = " & Numero(oEnt))))
    End Sub

    <Fact>
    Public Sub RaHFiltriCheNonLascianoRighe()
        Dim lNum As Integer = Salvato("R", 1001, "ART1", 1, 10)
        ' The source's only row is now reserved, so the filter keeping unreserved rows leaves
        ' nothing.
        Db.Esegui("UPDATE movord SET mo_flevapre = 'S' WHERE mo_tipork = 'R' AND mo_numord = " & lNum)
        ' Each pass reopens the source and enables one filter, or for the first pass deletes the
        ' only row, so each refusal has a single cause.
        For Each strAtteso As String In {"righe da inserire", "non prenotate", "Distinta Base", "gestiti a Commessa"}
            Dim oEnt As CLEORGSOR = Riapri("R", lNum)
            oEnt.bDuplicaR2HSoloNonPrenot = strAtteso = "non prenotate"
            oEnt.bDuplicaR2HEscludiArtNoDiba = strAtteso = "Distinta Base"
            oEnt.bDuplicaR2HSoloArtGesComm = strAtteso = "gestiti a Commessa"
            If strAtteso = "righe da inserire" Then oEnt.dttEC.Rows(0).Delete()
            Assert.False(oEnt.DuplicaDoc("H", Today.Year, " ", Libero("H"), 0, 1))
            Assert.Contains(strAtteso, Messaggi.Last)
        Next
    End Sub

    <Fact>
    Public Sub RaHEsplodeLaDistintaNegliImpegni()
        Db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_coddb) VALUES ('PROVA', 'DUP_P', 'Prodotto', 'PZ', 'DUP_P') ON CONFLICT DO NOTHING;" &
                  "INSERT INTO diba VALUES ('PROVA', 'DUP_P', 'ART2', 3) ON CONFLICT DO NOTHING")
        Dim lNum As Integer = Salvato("R", 1001, "DUP_P", 2, 50, "ART1", 1, 10)
        ' Reserving row 2 makes the unreserved filter drop it, and td_magimp 1 gives the copy a
        ' commitment warehouse.
        Db.Esegui("UPDATE movord SET mo_flevapre = 'S' WHERE mo_tipork = 'R' AND mo_numord = " & lNum & " AND mo_riga = 2;" &
                  "UPDATE testord SET td_magimp = 1 WHERE td_tipork = 'R' AND td_numord = " & lNum)
        Dim oEnt As CLEORGSOR = Riapri("R", lNum)
        oEnt.bDuplicaR2HSoloNonPrenot = True
        Assert.True(oEnt.DuplicaDoc("H", Today.Year, " ", Libero("H"), 0, 1), String.Join("; ", Messaggi))
        ' the reserved row is left out; the product's component, 2 x 3, is committed for its row
        Assert.Equal("DUP_P", CStr(oEnt.dttEC.Rows.Cast(Of DataRow).Single()("ec_codart")))
        With oEnt.dttECIMP.Rows.Cast(Of DataRow).Single()
            Assert.Equal("ART2", CStr(.Item("ec_codart")))
            Assert.Equal(6D, CDec(.Item("ec_quant")))
            Assert.Equal(CInt(oEnt.dttEC.Rows(0)("ec_riga")), CInt(.Item("ec_rigaor")))
        End With
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        ' The component is stored as a movord row of type Y under the new number.
        Assert.Equal(1L, Conta("movord WHERE mo_tipork = 'Y' AND mo_codart = 'ART2' AND mo_numord = " & Numero(oEnt)))
    End Sub
End Class
