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
        Throw New NotImplementedException("CorpoBeforeUpdate")
    End Function

    Public Overridable Function CorpoAfterUpdate(ByVal nRow As Integer) As Boolean
        Throw New NotImplementedException("CorpoAfterUpdate")
    End Function

    Public Overridable Function CheckAssegnazione(ByVal dtrTmp As DataRow) As Boolean
        Return True
    End Function

    Public Overridable Function BloccaEvasione(ByVal dtrTmp As DataRow) As Boolean
        Throw New NotImplementedException("BloccaEvasione")
    End Function

    Public Overridable Function RipristinaDocumento() As Boolean
        Throw New NotImplementedException("RipristinaDocumento")
    End Function

    Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
        RaiseEvent RemoteEvent(Me, e)
    End Sub

    Public Overridable Sub AggImpegniDatcons(ByVal lDiffDatcons As Integer, ByVal dtr As DataRow)
        Throw New NotImplementedException("AggImpegniDatcons")
    End Sub

    Public Overridable Function TestSerieMaxLen(ByVal strSerie As String, Optional ByVal bArg2 As Boolean = True) As String
        Throw New NotImplementedException("TestSerieMaxLen")
    End Function

    Public Overridable Sub VerificaUsoSettaCondCommerciali()
        ' The commercial conditions are applied to the rows unless the company's options turn them off
        bUsaSettaCondCommerciali = CBool(CType(ocldBase, CLD__BASE).GetSettingBusDitt(strDittaCorrente, "BSORGSOR", "OPZIONI", ".", "UsaSettaCondCommerciali", "-1", " ", "-1"))
    End Sub

    Public Overridable Sub DocumentLockRemove()
        Throw New NotImplementedException("DocumentLockRemove")
    End Sub

    Public Overridable Sub CambiaNumdoc(ByRef ds As DataSet, ByVal lNumdoc As Integer, Optional ByVal strSerie As String = Nothing, Optional ByVal nAnno As Integer = 0, Optional ByVal bArg5 As Boolean = True)
        Throw New NotImplementedException("CambiaNumdoc")
    End Sub

    Public Overridable Function BeforeColUpdate_TESTA_et_controp(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Throw New NotImplementedException("BeforeColUpdate_TESTA_et_controp")
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codese(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Throw New NotImplementedException("BeforeColUpdate_TESTA_et_codese")
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_listino(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Throw New NotImplementedException("BeforeColUpdate_TESTA_et_listino")
    End Function

    Public Overridable Sub GetMemDttArti(ByVal strCodart As String)
        Throw New NotImplementedException("GetMemDttArti")
    End Sub

    Public Overridable Sub SettaCondCommerciali(ByVal bChangedConto1 As Boolean, ByVal bChangedConto2 As Boolean, ByVal bChangedConto3 As Boolean, ByVal dtrRiga As DataRow, ByVal nClascon As Integer, ByVal nClscan As Integer, ByVal bArg7 As Boolean)
        Throw New NotImplementedException("SettaCondCommerciali")
    End Sub

    Public Overridable Sub CalcolaLottox(ByVal dtrRiga As DataRow)
        Throw New NotImplementedException("CalcolaLottox")
    End Sub

    Public Overridable Sub ScriviRigheDaDiba(ByVal dtrRiga As DataRow, ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal lConto As Integer, ByVal lCommeca As Integer, ByVal strSubcommeca As String, ByVal nCodcena As Integer, ByVal dtDatcons As Date, ByVal strCodcfam As String, ByVal nPerqta As Integer, ByVal strUmprz As String, ByVal strUnmis As String, ByVal strUmp As String, ByVal dColli As Decimal, ByVal bArg16 As Boolean)
        Throw New NotImplementedException("ScriviRigheDaDiba")
    End Sub

    Public Overridable Sub ValorizzaProduzione(ByVal dtrRiga As DataRow)
        Throw New NotImplementedException("ValorizzaProduzione")
    End Sub

    Public Overridable Function LegNuma(ByVal strTipork As String, ByVal strSerie As String, ByVal nAnno As Integer) As Integer
        Throw New NotImplementedException("LegNuma")
    End Function

    Public Overridable Sub SettaValoriRiga(ByVal dtrRiga As DataRow)
        Throw New NotImplementedException("SettaValoriRiga")
    End Sub

    Public Overridable Sub CambioDatiTestataInGriglia(ByVal n1 As Integer, ByVal n2 As Integer, ByVal n3 As Integer, ByVal n4 As Integer, ByVal n5 As Integer, ByVal n6 As Integer, ByVal str7 As String, ByVal strDatcons As String, ByVal str9 As String)
        Throw New NotImplementedException("CambioDatiTestataInGriglia")
    End Sub

    Public Overridable Function ValidaContratto(ByVal dtrTesta As DataRow, ByVal nCodice As Integer, ByVal strCampo As String, ByVal strCampoDescr As String) As Integer
        Throw New NotImplementedException("ValidaContratto")
    End Function

    Public Overridable Sub CaricaContrattiCliente()
        Throw New NotImplementedException("CaricaContrattiCliente")
    End Sub

    Public Overridable Function OkTestata() As Boolean
        Throw New NotImplementedException("OkTestata")
    End Function

    Public Overridable Function CalcolaTotali() As Boolean
        Throw New NotImplementedException("CalcolaTotali")
    End Function

    Public Overridable Function CheckAperturaSchetrasp(ByVal bArg1 As Boolean, ByRef bAperturaScheda As Boolean) As Boolean
        Throw New NotImplementedException("CheckAperturaSchetrasp")
    End Function

    Public Overridable Function CalcolaScadenzeStandard(Optional ByVal bArg1 As Boolean = True) As Boolean
        Throw New NotImplementedException("CalcolaScadenzeStandard")
    End Function

    Public Overridable Sub SettaDatiCreazione()
        Throw New NotImplementedException("SettaDatiCreazione")
    End Sub

    Public Overridable Sub AlertSottoCosto()
        Throw New NotImplementedException("AlertSottoCosto")
    End Sub

    Public Overridable Function TestPreSalvaSTD() As Boolean
        Throw New NotImplementedException("TestPreSalvaSTD")
    End Function

    Public Overridable Function DescrBlocco(ByVal strBlocco As String) As String
        Throw New NotImplementedException("DescrBlocco")
    End Function

    Public Overridable Function TestSottoCostoSTD(ByVal strCodart As String, ByVal nFase As Integer, ByVal dQuant As Decimal, ByVal dPrezzo As Decimal, ByVal dtDatdoc As Date, ByVal nValuta As Integer, ByVal dScont1 As Decimal, ByVal dScont2 As Decimal, ByVal dScont3 As Decimal, ByVal dScont4 As Decimal, ByVal dScont5 As Decimal, ByVal dScont6 As Decimal, ByVal dScontTesta1 As Decimal, ByVal dScontTesta2 As Decimal, ByVal dScopag As Decimal, ByVal strFlkit As String, ByVal strTestSottoPWD As String, ByVal strCampo As String, ByVal strTestSottoCostoTipo As String, ByVal strTestSottoCostoZero As String, ByVal strTestSottoCostoQuando As String, ByVal bArg22 As Boolean, ByVal dTestSottoCostoRicaricoMinimo As Decimal, ByVal bTestSottoCostoOscuraCosto As Boolean, ByVal nRiga As Integer, ByVal nCodtpro As Integer, ByVal strFlprznet As String) As Boolean
        Throw New NotImplementedException("TestSottoCostoSTD")
    End Function

    Public Overridable Function TestPreSalvaSTD_CheckEsistFinale() As Boolean
        Throw New NotImplementedException("TestPreSalvaSTD_CheckEsistFinale")
    End Function

    Public Overridable Function NetProCheckOrdModifCanc(ByVal bArg1 As Boolean) As Boolean
        Throw New NotImplementedException("NetProCheckOrdModifCanc")
    End Function

    Public Overridable Sub CheckFidoInsol(ByVal bEraBloccato As Boolean, ByVal lConto As Integer, ByVal dttET As DataTable, ByRef bRet As Boolean)
        Throw New NotImplementedException("CheckFidoInsol")
    End Sub

    Public Overridable Function Accconf_CheckSalvaCancella(ByVal strOperazione As String) As Boolean
        Throw New NotImplementedException("Accconf_CheckSalvaCancella")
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
        Throw New NotImplementedException("DocumentLockCheck")
    End Sub

    Public Overridable Sub DocumentLockAdd(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nVers As Integer, ByVal bArg6 As Boolean)
        Throw New NotImplementedException("DocumentLockAdd")
    End Sub

    Public Overridable Function RecordSalva(ByVal nRow As Integer, ByVal bArg2 As Boolean, ByVal oArg3 As Object) As Boolean
        Throw New NotImplementedException("RecordSalva")
    End Function

    Public Overridable Function ValoriUguali(ByVal strProposedValue As String, ByVal strCurrentValue As String) As Boolean
        Throw New NotImplementedException("ValoriUguali")
    End Function

    Public Overridable Function CheckCellaShort(ByVal e As DataColumnChangeEventArgs, ByRef strErr As String) As Boolean
        Throw New NotImplementedException("CheckCellaShort")
    End Function

End Class
