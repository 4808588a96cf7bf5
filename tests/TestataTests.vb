Imports Xunit

''' <summary> The header and row field handlers, changed on an opened order as a form changes them </summary>
Public Class TestataTests
    Inherits EntityTest

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
        ' xUnit builds a new instance for each test, so this seed runs every time, and ON CONFLICT
        ' DO NOTHING keeps repeats from failing. Contract 5001 runs a year on each side of now,
        ' 5003 expired in 2020, 5004 has no dates but a 09:00–12:00 band (its 1900-01-01 date
        ' carries only the time), and 5002 and person 5002 belong to account 1002.
        Db.Esegui("INSERT INTO organig (codditt, og_progr, og_conto, og_descont, og_descont2) VALUES" &
                  " ('PROVA', 5001, 1001, 'Anna', 'Verdi'), ('PROVA', 5002, 1002, 'Luca', '') ON CONFLICT DO NOTHING;" &
                  "INSERT INTO contrcli (codditt, cc_codice, cc_conto, cc_descr, cc_datini, cc_datfin, cc_oraini, cc_orafin) VALUES" &
                  " ('PROVA', 5001, 1001, 'Contratto annuale', now() - interval '1 year', now() + interval '1 year', NULL, NULL)," &
                  " ('PROVA', 5002, 1002, 'Contratto Bianchi', NULL, NULL, NULL, NULL)," &
                  " ('PROVA', 5003, 1001, 'Contratto scaduto', '2020-01-01', '2020-12-31', NULL, NULL)," &
                  " ('PROVA', 5004, 1001, 'Promozione mattino', NULL, NULL, '1900-01-01 09:00', '1900-01-01 12:00') ON CONFLICT DO NOTHING")
    End Sub

    ''' <summary> A stored order of account 1001 with two rows (for "H" a commitment on row 1), opened again </summary>
    Private Function OrdineAperto(ByVal strTipork As String) As CLEORGSOR
        ' The order is saved through one entity and reopened in a second, so the handlers under
        ' test run on a loaded order.
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, strTipork, 1001)
        AggiungiRiga(oEnt, "ART1", 3, 10)
        AggiungiRiga(oEnt, "ART2", 2, 5)
        If strTipork = "H" Then
            ' For H a commitment warehouse is set, and one commitment is added that is linked to
            ' order row 1, for ART2, due today.
            oEnt.dttET.Rows(0)("et_magimp") = 1
            Dim dtrImp As DataRow = oEnt.dttECIMP.NewRow
            oEnt.dttECIMP.Rows.Add(dtrImp)
            dtrImp("ec_rigaor") = 1
            dtrImp("ec_codart") = "ART2"
            dtrImp("ec_quant") = 1
            dtrImp("ec_datcons") = Today
        End If
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))
        Dim oAperto As CLEORGSOR = NuovaEntity()
        Assert.True(Apri(oAperto, strTipork, Numero(oEnt)))
        ' Messages from building and saving are dropped, so each test counts only those its own
        ' changes produce.
        Messaggi.Clear()
        Return oAperto
    End Function

    Private Function Date_(ByVal dtt As DataTable, ByVal strCampo As String) As Date()
        ' CDate needs every row to hold a date in strCampo; the values come back in row order.
        Return dtt.Rows.Cast(Of DataRow).Select(Function(r) CDate(r(strCampo))).ToArray
    End Function

    <Fact>
    Public Sub DatconsSiPortataSuTutteLeRighe()
        Dim oEnt As CLEORGSOR = OrdineAperto("R")
        ' No answer is queued, yet both rows take the new date as with a YES, and exactly one
        ' message is produced.
        oEnt.dttET.Rows(0)("et_datcons") = Today.AddDays(7)
        Assert.Single(Messaggi)
        Assert.Equal({Today.AddDays(7), Today.AddDays(7)}, Date_(oEnt.dttEC, "ec_datcons"))
    End Sub

    <Fact>
    Public Sub DatconsNoLasciaLeRighe()
        Dim oEnt As CLEORGSOR = OrdineAperto("R")
        Risposte.Enqueue("NO")
        ' After NO only the header keeps the new date; both rows keep today's.
        oEnt.dttET.Rows(0)("et_datcons") = Today.AddDays(7)
        Assert.Equal(Today.AddDays(7), CDate(oEnt.dttET.Rows(0)("et_datcons")))
        Assert.Equal({Today, Today}, Date_(oEnt.dttEC, "ec_datcons"))

        ' only the values given are pushed
        oEnt.CambioDatiTestataInGriglia(2, 0, 0, 0, 0, 0, "", "", "")
        Assert.Equal(2, CInt(oEnt.dttEC.Rows(1)("ec_magaz")))
        Assert.Equal(0, CInt(oEnt.dttEC.Rows(1)("ec_magaz2")))
        Assert.Equal({Today, Today}, Date_(oEnt.dttEC, "ec_datcons"))
    End Sub

    <Fact>
    Public Sub DatconsOrdineHAncheSugliImpegni()
        Dim oEnt As CLEORGSOR = OrdineAperto("H")
        Assert.Equal(1, oEnt.dttECIMP.Rows.Count)
        oEnt.dttET.Rows(0)("et_datcons") = Today.AddDays(3)
        ' For H the question names the production order, and the date reaches the commitment in
        ' dttECIMP as well as both rows.
        Assert.Contains("ordine di produzione", Messaggi.Single)
        Assert.Equal({Today.AddDays(3), Today.AddDays(3)}, Date_(oEnt.dttEC, "ec_datcons"))
        Assert.Equal({Today.AddDays(3)}, Date_(oEnt.dttECIMP, "ec_datcons"))
    End Sub

    <Fact>
    Public Sub SerieTroppoLungaTagliata()
        Dim oEnt As CLEORGSOR = OrdineAperto("R")
        oEnt.dttET.Rows(0)("et_alfpar") = "ABCDE"
        Assert.Equal("ABC", CStr(oEnt.dttET.Rows(0)("et_alfpar")))
        Assert.Contains("3", Messaggi.Single)
        ' the rows' series are cut silently
        oEnt.dttEC.Rows(0)("ec_oaserie") = "WXYZ"
        oEnt.dttEC.Rows(0)("ec_oqserie") = "AB"
        ' The row series are cut to three characters without a message, so WXYZ becomes WXY, AB is
        ' left as it is, and the count stays at one.
        Assert.Equal("WXY", CStr(oEnt.dttEC.Rows(0)("ec_oaserie")))
        Assert.Equal("AB", CStr(oEnt.dttEC.Rows(0)("ec_oqserie")))
        Assert.Single(Messaggi)
    End Sub

    <Fact>
    Public Sub PersonaDellOrganigramma()
        Dim oEnt As CLEORGSOR = OrdineAperto("R")
        Dim dtrTesta As DataRow = oEnt.dttET.Rows(0)
        ' 4999 does not exist and 5002 belongs to account 1002, so each is refused with a message
        ' and reset to 0.
        dtrTesta("et_organig") = 4999
        Assert.Contains("non esiste", Messaggi.Last)
        Assert.Equal(0, CInt(dtrTesta("et_organig")))
        dtrTesta("et_organig") = 5002
        Assert.Contains("altra azienda", Messaggi.Last)
        Assert.Equal(0, CInt(dtrTesta("et_organig")))
        ' 5001 is accepted and xx_organig joins og_descont and og_descont2 with a space.
        ' Acceptance adds no message, hence the total of two.
        dtrTesta("et_organig") = 5001
        Assert.Equal(5001, CInt(dtrTesta("et_organig")))
        Assert.Equal("Anna Verdi", CStr(dtrTesta("xx_organig")))
        Assert.Equal(2, Messaggi.Count)
    End Sub

    <Fact>
    Public Sub ContrattoVerificato()
        Dim oEnt As CLEORGSOR = OrdineAperto("R")
        Dim dtrTesta As DataRow = oEnt.dttET.Rows(0)
        dtrTesta("et_codtes2") = 5001
        Assert.Equal("Contratto annuale", CStr(dtrTesta("xx_codtes2")))
        Assert.Empty(Messaggi)

        ' Another account's contract, the expired 5003 and the missing 5999 each add a message,
        ' but unlike et_organig the field keeps the last valid 5001 and its description.
        dtrTesta("et_codtes2") = 5002
        Assert.Contains("altro cliente", Messaggi.Last)
        dtrTesta("et_codtes2") = 5003
        Assert.Contains("non è valido", Messaggi.Last)
        dtrTesta("et_codtes2") = 5999
        Assert.Contains("inesistente", Messaggi.Last)
        Assert.Equal(5001, CInt(dtrTesta("et_codtes2")))
        Assert.Equal("Contratto annuale", CStr(dtrTesta("xx_codtes2")))

        dtrTesta("et_codtes2") = 0
        Assert.Equal("", CStr(dtrTesta("xx_codtes2")))
    End Sub

    <Fact>
    Public Sub DataPromoNoTieneLaDataESaltaUnCaricamento()
        Dim oEnt As CLEORGSOR = OrdineAperto("R")
        ' With bModCCC true the promotion date is handled; the queued NO empties et_datpromo and
        ' leaves dttContrattiCliente unloaded.
        oEnt.bModCCC = True
        Risposte.Enqueue("NO")
        oEnt.dttET.Rows(0)("et_datpromo") = Today
        Assert.True(IsDBNull(oEnt.dttET.Rows(0)("et_datpromo")))
        Assert.Null(oEnt.dttContrattiCliente)

        ' the next change reloads: the account's contracts valid that day; with a time, only the promotions of that band
        oEnt.dttET.Rows(0)("et_datpromo") = Today
        ' 5001 is in force today and 5004 has no dates, while 5002 belongs to another account and
        ' 5003 has expired.
        Assert.Equal({5001, 5004}, oEnt.dttContrattiCliente.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("cc_codice"))))
        ' 15:00 falls outside 5004's band; 5001 has no band and stays.
        oEnt.dttET.Rows(0)("et_orpromo") = Today.AddHours(15)
        Assert.Equal({5001}, oEnt.dttContrattiCliente.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("cc_codice"))))
        Assert.Equal(3, Messaggi.Count)
    End Sub

    <Fact>
    Public Sub ArticoloCambiatoPortaLaSuaDescrizione()
        Dim oEnt As CLEORGSOR = OrdineAperto("R")
        oEnt.dttEC.Rows(0)("ec_codart") = "ART2"
        Assert.Equal("Articolo due", CStr(oEnt.dttEC.Rows(0)("ec_descr")))
    End Sub

    <Fact>
    Public Sub ValoreTroppoLungoRifiutatoENonSalvato()
        Dim oEnt As CLEORGSOR = OrdineAperto("R")
        ' A row value over the limit is refused instead of cut, the field is left empty, and the
        ' order still saves.
        oEnt.dttEC.Rows(0)("ec_serieor") = "ABCDE"
        Assert.Contains("troppo lungo", Messaggi.Single)
        Assert.Equal("", CStr(oEnt.dttEC.Rows(0)("ec_serieor")))
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))
    End Sub

    <Fact>
    Public Sub OrdineRiapertoHaLeDescrizioniDeiContrattiEDellaPersona()
        Dim oEnt As CLEORGSOR = NuovaEntity()
        NuovoOrdine(oEnt, "R", 1001)
        ' et_codtes2 is left unset, so after reopening only its description is expected to be
        ' empty.
        oEnt.dttET.Rows(0)("et_codtes") = 5001
        oEnt.dttET.Rows(0)("et_codtes6") = 5004
        oEnt.dttET.Rows(0)("et_organig") = 5001
        AggiungiRiga(oEnt, "ART1", 1, 10)
        Assert.True(oEnt.SalvaOrdine("N"), String.Join("; ", Messaggi))

        Assert.True(Apri(oEnt, "R", Numero(oEnt)))
        With oEnt.dttET.Rows(0)
            Assert.Equal({"Contratto annuale", "", "Promozione mattino", "Anna Verdi"}, {CStr(.Item("xx_codtes")), CStr(.Item("xx_codtes2")), CStr(.Item("xx_codtes6")), CStr(.Item("xx_organig"))})
        End With
    End Sub
End Class
