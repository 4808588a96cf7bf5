''' <summary> Base business entity of a document: its state, options and flow </summary>
Public Class CLEMGDOCU

    Public Event RemoteEvent(ByVal sender As Object, ByVal e As NTSEventArgs)

    Public oApp As CLE__APP
    Public oCleComm As Object
    Public ocldBase As Object
    Public CustomClass As Object
    Public dsShared As DataSet
    Public dsTabcove As DataSet
    Public dsTabmaga As DataSet
    Public dttET As DataTable
    Public dttEC As DataTable
    Public dttECIMP As DataTable
    Public dttECTC As DataTable
    Public dttECIMPTC As DataTable
    Public dttATTIVIT As DataTable
    Public dttASSRIS As DataTable
    Public dttArti As DataTable
    Public dttAccconf As DataTable
    Public dttPecx As DataTable
    Public strDittaCorrente As String = ""
    Public strProgName As String = ""
    Public strNomeDal As String = "BD__BASE"
    Public strProgChiamante As String = ""
    Public strNetProDB As String = ""
    Public strContrFidoInsolinInsOrd As String = ""
    Public strTestSottoCosto As String = ""
    Public strTestSottoCostoModifica As String = ""
    Public strTestSottoCostoQuando As String = ""
    Public strTestSottoCostoTipo As String = ""
    Public strTestSottoCostoZero As String = ""
    Public strTestSottoPWD As String = ""
    Public strDataInibisciArticoliDiversi As String = ""
    Public strNomeCampoArtico As String = ""
    Public strSoloConfermate As String = ""
    Public strInDuplicadocTiporkOrig As String = ""
    Public lDiffDatcons As Integer = 0
    Public lConclpriv As Integer = 0
    Public lModuliDittaDitt As Integer = 0
    Public lModuliSupDittaDitt As Integer = 0
    Public nClscan As Integer = 0
    Public nDatiniCompMese As Integer = 0
    Public nInibisciTipiArticoliDiversi As Integer = 0
    Public nInibisciTipiArticoliDiversiTrannePagContanti As Integer = 0
    Public nSetStatoRigaOrdlist As Integer = 0
    Public nControllaConcorrenzaOggetti As Integer = 0
    Public nContropDefaultOfferte As Integer = 0
    Public nCountLog As Integer = 0
    Public dRapportoQta As Decimal = 0
    Public dTestSottoCostoRicaricoMinimo As Decimal = 0
    Public fSelContoDiv As Boolean = False
    Public fRicalcPrez As Boolean = False
    Public fRicalcScon As Boolean = False
    Public fRicalcProv As Boolean = False
    Public bNew As Boolean = False
    Public bCancellaScarichi As Boolean = False
    Public bCambioFlevas As Boolean = False
    Public bCambioQuantita As Boolean = False
    Public bCambioCommessa As Boolean = False
    Public BORDINI As Boolean = False
    Public bPrelistIvato As Boolean = False
    Public bModTCO As Boolean = False
    Public bHasChangesET As Boolean = False
    Public bInDuplicadoc As Boolean = False
    Public bDuplicaR2HEreditaRifImpCli As Boolean = False
    Public bDuplicaR2HRagSocSuRiferim As Boolean = False
    Public bDuplicaR2HSoloNonPrenot As Boolean = False
    Public bDuplicaR2HEscludiArtNoDiba As Boolean = False
    Public bDuplicaR2HSoloArtGesComm As Boolean = False
    Public bRiportaCommDaTestataDupl As Boolean = False
    Public bDuplicaAllole As Boolean = False
    Public bGenNumCommecaAutR As Boolean = False
    Public bGenNumCommecaAutR_AllaFine As Boolean = False
    Public bDocEmesso As Boolean = False
    Public bTerzista As Boolean = False
    Public bBD_CodArfo As Boolean = False
    Public bProgrCambiato As Boolean = False
    Public bDocRetail As Boolean = False
    Public bNetProOrdLock As Boolean = False
    Public bModCCC As Boolean = False
    Public bNoCambioDataContratto As Boolean = False
    Public bModuloRA As Boolean = False
    Public bInSalvaOrdine As Boolean = False
    Public bDocumentLockNoSave As Boolean = False
    Public bModPM As Boolean = False
    Public bNuovoDaImportExport As Boolean = False
    Public bGestAlert As Boolean = False
    Public bInNuovoDocSilent As Boolean = False
    Public bInApriDocSilent As Boolean = False
    Public bInUnload As Boolean = False
    Public bDisabilitaCheckAnnoData As Boolean = False
    Public bInCreaDocDaGnor As Boolean = False
    Public bSegnalaCreazOrdiniCliFornBloccati As Boolean = False
    Public bDisabilitaCheckCommesse As Boolean = False
    Public bTestSottoCostoOscuraCosto As Boolean = False
    Public bProponiQtaDaAss As Boolean = False
    Public bDisabilitaCheckDateAnteriori As Boolean = False
    Public bTestCoerenzaCentriLavMagaz As Boolean = False
    Public bNoCheckFidoSuPrev As Boolean = False
    Public bEraBloccato As Boolean = False
    Public bRilevaBloccoDaAnagra As Boolean = False
    Public bInImportRigheOff As Boolean = False
    Public bInImportRigheOrd As Boolean = False
    Public bNonRiportareDatiTestOA As Boolean = False
    Public bModuloCRM As Boolean = False
    Public bIsCRMUser As Boolean = False
    ''' <summary> The commercial conditions (prices, discounts) are applied to the rows: read by SettaCondCommerciali </summary>
    Public bUsaSettaCondCommerciali As Boolean = True
    ''' <summary> Total of the document, computed by CalcolaTotali </summary>
    Public dTotDoc As Decimal = 0
    ''' <summary> The document as it was opened, for RipristinaDocumento </summary>
    Protected dsOriginale As DataSet
    ''' <summary> Locks held by this entity: type, year, series, number, version </summary>
    Protected oLocks As New List(Of Object())
    ''' <summary> "TABLE.COLUMN;" of the last edit that changed nothing, so its after-update is skipped </summary>
    Private strPrevCelValue As String = ""
    ''' <summary> The customer's contracts and promotions valid at the promotion date and time: loaded by CaricaContrattiCliente </summary>
    Public dttContrattiCliente As DataTable

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As NS__Script.INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        oApp = App
        oCleComm = oCleLbmenu
        strDittaCorrente = App.Ditta
        Select Case strNomeDal
            Case "BDORGSOR" : ocldBase = New CLDORGSOR
            Case Else : ocldBase = New CLD__BASE
        End Select
        CType(ocldBase, CLD__BASE).Init(oApp)
        Return True
    End Function

    Public Overridable Function InitExt() As Boolean
        Dim oCld As CLD__BASE = CType(ocldBase, CLD__BASE)
        Dim dttDitta As New DataTable
        dsTabmaga = New DataSet
        dsTabcove = New DataSet
        dsTabmaga.Tables.Add("TABMAGA")
        dsTabcove.Tables.Add("TABCOVE")
        oCld.OpenRecordset("SELECT * FROM tabmaga WHERE codditt = @p0", dsTabmaga.Tables("TABMAGA"), strDittaCorrente)
        ' xx_flci: the counterpart's account is kept in analytic accounting; xx_accperi: that account's accrual kind
        oCld.OpenRecordset("SELECT t.*, CASE WHEN a.ac_conto IS NULL THEN ' ' ELSE 'S' END AS xx_flci, COALESCE(a.ac_accperi, ' ') AS xx_accperi" &
                           " FROM tabcove t LEFT JOIN anagca a ON a.codditt = t.codditt AND a.ac_conto = t.tb_concove WHERE t.codditt = @p0", dsTabcove.Tables("TABCOVE"), strDittaCorrente)
        oCld.OpenRecordset("SELECT * FROM pecx WHERE codditt = @p0", dttPecx, strDittaCorrente)
        oCld.OpenRecordset("SELECT * FROM tabditt WHERE codditt = @p0", dttDitta, strDittaCorrente)
        If dttDitta.Rows.Count > 0 Then
            lModuliDittaDitt = NTSCInt(dttDitta.Rows(0)("dt_moduli"))
            lModuliSupDittaDitt = NTSCInt(dttDitta.Rows(0)("dt_modulisup"))
        End If
        Return True
    End Function

    Public Overridable Function CorpoBeforeUpdate(ByVal nRow As Integer) As Boolean
        ' a row whose manual close is blocked is refused
        If BloccaEvasione(dttEC.Rows(nRow)) Then Return False
        Return True
    End Function

    Public Overridable Function CorpoAfterUpdate(ByVal nRow As Integer) As Boolean
        Return True
    End Function

    Public Overridable Function CheckAssegnazione(ByVal dtrTmp As DataRow) As Boolean
        Return True
    End Function

    Public Overridable Function BloccaEvasione(ByVal dtrTmp As DataRow) As Boolean
        Return False
    End Function

    Public Overridable Function RipristinaDocumento() As Boolean
        ' the document goes back to its state when it was opened
        For Each dtt As DataTable In dsShared.Tables
            dtt.Clear()
            dtt.Merge(dsOriginale.Tables(dtt.TableName))
        Next
        dsShared.AcceptChanges()
        Return True
    End Function

    Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
        RaiseEvent RemoteEvent(Me, e)
    End Sub

    Public Overridable Sub AggImpegniDatcons(ByVal lDiffDatcons As Integer, ByVal dtr As DataRow)
        Try
            ' the commitments of the row (ec_rigaor) move their delivery date by the same days as the row
            For Each dtrImp As DataRow In dttECIMP.Select("ec_rigaor = " & NTSCInt(dtr("ec_riga")).ToString)
                If Not IsDBNull(dtrImp("ec_datcons")) Then dtrImp("ec_datcons") = NTSCDate(dtrImp("ec_datcons")).AddDays(lDiffDatcons)
            Next
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' The series cut to the longest one the documents allow, the stored length of the series (td_serie);
    ''' with bAvvisa the cut is reported
    ''' </summary>
    Public Overridable Function TestSerieMaxLen(ByVal strSerie As String, Optional ByVal bAvvisa As Boolean = True) As String
        Dim nMaxLen As Integer = 0
        Try
            nMaxLen = NTSCInt(CType(ocldBase, CLD__BASE).ExecuteScalar("SELECT character_maximum_length FROM information_schema.columns WHERE table_schema = current_schema() AND table_name = @p0 AND column_name = @p1", "testord", "td_serie"))
            If strSerie.Length <= nMaxLen Then Return strSerie

            If bAvvisa Then ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134186410000000001, "La serie può essere lunga al massimo |" & nMaxLen.ToString & "| caratteri: viene ridotta a '|" & strSerie.Substring(0, nMaxLen) & "|'")))
            Return strSerie.Substring(0, nMaxLen)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            Return strSerie
        End Try
    End Function

    Public Overridable Sub VerificaUsoSettaCondCommerciali()
        ' The commercial conditions are applied to the rows unless the company's options turn them off
        bUsaSettaCondCommerciali = CBool(CType(ocldBase, CLD__BASE).GetSettingBusDitt(strDittaCorrente, "BSORGSOR", "OPZIONI", ".", "UsaSettaCondCommerciali", "-1", " ", "-1"))
    End Sub

    Public Overridable Sub DocumentLockRemove()
        ' the locks this entity holds: the open document and the documents it imported from
        For Each oLock As Object() In oLocks
            CType(ocldBase, CLDORGSOR).RemoveDocumentLock(strDittaCorrente, oLock(0), oLock(1), oLock(2), oLock(3), oLock(4), oApp.User.Nome)
        Next
        oLocks.Clear()
    End Sub

    Public Overridable Sub CambiaNumdoc(ByRef ds As DataSet, ByVal lNumdoc As Integer, Optional ByVal strSerie As String = Nothing, Optional ByVal nAnno As Integer = 0, Optional ByVal bArg5 As Boolean = True)
        ' the document's number (and series/year when given) on the header and on every part of the document
        Dim strSuffissi As String() = {"numord", "serie", "anno"}
        Dim oValori As Object() = {lNumdoc, strSerie, nAnno}
        For Each dtt As DataTable In ds.Tables
            For i As Integer = 0 To 2
                If i = 1 And strSerie Is Nothing Then Continue For
                If i = 2 And nAnno = 0 Then Continue For
                For Each dtc As DataColumn In dtt.Columns
                    Dim strNome As String = dtc.ColumnName.ToLower
                    If strNome = If(i = 0, "et_numdoc", "et_" & strSuffissi(i)) OrElse (strNome.Length = 3 + strSuffissi(i).Length AndAlso strNome.EndsWith("_" & strSuffissi(i)) AndAlso Not strNome.StartsWith("et_")) Then
                        For Each dtr As DataRow In dtt.Rows
                            dtr(dtc) = oValori(i)
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' A zero counterpart is accepted and leaves the rows theirs. An unknown one brings a message and
    ''' puts back the current value; a known one goes to every row.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_controp(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_controp = False

        Try
            Dim nControp As Integer = NTSCInt(e.ProposedValue)
            If nControp = 0 Then Return True

            If dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & nControp.ToString).Length = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418540130000000, "Contropartita |" & nControp.ToString & "| inesistente")))
                e.ProposedValue = e.Row.Item("et_controp")
                Exit Function
            End If

            For Each dtrRiga As DataRow In dttEC.Select()
                dtrRiga.Item("ec_controp") = nControp
            Next
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' The exemption code is a VAT code. Zero (no exemption) is accepted and leaves the rows their VAT
    ''' codes. An unknown code brings a message and puts back the current value; a known one becomes the
    ''' VAT code of every row.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_codese(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_codese = False

        Try
            Dim nCodese As Integer = NTSCInt(e.ProposedValue)
            Dim strDescr As String = ""
            If nCodese = 0 Then Return True

            If Not CType(ocldBase, CLD__BASE).ValCodiceDb(nCodese.ToString, strDittaCorrente, "TABCIVA", "N", strDescr) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418540730073104, "Codice esenzione |" & nCodese.ToString & "| inesistente")))
                e.ProposedValue = e.Row.Item("et_codese")
                Exit Function
            End If

            For Each dtrRiga As DataRow In dttEC.Select()
                dtrRiga.Item("ec_codiva") = nCodese
            Next
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Zero (no price list) is accepted and leaves the prices. An unknown list brings a message and puts
    ''' back the current value. With a known one, each row whose article the list prices takes that price
    ''' (also as list price) and its values are computed again; the other rows keep theirs.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_listino(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_listino = False

        Try
            Dim oCld As CLD__BASE = CType(ocldBase, CLD__BASE)
            Dim nListino As Integer = NTSCInt(e.ProposedValue)
            Dim strDescr As String = ""
            Dim dPrezzo As Decimal = 0
            If nListino = 0 Then Return True

            If Not oCld.ValCodiceDb(nListino.ToString, strDittaCorrente, "TABLIST", "N", strDescr) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134418541330146192, "Listino |" & nListino.ToString & "| inesistente")))
                e.ProposedValue = e.Row.Item("et_listino")
                Exit Function
            End If

            For Each dtrRiga As DataRow In dttEC.Select()
                If oCld.GetPrezzoListino(strDittaCorrente, nListino, NTSCStr(dtrRiga.Item("ec_codart")), dPrezzo) Then
                    dtrRiga.Item("ec_prelist") = dPrezzo
                    dtrRiga.Item("ec_prezzo") = dPrezzo
                    SettaValoriRiga(dtrRiga)
                End If
            Next
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Sub GetMemDttArti(ByVal strCodart As String)
        CType(ocldBase, CLD__BASE).ValCodiceDb(strCodart, strDittaCorrente, "ARTICO", "S", "", dttArti)
    End Sub

    ''' <summary>
    ''' Applies again to the row the commercial conditions that came from the old account, unless the
    ''' company turned them off (bUsaSettaCondCommerciali). The price (bChangedConto1) is the one of the
    ''' header's price list, 0 when the list lacks the article; the discounts (bChangedConto2) are the
    ''' ones of the customer's discount class nClscan on the article's class nClascon, none when there
    ''' are none; the commissions (bChangedConto3) are dropped.
    ''' </summary>
    Public Overridable Sub SettaCondCommerciali(ByVal bChangedConto1 As Boolean, ByVal bChangedConto2 As Boolean, ByVal bChangedConto3 As Boolean, ByVal dtrRiga As DataRow, ByVal nClascon As Integer, ByVal nClscan As Integer, ByVal bArg7 As Boolean)
        Dim oCld As CLD__BASE = CType(ocldBase, CLD__BASE)
        Dim dttSconti As New DataTable
        Dim dPrezzo As Decimal = 0

        Try
            If Not bUsaSettaCondCommerciali Then Exit Sub

            If bChangedConto1 Then
                oCld.GetPrezzoListino(strDittaCorrente, NTSCInt(dttET.Rows(0).Item("et_listino")), NTSCStr(dtrRiga.Item("ec_codart")), dPrezzo)
                dtrRiga.Item("ec_prelist") = dPrezzo
                dtrRiga.Item("ec_prezzo") = dPrezzo
            End If

            If bChangedConto2 Then
                oCld.GetScontiClassi(strDittaCorrente, nClscan, nClascon, dttSconti)
                For i As Integer = 1 To 6
                    dtrRiga.Item("ec_scont" & i.ToString) = If(dttSconti.Rows.Count = 0, 0D, NTSCDec(dttSconti.Rows(0).Item("sc_scont" & i.ToString)))
                Next
            End If

            If bChangedConto3 Then
                dtrRiga.Item("ec_provv") = 0
                dtrRiga.Item("ec_provv2") = 0
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Sub

    ''' <summary> Only rows of lot-managed articles (xxo_geslotti "S") keep a lot; the others' is cleared </summary>
    Public Overridable Sub CalcolaLottox(ByVal dtrRiga As DataRow)
        Try
            If NTSCStr(dtrRiga.Item("xxo_geslotti")) <> "S" Then dtrRiga.Item("ec_lotto") = 0
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the commitments (CORPOIMP, type Y) of production row dtrRiga from the bill of materials of
    ''' strCodart, replacing those the row had: one per component, its quantity per unit times dQuant,
    ''' with the row's job, cost centre, family and delivery date.
    ''' </summary>
    Public Overridable Sub ScriviRigheDaDiba(ByVal dtrRiga As DataRow, ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal lConto As Integer, ByVal lCommeca As Integer, ByVal strSubcommeca As String, ByVal nCodcena As Integer, ByVal dtDatcons As Date, ByVal strCodcfam As String, ByVal nPerqta As Integer, ByVal strUmprz As String, ByVal strUnmis As String, ByVal strUmp As String, ByVal dColli As Decimal, ByVal bArg16 As Boolean)
        Dim dtrImp As DataRow = Nothing
        Try
            ' the save writes the document whole, so the rows replaced are just taken away
            For Each dtrImp In dttECIMP.Select("ec_rigaor = " & NTSCInt(dtrRiga("ec_riga")).ToString)
                For Each dtrTC As DataRow In dttECIMPTC.Select("ec_riga = " & NTSCInt(dtrImp("ec_riga")).ToString)
                    dttECIMPTC.Rows.Remove(dtrTC)
                Next
                dttECIMP.Rows.Remove(dtrImp)
            Next

            For Each dtrDiba As DataRow In LeggiDiba(strCodart).Rows
                ' the new row gets the key and its number (type Y) when created, its unit and the rest from its article
                dtrImp = dttECIMP.NewRow
                dttECIMP.Rows.Add(dtrImp)
                dtrImp("ec_rigaor") = dtrRiga("ec_riga")
                dtrImp("ec_codart") = dtrDiba("db_codcomp")
                AfterColUpdate_CORPO_ec_codart(dttECIMP, New DataColumnChangeEventArgs(dtrImp, dttECIMP.Columns("ec_codart"), dtrDiba("db_codcomp")))
                dtrImp("ec_magaz") = dttET.Rows(0)("et_magimp")
                dtrImp("ec_quant") = ArrDbl(NTSCDec(dtrDiba("db_quant")) * dQuant, oApp.NDecQta)
                dtrImp("ec_commeca") = lCommeca
                dtrImp("ec_subcommeca") = strSubcommeca
                dtrImp("ec_codcena") = nCodcena
                dtrImp("ec_codcfam") = strCodcfam
                dtrImp("ec_datcons") = dtDatcons
            Next
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Brings the production of row dtrRiga in step with its quantity: every activity of the row plans it
    ''' (at_qtapr) and the commitments of its bill-of-materials components are their quantity per unit times it.
    ''' </summary>
    Public Overridable Sub ValorizzaProduzione(ByVal dtrRiga As DataRow)
        Dim dQuant As Decimal = 0
        Dim strRiga As String = ""
        Try
            dQuant = NTSCDec(dtrRiga("ec_quant"))
            strRiga = NTSCInt(dtrRiga("ec_riga")).ToString
            For Each dtrAttiv As DataRow In dttATTIVIT.Select("at_riga = " & strRiga)
                dtrAttiv("at_qtapr") = dQuant
            Next
            For Each dtrDiba As DataRow In LeggiDiba(NTSCStr(dtrRiga("ec_codart"))).Rows
                For Each dtrImp As DataRow In dttECIMP.Select("ec_rigaor = " & strRiga & " AND ec_codart = " & CStrSQL(dtrDiba("db_codcomp")))
                    dtrImp("ec_quant") = ArrDbl(NTSCDec(dtrDiba("db_quant")) * dQuant, oApp.NDecQta)
                Next
            Next
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary> The components (db_codcomp) of the bill of materials of article strCodart, with their quantity per unit (db_quant) </summary>
    Protected Function LeggiDiba(ByVal strCodart As String) As DataTable
        Dim dttDiba As New DataTable
        CType(ocldBase, CLD__BASE).OpenRecordset("SELECT diba.db_codcomp, diba.db_quant FROM artico INNER JOIN diba ON diba.codditt = artico.codditt AND diba.db_coddb = artico.ar_coddb" &
            " WHERE artico.codditt = @p0 AND artico.ar_codart = @p1 ORDER BY diba.db_codcomp", dttDiba, strDittaCorrente, strCodart)
        Return dttDiba
    End Function

    Public Overridable Function LegNuma(ByVal strTipork As String, ByVal strSerie As String, ByVal nAnno As Integer) As Integer
        ' the next number of the register of the type, series and year
        Return CType(ocldBase, CLDORGSOR).GetUltimoNumero(strDittaCorrente, strTipork, strSerie, nAnno) + 1
    End Function

    ''' <summary>
    ''' The row's values as ScriviRigaOrd computes them: price times quantity (packages when the price is
    ''' per package, ec_umprz "S") over ec_perqta, less the row's percent discounts and its value
    ''' discount, rounded; less the header and payment discounts, rounded again. The currency value only
    ''' for a foreign-currency header; the commission amounts leave the payment discount out.
    ''' </summary>
    Public Overridable Sub SettaValoriRiga(ByVal dtrRiga As DataRow)
        Dim oCld As CLD__BASE = CType(ocldBase, CLD__BASE)
        Dim dtrTesta As DataRow = dttET.Rows(0)

        Try
            Dim dQuant As Decimal = NTSCDec(dtrRiga.Item(If(NTSCStr(dtrRiga.Item("ec_umprz")) = "S", "ec_colli", "ec_quant")))
            Dim dScontiRiga As Decimal = 1
            For Each strSconto As String In {"ec_scont1", "ec_scont2", "ec_scont3", "ec_scont4", "ec_scont5", "ec_scont6", "ec_scontp"}
                dScontiRiga = dScontiRiga * (100 - NTSCDec(dtrRiga.Item(strSconto))) / 100
            Next
            Dim dScontiTesta As Decimal = (100 - NTSCDec(dtrTesta.Item("et_scont1"))) / 100 * (100 - NTSCDec(dtrTesta.Item("et_scont2"))) / 100 * (100 - NTSCDec(dtrTesta.Item("et_scopag"))) / 100
            Dim Valore As Func(Of Decimal, Integer, Decimal) = Function(dPrezzo, nDecimali) ArrDbl(ArrDbl(dPrezzo * dQuant / NTSCDec(dtrRiga.Item("ec_perqta")) * dScontiRiga - NTSCDec(dtrRiga.Item("ec_scontv")), nDecimali) * dScontiTesta, nDecimali)
            Dim nDec As Integer = oCld.TrovaNdec(0)
            Dim nValuta As Integer = NTSCInt(dtrTesta.Item("et_valuta"))
            Dim dValore As Decimal = Valore(NTSCDec(dtrRiga.Item("ec_prezzo")), nDec)

            dtrRiga.Item("ec_valore") = dValore
            dtrRiga.Item("ec_valoremm") = dValore
            dtrRiga.Item("ec_valorev") = If(nValuta = 0, 0D, Valore(NTSCDec(dtrRiga.Item("ec_prezvalc")), oCld.TrovaNdec(nValuta)))
            dtrRiga.Item("ec_vprovv") = ArrDbl(dValore * NTSCDec(dtrRiga.Item("ec_provv")) / 100 * 100 / (100 - NTSCDec(dtrTesta.Item("et_scopag"))), nDec)
            dtrRiga.Item("ec_vprovv2") = ArrDbl(dValore * NTSCDec(dtrRiga.Item("ec_provv2")) / 100 * 100 / (100 - NTSCDec(dtrTesta.Item("et_scopag"))), nDec)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the header values given (codes other than 0, texts not empty) to every row, and for "H"
    ''' orders to the rows of the production commitments too. The rows' own column handlers run.
    ''' </summary>
    Public Overridable Sub CambioDatiTestataInGriglia(ByVal nMagaz As Integer, ByVal nMagaz2 As Integer, ByVal nControp As Integer, ByVal nCodiva As Integer, ByVal nCodcena As Integer, ByVal lCommeca As Integer, ByVal strSubcommeca As String, ByVal strDatcons As String, ByVal strCodcfam As String)
        Dim dttRighe As New List(Of DataTable)
        Try
            dttRighe.Add(dttEC)
            If dttET.Rows(0).Item("et_tipork").ToString = "H" Then dttRighe.Add(dttECIMP)

            For Each dtt As DataTable In dttRighe
                For Each dtr As DataRow In dtt.Rows
                    If dtr.RowState = DataRowState.Deleted Then Continue For
                    Dim bRigaConfermata As Boolean = dtr.RowState = DataRowState.Unchanged
                    If nMagaz <> 0 Then dtr.Item("ec_magaz") = nMagaz
                    If nMagaz2 <> 0 Then dtr.Item("ec_magaz2") = nMagaz2
                    If nControp <> 0 Then dtr.Item("ec_controp") = nControp
                    If nCodiva <> 0 Then dtr.Item("ec_codiva") = nCodiva
                    If nCodcena <> 0 Then dtr.Item("ec_codcena") = nCodcena
                    If lCommeca <> 0 Then dtr.Item("ec_commeca") = lCommeca
                    If strSubcommeca <> "" Then dtr.Item("ec_subcommeca") = strSubcommeca
                    If strDatcons <> "" Then dtr.Item("ec_datcons") = NTSCDate(strDatcons)
                    If strCodcfam <> "" Then dtr.Item("ec_codcfam") = strCodcfam
                    ' a committed row takes the pushed date as its own, as the commitments already have it:
                    ' committing the row again does not shift them a second time
                    If bRigaConfermata And strDatcons <> "" Then dtr.AcceptChanges()
                Next
            Next

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Sub

    ''' <summary>
    ''' Checks contract nCodice for the header column strCampo: it must exist, belong to the document's
    ''' account and be valid at the document date. An accepted code (or 0) sets the description column
    ''' strCampoDescr; a refused one is reported. Returns the value to keep: the code when accepted,
    ''' the column's current value otherwise.
    ''' </summary>
    Public Overridable Function ValidaContratto(ByVal dtrTesta As DataRow, ByVal nCodice As Integer, ByVal strCampo As String, ByVal strCampoDescr As String) As Integer
        Dim dttContr As New DataTable
        Dim dtDatdoc As Date
        Try
            If nCodice = 0 Then
                dtrTesta.Item(strCampoDescr) = ""
                Return 0
            End If

            CType(ocldBase, CLD__BASE).OpenRecordset("SELECT * FROM contrcli WHERE codditt = @p0 AND cc_codice = @p1", dttContr, strDittaCorrente, nCodice)
            If dttContr.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134186410000000002, "Contratto |" & nCodice.ToString & "| inesistente")))
                Return NTSCInt(dtrTesta.Item(strCampo))
            End If

            With dttContr.Rows(0)
                If NTSCInt(.Item("cc_conto")) <> NTSCInt(dtrTesta.Item("et_conto")) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134186410000000003, "Il contratto |" & nCodice.ToString & "| appartiene a un altro cliente/fornitore")))
                    Return NTSCInt(dtrTesta.Item(strCampo))
                End If

                dtDatdoc = NTSCDate(dtrTesta.Item("et_datdoc")).Date
                If (Not IsDBNull(.Item("cc_datini")) AndAlso CDate(.Item("cc_datini")).Date > dtDatdoc) OrElse (Not IsDBNull(.Item("cc_datfin")) AndAlso CDate(.Item("cc_datfin")).Date < dtDatdoc) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134186410000000004, "Il contratto |" & nCodice.ToString & "| non è valido alla data del documento")))
                    Return NTSCInt(dtrTesta.Item(strCampo))
                End If

                dtrTesta.Item(strCampoDescr) = NTSCStr(.Item("cc_descr"))
            End With
            Return nCodice

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            Return NTSCInt(dtrTesta.Item(strCampo))
        End Try
    End Function

    ''' <summary>
    ''' With the contracts module (bModCCC) reloads into dttContrattiCliente the contracts and promotions
    ''' of the document's customer valid at the promotion date (et_datpromo) and, for those with a time
    ''' band, at the promotion time (et_orpromo, when given); the ones loaded before are dropped.
    ''' </summary>
    Public Overridable Sub CaricaContrattiCliente()
        Dim strSQL As String
        Try
            If bModCCC = False Then Exit Sub

            With dttET.Rows(0)
                strSQL = "SELECT * FROM contrcli WHERE codditt = @p0 AND cc_conto = @p1" &
                         " AND (cc_datini IS NULL OR cc_datini::date <= @p2) AND (cc_datfin IS NULL OR cc_datfin::date >= @p2)"
                If Not IsDBNull(.Item("et_orpromo")) Then
                    strSQL &= " AND (cc_oraini IS NULL OR cc_oraini::time <= @p3::time) AND (cc_orafin IS NULL OR cc_orafin::time >= @p3::time)"
                End If
                CType(ocldBase, CLD__BASE).OpenRecordset(strSQL & " ORDER BY cc_codice", dttContrattiCliente, strDittaCorrente, NTSCInt(.Item("et_conto")), NTSCDate(.Item("et_datpromo")).Date, .Item("et_orpromo"))
            End With

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Sub

    Public Overridable Function OkTestata() As Boolean
        ' the header must name an existing account that is not a sub-account
        Dim dttConto As New DataTable
        If Not CType(ocldBase, CLD__BASE).ValCodiceDb(NTSCStr(dttET.Rows(0)("et_conto")), strDittaCorrente, "ANAGRA", "N", "", dttConto) Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Codice conto |'" & NTSCStr(dttET.Rows(0)("et_conto")) & "'| inesistente")))
            Return False
        End If
        If NTSCStr(dttConto.Rows(0)("an_tipo")) = "S" Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Il codice conto non può essere un sottoconto")))
            Return False
        End If
        Return True
    End Function

    Public Overridable Function CalcolaTotali() As Boolean
        ' total of the document: the rows' values and the footer expenses
        dTotDoc = dttEC.Rows.Cast(Of DataRow).Sum(Function(r) NTSCDec(r("ec_valore"))) + NTSCDec(dttET.Rows(0)("et_speacc")) + NTSCDec(dttET.Rows(0)("et_speimb"))
        Return True
    End Function

    Public Overridable Function CheckAperturaSchetrasp(ByVal bArg1 As Boolean, ByRef bAperturaScheda As Boolean) As Boolean
        ' orders carry no transport data: the transport form is never opened from here
        bAperturaScheda = False
        Return False
    End Function

    Public Overridable Function CalcolaScadenzeStandard(Optional ByVal bArg1 As Boolean = True) As Boolean
        ' the instalments of the payment code: equal parts of the document's current total, the last taking the rounding
        Dim dttPaga As New DataTable
        CalcolaTotali()
        If Not CType(ocldBase, CLD__BASE).ValCodiceDb(NTSCStr(dttET.Rows(0)("et_codpaga")), strDittaCorrente, "TABPAGA", "N", "", dttPaga) Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Codice pagamento |'" & NTSCStr(dttET.Rows(0)("et_codpaga")) & "'| inesistente")))
            Return False
        End If
        Dim nRate As Integer = Math.Min(Math.Max(NTSCInt(dttPaga.Rows(0)("tb_nrate")), 1), 8)
        Dim nDec As Integer = CType(ocldBase, CLD__BASE).TrovaNdec(NTSCInt(dttET.Rows(0)("et_valuta")))
        Dim dResto As Decimal = dTotDoc
        For nRata As Integer = 1 To nRate
            Dim dRata As Decimal = If(nRata = nRate, dResto, ArrDbl(dTotDoc / nRate, nDec))
            dResto -= dRata
            dttET.Rows(0)("et_tippaga_" & nRata) = NTSCInt(dttPaga.Rows(0)("tb_tippaga"))
            dttET.Rows(0)("et_datsca_" & nRata) = NTSCDate(dttET.Rows(0)("et_datdoc")).Date.AddDays(NTSCInt(dttPaga.Rows(0)("tb_ggprima")) + (nRata - 1) * NTSCInt(dttPaga.Rows(0)("tb_ggtrarate")))
            dttET.Rows(0)("et_impsca_" & nRata) = If(NTSCInt(dttET.Rows(0)("et_valuta")) = 0, dRata, 0)
            dttET.Rows(0)("et_impscav_" & nRata) = If(NTSCInt(dttET.Rows(0)("et_valuta")) = 0, 0, dRata)
        Next
        ' the slots past the payment code's instalments hold none
        For nRata As Integer = nRate + 1 To 8
            dttET.Rows(0)("et_tippaga_" & nRata) = 0
            dttET.Rows(0)("et_datsca_" & nRata) = DBNull.Value
            dttET.Rows(0)("et_impsca_" & nRata) = 0
            dttET.Rows(0)("et_impscav_" & nRata) = 0
        Next
        Return True
    End Function

    Public Overridable Sub SettaDatiCreazione()
        dttET.Rows(0)("et_datcrea") = Date.Now
        dttET.Rows(0)("et_opcrea") = oApp.User.Nome
    End Sub

    Public Overridable Sub AlertSottoCosto()
        ' the saved rows that the save's under-cost rule finds under cost, told as its warnings ("A"): nothing is asked or blocked
        For Each drEC As DataRow In dttEC.Select("ec_flkit <> 'A' AND ec_flkit <> 'T' ")
            TestSottoCostoSTD(NTSCStr(drEC("ec_codart")), NTSCInt(drEC("ec_fase")), NTSCDec(drEC("ec_quant")), NTSCDec(drEC("ec_prezzo")), NTSCDate(dttET.Rows(0)("et_datdoc")),
                              NTSCInt(dttET.Rows(0)("et_valuta")), NTSCDec(drEC("ec_scont1")), NTSCDec(drEC("ec_scont2")), NTSCDec(drEC("ec_scont3")), NTSCDec(drEC("ec_scont4")),
                              NTSCDec(drEC("ec_scont5")), NTSCDec(drEC("ec_scont6")), NTSCDec(dttET.Rows(0)("et_scont1")), NTSCDec(dttET.Rows(0)("et_scont2")), NTSCDec(dttET.Rows(0)("et_scopag")),
                              NTSCStr(drEC("ec_flkit")), strTestSottoPWD, "A", strTestSottoCostoTipo, strTestSottoCostoZero, strTestSottoCostoQuando, False, dTestSottoCostoRicaricoMinimo,
                              bTestSottoCostoOscuraCosto, NTSCInt(drEC("ec_riga")), NTSCInt(drEC("ec_codtpro")), NTSCStr(drEC("ec_flprznet")))
        Next
    End Sub

    Public Overridable Function TestPreSalvaSTD() As Boolean
        ' a document needs a date, and each of its rows an article
        If NTSCDate(dttET.Rows(0)("et_datdoc")).Year <= 1900 Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Indicare la data del documento")))
            Return False
        End If
        For Each dtr As DataRow In dttEC.Rows
            If NTSCStr(dtr("ec_codart")).Trim = "" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Nella riga |" & NTSCInt(dtr("ec_riga")) & "| manca il codice articolo")))
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary> Description of an account's block code (an_blocco): N none, B blocked, F over its credit, I insolvent; any other code is returned as it is </summary>
    Public Overridable Function DescrBlocco(ByVal strBlocco As String) As String
        Select Case strBlocco
            Case "N" : Return oApp.Tr(Me, 134004000000000001, "nessuno")
            Case "B" : Return oApp.Tr(Me, 134004000000000002, "bloccato")
            Case "F" : Return oApp.Tr(Me, 134004000000000003, "fuori fido")
            Case "I" : Return oApp.Tr(Me, 134004000000000004, "insolvente")
            Case Else : Return strBlocco
        End Select
    End Function

    ''' <summary>
    ''' Under-cost test of row nRiga: its net unit price against the article's cost of kind strTestSottoCostoTipo
    ''' raised by the minimum mark-up. strCampo tells what an under-cost row does: A warns and goes on, B blocks,
    ''' P blocks unless the user types the password strTestSottoPWD. False stops the save.
    ''' </summary>
    Public Overridable Function TestSottoCostoSTD(ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal dPrezzo As Decimal, ByVal dtDatdoc As Date, ByVal nValuta As Integer, ByVal dScont1 As Decimal, ByVal dScont2 As Decimal, ByVal dScont3 As Decimal, ByVal dScont4 As Decimal, ByVal dScont5 As Decimal, ByVal dScont6 As Decimal, ByVal dScontTesta1 As Decimal, ByVal dScontTesta2 As Decimal, ByVal dScopag As Decimal, ByVal strFlkit As String, ByVal strTestSottoPWD As String, ByVal strCampo As String, ByVal strTestSottoCostoTipo As String, ByVal strTestSottoCostoZero As String, ByVal strTestSottoCostoQuando As String, ByVal bArg22 As Boolean, ByVal dTestSottoCostoRicaricoMinimo As Decimal, ByVal bTestSottoCostoOscuraCosto As Boolean, ByVal nRiga As Integer, ByVal nCodtpro As Integer, ByVal strFlprznet As String) As Boolean
        Dim dttArt As New DataTable
        Dim dCosto As Decimal = 0
        Dim dPrezzoNetto As Decimal = 0
        Dim strMsg As String = ""
        Dim NTSMsg As NTSEventArgs = Nothing
        Try
            ' Rows whose article is not in the table (descriptive rows) have no cost to test.
            If Not CType(ocldBase, CLD__BASE).ValCodiceDb(strCodart, strDittaCorrente, "ARTICO", "S", "", dttArt) Then Return True

            ' The kind of cost: U last cost, M average cost, any other the standard cost.
            Select Case strTestSottoCostoTipo
                Case "U" : dCosto = NTSCDec(dttArt.Rows(0)("ar_ultcos"))
                Case "M" : dCosto = NTSCDec(dttArt.Rows(0)("ar_cosmed"))
                Case Else : dCosto = NTSCDec(dttArt.Rows(0)("ar_costo"))
            End Select

            ' An article without cost is skipped, unless the option makes it count as under cost.
            If dCosto = 0 Then
                If strTestSottoCostoZero <> "S" Then Return True
                strMsg = oApp.Tr(Me, 134004000000000010, "Riga |" & nRiga.ToString & "|: l'articolo |" & strCodart & "| non ha un costo con cui verificare il prezzo")
            Else
                ' Row discounts, then (unless the price is net) header and payment discounts, one after the other.
                dPrezzoNetto = dPrezzo * (100 - dScont1) / 100 * (100 - dScont2) / 100 * (100 - dScont3) / 100 _
                                       * (100 - dScont4) / 100 * (100 - dScont5) / 100 * (100 - dScont6) / 100
                If strFlprznet <> "S" Then
                    dPrezzoNetto = dPrezzoNetto * (100 - dScontTesta1) / 100 * (100 - dScontTesta2) / 100 * (100 - dScopag) / 100
                End If
                ' The cost raised by the minimum mark-up (a percentage) is the lowest price allowed.
                If dPrezzoNetto >= dCosto * (100 + dTestSottoCostoRicaricoMinimo) / 100 Then Return True

                strMsg = oApp.Tr(Me, 134004000000000011, "Riga |" & nRiga.ToString & "|: il prezzo netto |" & dPrezzoNetto.ToString("0.00####") & _
                                 "| dell'articolo |" & strCodart & "| è sotto costo")
                If Not bTestSottoCostoOscuraCosto Then
                    strMsg &= oApp.Tr(Me, 134004000000000012, " (costo |" & dCosto.ToString("0.00####") & "|, ricarico minimo |" & _
                                      dTestSottoCostoRicaricoMinimo.ToString("0.##") & "|%)")
                End If
            End If

            Select Case strCampo
                Case "A"
                    ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                    Return True
                Case "P"
                    ' The host asks the user for the password and puts what was typed in RetValue.
                    NTSMsg = New NTSEventArgs("MSG_PASSWORD", strMsg & vbCrLf & oApp.Tr(Me, 134004000000000013, "Per salvare ugualmente digitare la password"))
                    ThrowRemoteEvent(NTSMsg)
                    If UCase(NTSCStr(NTSMsg.RetValue)) = strTestSottoPWD Then Return True
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134004000000000014, "Password errata. ") & strMsg))
                    Return False
                Case Else
                    ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                    Return False
            End Select
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            Return False
        End Try
    End Function

    Public Overridable Function TestPreSalvaSTD_CheckEsistFinale() As Boolean
        ' orders only commit goods: they move no stock, so the final stock cannot go wrong
        Return True
    End Function

    Public Overridable Function NetProCheckOrdModifCanc(ByVal bArg1 As Boolean) As Boolean
        ' without a NetPro database there are no child documents to check
        If strNetProDB = "" Then Return True
        ' rows of other documents still open that were taken from this order
        Dim dttFigli As New DataTable
        CType(ocldBase, CLD__BASE).OpenRecordset("SELECT mo_tipork, mo_anno, mo_serie, mo_numord FROM movord WHERE codditt = @p0 AND mo_oatipo = @p1 AND mo_oaanno = @p2" &
                                                 " AND mo_oaserie = @p3 AND mo_oanum = @p4 AND mo_flevas = 'C'", dttFigli, strDittaCorrente, NTSCStr(dttET.Rows(0)("et_tipork")),
                                                 NTSCInt(dttET.Rows(0)("et_anno")), NTSCStr(dttET.Rows(0)("et_serie")), NTSCInt(dttET.Rows(0)("et_numdoc")))
        If dttFigli.Rows.Count = 0 Then Return True
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Il documento |" & NTSCStr(dttFigli.Rows(0)("mo_tipork")) & " " & NTSCStr(dttFigli.Rows(0)("mo_numord")) & "| collegato a questo ordine è ancora aperto")))
        Return False
    End Function

    ''' <summary>
    ''' Credit check of account lConto for the order in dttET: bRet becomes True when the account carries a block
    ''' code, or when it has a credit limit (an_fido, 0 = none) that its exposure exceeds: what is still to deliver
    ''' of its other open orders, its unpaid items and this order's total (dTotDoc, from CalcolaTotali). The reason
    ''' is told only when no earlier save was refused (bEraBloccato False).
    ''' </summary>
    Public Overridable Sub CheckFidoInsol(ByVal bEraBloccato As Boolean, ByVal lConto As Integer, ByVal dttET As DataTable, ByRef bRet As Boolean)
        Dim oCld As CLD__BASE = CType(ocldBase, CLD__BASE)
        Dim dttAnagra As New DataTable
        Dim strBlocco As String = ""
        Dim dFido As Decimal = 0
        Dim dEsposizione As Decimal = 0
        Try
            bRet = False
            If Not oCld.ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dttAnagra) Then Return

            strBlocco = NTSCStr(dttAnagra.Rows(0)("an_blocco")).Trim
            If strBlocco <> "" And strBlocco <> "N" Then
                If Not bEraBloccato Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134004000000000020, "Il cliente |" & lConto.ToString & "| ha in anagrafica il blocco |" & DescrBlocco(strBlocco) & "|")))
                End If
                bRet = True
                Return
            End If

            dFido = NTSCDec(dttAnagra.Rows(0)("an_fido"))
            If dFido = 0 Then Return

            dEsposizione = oCld.GetEsposizioneConto(strDittaCorrente, lConto, NTSCStr(dttET.Rows(0)("et_tipork")), NTSCInt(dttET.Rows(0)("et_anno")), _
                                                    NTSCStr(dttET.Rows(0)("et_serie")), NTSCInt(dttET.Rows(0)("et_numdoc"))) _
                           + dTotDoc
            If dEsposizione > dFido Then
                If Not bEraBloccato Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 134004000000000021, "Il cliente |" & lConto.ToString & "| supera il fido: esposizione |" & _
                                                                  dEsposizione.ToString("0.00") & "| (ordini aperti, partite non saldate e questo ordine), fido |" & dFido.ToString("0.00") & "|")))
                End If
                bRet = True
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Sub

    Public Overridable Function Accconf_CheckSalvaCancella(ByVal strOperazione As String) As Boolean
        ' the blocks of the document type (loaded into dttAccconf) refuse their operation
        If dttAccconf Is Nothing Then Return True
        For Each dtr As DataRow In dttAccconf.Select("ak_operazione = " & CStrSQL(strOperazione))
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, NTSCStr(dtr("ak_messaggio")))))
            Return False
        Next
        Return True
    End Function

    ''' <summary> The log opened by LogStart, written by LogWrite, closed by LogStop </summary>
    Private swLog As IO.StreamWriter

    ''' <summary>
    ''' Opens the log strNomeLog: the file "&lt;class&gt;_&lt;user&gt;.log" in the working folder, started anew with
    ''' the log's name as its heading; nCountLog counts from 0 the lines LogWrite writes. False: the file can't be opened.
    ''' </summary>
    Public Overridable Function LogStart(ByVal strNomeLog As String) As Boolean
        Try
            LogStop()
            nCountLog = 0
            swLog = New IO.StreamWriter(IO.Path.Combine(Environment.CurrentDirectory, Me.GetType.Name & "_" & oApp.User.Nome & ".log"), False)
            ' Every line reaches the file at once: the log may be shown before LogStop
            swLog.AutoFlush = True
            swLog.WriteLine(strNomeLog)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            Return False
        End Try
    End Function

    ''' <summary> Appends strMsg to the log and counts it; bNonElaborato marks a "not processed" message </summary>
    Public Overridable Sub LogWrite(ByVal strMsg As String, Optional ByVal bNonElaborato As Boolean = False)
        Try
            If bNonElaborato Then strMsg = oApp.Tr(Me, 129381700118750000, "ERRORE: ") & strMsg
            swLog.WriteLine(strMsg)
            nCountLog += 1
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Sub

    ''' <summary> Closes the log, so that it can be shown </summary>
    Public Overridable Sub LogStop()
        If swLog IsNot Nothing Then
            swLog.Close()
            swLog = Nothing
        End If
    End Sub

    ''' <summary> Module bitmask of company strDitta (0 when it has no row) </summary>
    Public Overridable Function ModuliDittaDitt(ByVal strDitta As String) As Integer
        Return NTSCInt(CType(ocldBase, CLD__BASE).ExecuteScalar("SELECT dt_moduli FROM tabditt WHERE codditt = @p0", strDitta))
    End Function

    ''' <summary> Extension-module bitmask of company strDitta (0 when it has no row) </summary>
    Public Overridable Function ModuliExtDittaDitt(ByVal strDitta As String) As Integer
        Return NTSCInt(CType(ocldBase, CLD__BASE).ExecuteScalar("SELECT dt_moduliext FROM tabditt WHERE codditt = @p0", strDitta))
    End Function

    Public Overridable Sub DocumentLockCheck(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nVers As Integer, ByRef strLockInfo As String)
        strLockInfo = CType(ocldBase, CLDORGSOR).GetDocumentLock(strDittaCorrente, strTipork, nAnno, strSerie, lNumord, nVers, oApp.User.Nome)
        If strLockInfo <> "" Then strLockInfo = oApp.Tr(Me, 0, "Documento |" & strTipork & " " & nAnno & "/" & strSerie.Trim & lNumord & "| in uso dall'operatore |" & strLockInfo & "|")
    End Sub

    Public Overridable Sub DocumentLockAdd(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nVers As Integer, ByVal bArg6 As Boolean)
        CType(ocldBase, CLDORGSOR).AddDocumentLock(strDittaCorrente, strTipork, nAnno, strSerie, lNumord, nVers, oApp.User.Nome)
        oLocks.Add(New Object() {strTipork, nAnno, strSerie, lNumord, nVers})
    End Sub

    Public Overridable Function RecordSalva(ByVal nRow As Integer, ByVal bArg2 As Boolean, ByVal oArg3 As Object) As Boolean
        If Not CorpoBeforeUpdate(nRow) Then Return False
        If Not CorpoAfterUpdate(nRow) Then Return False
        dttEC.Rows(nRow).AcceptChanges()
        Return True
    End Function

    Public Overridable Function ValoriUguali(ByVal strProposedValue As String, ByVal strCurrentValue As String) As Boolean
        Return strProposedValue = strCurrentValue
    End Function

    Public Overridable Function CheckCellaShort(ByVal e As DataColumnChangeEventArgs, ByRef strErr As String) As Boolean
        ' the proposed value must fit the column's type and length
        If e.ProposedValue Is Nothing OrElse IsDBNull(e.ProposedValue) Then Return True
        Try
            Convert.ChangeType(e.ProposedValue, e.Column.DataType)
        Catch ex As Exception
            strErr = oApp.Tr(Me, 0, "Valore |'" & e.ProposedValue.ToString & "'| non valido per la colonna |" & e.Column.ColumnName & "|")
            Return False
        End Try
        If e.Column.DataType Is GetType(String) AndAlso e.Column.MaxLength > 0 AndAlso e.ProposedValue.ToString.Length > e.Column.MaxLength Then
            strErr = oApp.Tr(Me, 0, "Valore |'" & e.ProposedValue.ToString & "'| troppo lungo per la colonna |" & e.Column.ColumnName & "|")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Renames the stored tables of ds to the entity's (TESTORD to TESTA, td_ to et_, mo_ to ec_...), points
    ''' dsShared and the dtt* fields at them and joins the column handlers.
    ''' </summary>
    Protected Sub ImpostaDocumento(ByVal ds As DataSet)
        Dim oNomi As New Dictionary(Of String, String) From {{"TESTORD", "TESTA"}, {"MOVORD", "CORPO"}, {"MOVORDIMP", "CORPOIMP"}, {"MOVORDTC", "CORPOTC"}, {"MOVORDIMPTC", "CORPOIMPTC"}}
        For Each dtt As DataTable In ds.Tables
            If oNomi.ContainsKey(dtt.TableName) Then dtt.TableName = oNomi(dtt.TableName)
            For Each dtc As DataColumn In dtt.Columns
                If dtc.ColumnName = "td_numord" Then dtc.ColumnName = "et_numdoc"
                If dtc.ColumnName = "td_datord" Then dtc.ColumnName = "et_datdoc"
                If dtc.ColumnName.StartsWith("td_") Then dtc.ColumnName = "et_" & dtc.ColumnName.Substring(3)
                If dtc.ColumnName.StartsWith("mo_") Then dtc.ColumnName = "ec_" & dtc.ColumnName.Substring(3)
            Next
        Next
        dsShared = ds
        dttET = ds.Tables("TESTA")
        dttEC = ds.Tables("CORPO")
        dttECIMP = ds.Tables("CORPOIMP")
        dttECTC = ds.Tables("CORPOTC")
        dttECIMPTC = ds.Tables("CORPOIMPTC")
        dttATTIVIT = ds.Tables("ATTIVIT")
        dttASSRIS = ds.Tables("ASSRIS")
        AddHandler dttET.ColumnChanging, AddressOf TestaBeforeColUpdate
        AddHandler dttET.ColumnChanged, AddressOf TestaAfterColUpdate
        AddHandler dttEC.ColumnChanging, AddressOf CorpoBeforeColUpdate
        AddHandler dttEC.ColumnChanged, AddressOf CorpoAfterColUpdate
        AddHandler dttEC.TableNewRow, AddressOf RigaNuova
        AddHandler dttECIMP.TableNewRow, AddressOf RigaNuova
        dsOriginale = ds.Copy
    End Sub

    ''' <summary> A new row of CORPO or CORPOIMP gets the document key and the next row number </summary>
    Private Sub RigaNuova(ByVal sender As Object, ByVal e As DataTableNewRowEventArgs)
        Dim dtt As DataTable = e.Row.Table
        e.Row("ec_tipork") = If(dtt Is dttECIMP, "Y", dttET.Rows(0)("et_tipork"))
        e.Row("ec_anno") = dttET.Rows(0)("et_anno")
        e.Row("ec_serie") = dttET.Rows(0)("et_serie")
        e.Row("ec_numord") = dttET.Rows(0)("et_numdoc")
        e.Row("ec_riga") = dtt.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted).Select(Function(r) NTSCInt(r("ec_riga"))).DefaultIfEmpty(0).Max + 1
    End Sub

    Private Sub TestaBeforeColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        EseguiColUpdate("BeforeColUpdate_TESTA_", sender, e)
    End Sub

    Private Sub TestaAfterColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        EseguiColUpdate("AfterColUpdate_TESTA_", sender, e)
    End Sub

    Private Sub CorpoBeforeColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        EseguiColUpdate("BeforeColUpdate_CORPO_", sender, e)
    End Sub

    Private Sub CorpoAfterColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        EseguiColUpdate("AfterColUpdate_CORPO_", sender, e)
    End Sub

    ''' <summary>
    ''' Runs the public handler strPrefisso + column name, the way DemoBeforeColUpdate/DemoAfterColUpdate do:
    ''' an unchanged value runs no handler, before or after; an incompatible one is refused.
    ''' </summary>
    Private Sub EseguiColUpdate(ByVal strPrefisso As String, ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strErr As String = ""
        Dim strCella As String = e.Column.Table.TableName & "." & e.Column.ColumnName & ";"
        Try
            If strPrefisso.StartsWith("Before") Then
                If ValoriUguali(NTSCStr(e.ProposedValue), NTSCStr(e.Row(e.Column))) Then
                    strPrevCelValue = strCella
                    Exit Sub
                End If
                If CheckCellaShort(e, strErr) = False Then
                    ' a refused value is not stored: the column keeps its own and runs no after-update
                    ' (with GestErrorCallThrow the set is given up, and no after-update comes)
                    e.ProposedValue = e.Row(e.Column)
                    If Not GestErrorCallThrow() Then strPrevCelValue = strCella
                    Throw New NTSException(strErr)
                End If
            ElseIf strPrevCelValue = strCella Then
                strPrevCelValue = ""
                Exit Sub
            End If
            Dim oMethod As Reflection.MethodInfo = Me.GetType().GetMethod(strPrefisso & e.Column.ColumnName.ToLower)
            If oMethod IsNot Nothing Then oMethod.Invoke(Me, New Object() {sender, e})
        Catch ex As Exception
            If TypeOf ex Is Reflection.TargetInvocationException Then ex = ex.InnerException
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    ''' <summary> The article of the row: its description, its unit and what the order's checks read from it; a sized article gets its size row </summary>
    Public Overridable Function AfterColUpdate_CORPO_ec_codart(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        GetMemDttArti(NTSCStr(e.ProposedValue))
        If dttArti.Rows.Count = 0 Then Return False
        Dim dtrArt As DataRow = dttArti.Rows(0)
        e.Row("ec_descr") = dtrArt("ar_descr")
        e.Row("ec_unmis") = dtrArt("ar_unmis")
        e.Row("xxo_codtagl") = NTSCInt(dtrArt("ar_codtagl"))
        e.Row("xxo_gescomm") = If(NTSCStr(dtrArt("ar_gescomm")).Trim = "", "N", NTSCStr(dtrArt("ar_gescomm")))
        e.Row("xxo_coddb") = If(NTSCStr(dtrArt("ar_coddb")).Trim = "", DBNull.Value, dtrArt("ar_coddb"))
        e.Row("xxo_geslotti") = If(NTSCStr(dtrArt("ar_geslotti")).Trim = "", "N", NTSCStr(dtrArt("ar_geslotti")))
        If bModTCO And NTSCInt(dtrArt("ar_codtagl")) <> 0 And e.Row.Table Is dttEC Then
            If dttECTC.Select("ec_riga = " & NTSCInt(e.Row("ec_riga"))).Length = 0 Then
                Dim dtrTC As DataRow = dttECTC.NewRow
                For Each strCampo As String In {"ec_tipork", "ec_anno", "ec_serie", "ec_numord", "ec_riga"}
                    dtrTC(strCampo) = e.Row(strCampo)
                Next
                dttECTC.Rows.Add(dtrTC)
            End If
        End If
        Return True
    End Function

End Class
