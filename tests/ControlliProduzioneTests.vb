Imports Xunit

''' <summary> The save's production checks on an opened H order </summary>
Public Class ControlliProduzioneTests
    Inherits ProduzioneBase

    Public Sub New(ByVal db As DbFixture)
        MyBase.New(db)
    End Sub

    ''' <summary>
    ''' Requires the update save (mode "U") to fail and the newest entry in Messaggi to contain the
    ''' text; messages reach Messaggi through the handler EntityTest attaches, so the last one is
    ''' the refusal's reason.
    ''' </summary>
    Private Sub Rifiutato(ByVal oEnt As CLEORGSOR, ByVal strMsg As String)
        Assert.False(oEnt.SalvaOrdine("U"))
        Assert.Contains(strMsg, Messaggi.Last)
    End Sub

    <Fact>
    Public Sub CentroZeroRifiutato()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRE", 10)
        Fase(oEnt, 1, 1, 0)
        Rifiutato(oEnt, "Codice centro pari a 0")
    End Sub

    <Fact>
    Public Sub TerzistaUnaLavorazionePerRigaSuiSuoiCentri()
        Dim oEnt As CLEORGSOR = HAperto(602, "PROD_PADRE", 10)
        ' bTerzista comes from the menu object's IsTerzista answer for 602, so every refusal below
        ' depends on how the sample data classes 602.
        oEnt.bTerzista = CType(oEnt.oCleComm, CLELBMENU).IsTerzista("PROVA", 602)
        Fase(oEnt, 1, 1, 602)
        Fase(oEnt, 1, 2, 602)
        Rifiutato(oEnt, "obbligatorio dichiarare una sola lavorazione")

        ' Dropping the second operation and its resource row leaves a single operation, so the
        ' next refusal comes from the centre check alone.
        oEnt.dttATTIVIT.Rows.RemoveAt(1)
        oEnt.dttASSRIS.Rows.RemoveAt(1)
        oEnt.dttASSRIS.Rows(0)("as_codcent") = 603
        Rifiutato(oEnt, "non appartiene al terzista")
        oEnt.dttASSRIS.Rows(0)("as_codcent") = 602
        ' Back on 602 the save passes; the joined messages explain any unexpected failure.
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))
        ' another warehouse of the same subcontractor: refused only by the warehouse coherence option
        oEnt.dttASSRIS.Rows(0)("as_codcent") = 604
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))
        oEnt.bTestCoerenzaCentriLavMagaz = True
        Rifiutato(oEnt, "diverso dal 'magazzino impegni'")
    End Sub

    <Fact>
    Public Sub InternoSuCentroDiTerzistaRifiutato()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRE", 10)
        ' Here bTerzista comes from 601, which the final save accepts as the centre, so a phase on
        ' 602 is refused as belonging to a subcontractor.
        oEnt.bTerzista = CType(oEnt.oCleComm, CLELBMENU).IsTerzista("PROVA", 601)
        Fase(oEnt, 1, 1, 602)
        Rifiutato(oEnt, "appartiene a un magazzino terzista")
        oEnt.dttASSRIS.Rows(0)("as_codcent") = 601
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))
    End Sub

    <Fact>
    Public Sub ImpegniATaglieDevonoTornareEQuantitaZeroChiesta()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRET", 10, 0)
        ' With bModTCO on, the size quantities are checked against the row: 4 + 5 = 9 is refused
        ' with the sum message, while 4 + 6 = 10 passes it and reaches the zero-quantity question.
        oEnt.bModTCO = True
        Dim dtrTC As DataRow = oEnt.dttECIMPTC.NewRow
        dtrTC("ec_riga") = Impegni(oEnt, 1)(0)("ec_riga")
        dtrTC("ec_quant01") = 4
        dtrTC("ec_quant02") = 5
        oEnt.dttECIMPTC.Rows.Add(dtrTC)
        Rifiutato(oEnt, "diversa dalla sommatoria")

        dtrTC("ec_quant02") = 6
        ' NO turns down the zero-quantity question and refuses the save; the next save finds the
        ' queue empty, gets the default YES and succeeds.
        Risposte.Enqueue("NO")
        Rifiutato(oEnt, "quantità pari a zero")
        Assert.True(oEnt.SalvaOrdine("U"), String.Join("; ", Messaggi))
    End Sub

    <Fact>
    Public Sub ImpegnoApertoSottoPadreEvasoRifiutato()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRE", 10)
        oEnt.dttEC.Rows(0)("ec_flevas") = "S"
        Rifiutato(oEnt, "deve essere evasa a saldo")
    End Sub

    <Fact>
    Public Sub LavorazioneAvviataSuRigaCancellataRifiutata()
        Dim oEnt As CLEORGSOR = HAperto(601, "PROD_PADRE", 10, 4)
        ' A started-work record in avlavp for order row 2 is expected to make that row
        ' undeletable, and the row removed at index 1 is that row.
        Db.Esegui("INSERT INTO avlavp (codditt, lce_tipork, lce_anno, lce_serie, lce_numord, lce_progr, lce_orriga, lce_codart) VALUES ('PROVA', 'H', " &
                  Today.Year & ", ' ', " & Numero(oEnt) & ", 1, 2, 'PROD_PADRE')")
        oEnt.dttEC.Rows.RemoveAt(1)
        Rifiutato(oEnt, "non possono essere cancellate")
    End Sub
End Class
