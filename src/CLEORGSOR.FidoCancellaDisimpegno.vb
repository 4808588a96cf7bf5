' Holds the pre-save and pre-delete checks for an order/commitment document, plus the
' recalculation of its released (disimpegnate) quantities, colli and values. Every method works on
' in-memory DataTables: dttET.Rows(0) is the header, and dttEC holds the rows. Database lookups go
' through oCldGsor. A failed check sends its message through ThrowRemoteEvent and returns False;
' True lets the operation go on. Exceptions are rethrown as NTSException when GestErrorCallThrow
' says so; otherwise they are sent as an event and the function ends without a Return, so it
' yields False.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__ERRORBOX
Imports System.Data.SqlClient
Imports SytaVan.CLDDELEGATE


Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU
#Region " Test per OK salvataggio Testata/documento "
    ''' <summary>
    ''' Credit/insolvency gate for saving the order header. It returns False, with a message, when
    ''' CheckFidoInsol reports the header's customer account as blocked, and True in every other
    ''' case.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestord_CheckFido() As Boolean
        Dim bRet As Boolean = False
        Dim dttTmp As New DataTable
        Try
            ' Calls from BEECIMPO skip the check. Otherwise it runs only when the company option
            ' equals "S" and the document is both new and issued. Quotes ("Q") skip it when
            ' bNoCheckFidoSuPrev is set.
            If strProgChiamante = "BEECIMPO" Then
                Return True
            End If
            'VERIFICO Se devo fare il controllo del fido per la conferma d'ordine
            If strContrFidoInsolinInsOrd = "S" And bNew And bDocEmesso Then
                'Vedo se il controllo del fido va fatto
                If NTSCStr(dttET.Rows(0).Item("et_tipork")) = "Q" And bNoCheckFidoSuPrev Then
                    Return True
                End If
                'Controllo se il cliente ha non fidi o scaduti
                If bEraBloccato Then
                    ' bEraBloccato is passed as the first argument, so a customer already found
                    ' blocked on an earlier attempt in this session is checked in that mode. bRet
                    ' comes back True when the check fails, as the branch below treats it.
                    Call CheckFidoInsol(True, NTSCInt(dttET.Rows(0).Item("et_conto")), dttET, bRet)
                Else
                    Call CheckFidoInsol(False, NTSCInt(dttET.Rows(0).Item("et_conto")), dttET, bRet)
                End If
                'se non ho passato il controllo esco
                If bRet Then
                    If bNew Then
                        If bRilevaBloccoDaAnagra Then
                            ' With bRilevaBloccoDaAnagra, the customer's ANAGRA row is read into
                            ' dttTmp and its an_blocco value is copied into the header's
                            ' et_blocco. The saved order then carries the registry's block code.
                            ' dttTmp is cleared right after so it can be reused.
                            Call oCldGsor.ValCodiceDb(dttET.Rows(0).Item("et_conto").ToString, strDittaCorrente, "ANAGRA", "N", "", dttTmp)
                            dttET.Rows(0).Item("et_blocco") = NTSCStr(dttTmp.Rows(0).Item("an_blocco"))
                            dttTmp.Clear()
                        End If
                    End If
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128521109933568000, "Blocco cliente : conferma dell' impegno impossibile se non verrà sbloccato in anagrafica!")))
                    ' Remembering the block means the next save attempt calls CheckFidoInsol with
                    ' True.
                    Me.bEraBloccato = True
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            ' If GestErrorCallThrow is False, the error only becomes an event and the function
            ' falls through to its default False, so the save stays blocked.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Validates automatic job-order (commessa) generation before saving. It applies only to tipork
    ''' "R" or "#", and only when both bGenNumCommecaAutR and bGenNumCommecaAutR_AllaFine are set.
    ''' In every other case it returns True.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestord_GenAutCommeca() As Boolean
        Dim bGenNumCommecaAutR2New As Boolean = False
        Dim strOpzTipoGenNumCommeca As String = ""
        Dim drEC() As DataRow = Nothing
        Try
            'se l'ordine non è un reso nella serie o un reso fornitori ritorno true
            If NTSCStr(dttET.Rows(0).Item("et_tipork")) <> "R" And NTSCStr(dttET.Rows(0).Item("et_tipork")) <> "#" Then
                Return True
            End If
            'se non è processo generazione automatica della commessa ritorno true
            If Not bGenNumCommecaAutR Or Not bGenNumCommecaAutR_AllaFine Then
                Return True
            End If
            'Prendo la tipologia di generazione automatica della commessa
            strOpzTipoGenNumCommeca = oCldGsor.GetSettingBusDitt(strDittaCorrente, "BSORGSOR", "OPZIONI", ".", "TipoGenNumCommeca", "1", " ", "1")
            If strOpzTipoGenNumCommeca = "2" Then
                bGenNumCommecaAutR2New = CBool(oCldGsor.GetSettingBusDitt(strDittaCorrente, "BSORGSOR", "OPZIONI", ".", "TipoGenNumCommeca2New", "0", " ", "0"))
            End If
            ' The Then branch is empty on purpose: the series limit below applies only to type "2"
            ' with TipoGenNumCommeca2New set.
            If strOpzTipoGenNumCommeca <> "2" Or (strOpzTipoGenNumCommeca = "2" And Not bGenNumCommecaAutR2New) Then
            Else
                'Con la generazione della commessa al salvataggio della riga la serie non può essere superiore a 'I'
                If Asc(NTSCStr(dttET.Rows(0).Item("et_serie"))) >= 74 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129866578161312070, "Attenzione!Non è consentita una serie superiore a 'I' con questo tipo di generazione commessa." & vbCrLf & "Aggiornamento ordine/impegno non possibile.")))
                    Return False
                End If
            End If
            ' This is a string comparison, so of the single-character options only "2" and "3"
            ' pass; "1" and "4" do not.
            If strOpzTipoGenNumCommeca > "1" And strOpzTipoGenNumCommeca < "4" Then
                'se esistono righe di dettaglio con numero riga alto  e commeca a zero esco
                drEC = dttEC.Select("ec_riga > 99 AND ec_commeca = 0")
                If drEC.Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129866573907564748, "Attenzione!Esistono righe con numero superiore a 99 e numero di commessa a zero." & vbCrLf & "Con questo tipo di generazione commessa non è possibile la generazione automatica della commessa." & vbCrLf & "Aggiornamento ordine/impegno non possibile.")))
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the order can be deleted, stopping at the first failed check.
    ''' bSetStatoOrdlist is an output flag for the caller about the ordlist status of a linked RDA;
    ''' it is changed only in the RDA branch.
    ''' </summary>
    Public Overridable Function TestPreCancellaTestord(ByRef bSetStatoOrdlist As Boolean) As Boolean
        Dim dttTmp As New DataTable
        Dim strTmp As String = ""
        Dim drCanc As DataRow
        Dim eArg As NTSEventArgs = Nothing
        Try
            'controlli generali non legati al programma chiamante
            'controllo che non ci siano righe con quaeva e quapre diversa da zero
            If dttEC.Select("ec_quaeva <> 0 OR ec_quapre <> 0").Length > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128526288586602000, "Impossibile eliminare il documento in quanto possiede una o più righe con quantità evasa o prenotata diversa da 0")))
                Return False
            End If
            ' The messages treat tipork "H" as a production order. Its commitment rows (dttECIMP)
            ' and activities (dttATTIVIT) must also show no evaded quantity or time.
            If NTSCStr(dttET.Rows(0).Item("et_tipork")) = "H" Then
                'controllo che non ci siano righe di impegni con quaeva e quapre diversa da zero
                If dttECIMP.Select("ec_quaeva <> 0 OR ec_quapre <> 0").Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128526289739598000, "Impossibile eliminare l'ordine di produzione in quanto possiede una o più righe di impegni di produzione con quantità evasa o prenotata diversa da 0")))
                    Return False
                End If
                'controllo che non ci siano attività cone quantità evase
                If dttATTIVIT.Select("at_qtaes <> 0 OR at_tempattees <> 0 OR at_tempesees <> 0").Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128526290788038000, "Impossibile eliminare l'ordine di produzione in quanto possiede una o più attività parzialmente o totalmente evasa (in avanzamenti/carichi di prod.)")))
                    Return False
                End If
            End If
            'controlli specifici x tipo docum
            If Not Accconf_CheckSalvaCancella("CANC") Then Return False
            'RDA (BRDORIRD)
            If bModuloRA Then
                '14948 Aggiunto controllo che verifica se la RDA ordine è collegata ad una rdap completa o parziale
                If oCldGsor.CheckRDAcollegate(strDittaCorrente, NTSCStr(dttET.Rows(0).Item("et_tipork")), NTSCInt(dttET.Rows(0).Item("et_anno")), _
                                    NTSCStr(dttET.Rows(0).Item("et_serie")), NTSCInt(dttET.Rows(0).Item("et_numdoc"))) Then
                    ' nSetStatoRigaOrdlist picks the behaviour. With 0 the user is asked, and only
                    ' a "NO" reply sets the flag True; any other reply leaves it as passed in. 1
                    ' forces True and 2 forces False. Any other value leaves the flag untouched.
                    Select Case nSetStatoRigaOrdlist
                        Case 0  'chiedo che cosa fare
                            eArg = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128526304772070000, "Esiste una Richiesta d'offerta collegata all'ordine che si intende cancellare." & vbCrLf & _
                                                                         "Mantenere chiusa la RDO collegata?" & vbCrLf & vbCrLf & _
                                                                         "Se si preme 'Sì' la Richiesta d'offerta sarà mantenuta chiusa." & vbCrLf & _
                                                                         "Se si preme 'No' la Richiesta d'offerta sarà riaperta."))
                            Me.ThrowRemoteEvent(eArg)
                            If eArg.RetValue = "NO" Then
                                bSetStatoOrdlist = True
                            End If
                        Case 1  'setto lo stato in ordline a chiuso
                            bSetStatoOrdlist = True
                        Case 2  'lascio lo stato in ordline quanto è ora
                            bSetStatoOrdlist = False
                    End Select
                End If
            End If
            'Prima della modifica o della cancellazione devo controllare che gli articoli del tipo x non abbiano figli aperti del documento
            If Not NetProCheckOrdModifCanc(False) Then Return False
            'Controllo che le lavorazioni dell'ordine siano in stato pianificato e non che siano già in avanzamento/completate
            If Not oCldGsor.CheckOrdInAvlavp(strDittaCorrente, NTSCStr(dttET.Rows(0).Item("et_tipork")), NTSCInt(dttET.Rows(0).Item("et_anno")), _
                                             NTSCStr(dttET.Rows(0).Item("et_serie")), NTSCInt(dttET.Rows(0).Item("et_numdoc")), dttTmp) Then
                ' A False from CheckOrdInAvlavp stops the delete here with no message. On success,
                ' dttTmp lists the lavorazioni already started or completed.
                Return False
            End If
            ' Any such lavorazione blocks deletion. Its lce_progr values are appended to the
            ' message, each followed by ", ".
            If dttTmp.Rows.Count > 0 Then
                strTmp = oApp.Tr(Me, 130771929449759502, "ATTENZIONE: una o più lavorazioni contenute nell'ordine sono già state avviate/completate." & vbCrLf & "" & _
                                                         "Prima cancellare tutte le lavorazioni collegate all'ordine dall'avanzamento lavorazioni." & vbCrLf & _
                                                         "Progressivi di lavorazione: " & vbCrLf)
                For Each drCanc In dttTmp.Rows
                    strTmp = strTmp & drCanc.Item("lce_progr").ToString & ", "
                Next
                ' Drops the trailing ", ": progressives 5 and 7 give "5, 7, ", trimmed to "5, 7".
                strTmp = strTmp.Substring(0, strTmp.Length - 2)
                ThrowRemoteEvent(New NTSEventArgs("", strTmp))
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Runs on every exit, including the early Returns, so dttTmp is always emptied.
            dttTmp.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Realigns the released quantity, colli and value on every row linked to an origin order row
    ''' (ec_oanum &gt; 0). Rows marked 'C' are rescaled first. Rows marked 'S' then get the origin's
    ''' residual minus what the 'C' rows of the same origin line already take. This order matters,
    ''' because the 'S' pass sums the 'C' values just written.
    ''' </summary>
    Public Overridable Function AggDisimpegno() As Boolean

        Dim drdett() As DataRow = Nothing
        Dim i As Integer
        Dim dttTmp1 As New DataTable
        Dim decQuaDiff As Decimal = 0
        Dim decColDiff As Decimal = 0
        Dim decValDiff As Decimal = 0
        Dim strFlevas As String = ""
        Dim decQuaOFA As Decimal = 0
        Dim decQuaEvasa As Decimal = 0
        Dim decColEvasa As Decimal = 0
        Dim decValEvasa As Decimal = 0
        Dim oGroup As New CLEGROUPBY
        Dim dttTmpGroupB As New DataTable

        Try
            'RIALLINEO QTA-COL-VAL DISIMPEGNATA PER SINGOLA RIGA !!!
            'E quindi il rigo in tesor normale
            drdett = dttEC.Select("ec_oasalcon = 'C' AND ec_oanum > 0 AND ec_oaqtadis > 0")
            For i = 0 To drdett.Length - 1
                ' With zero decimals (TrovaNdec(0) = 0), the unit value is truncated before being
                ' multiplied by ec_quant. Otherwise the total is truncated to two decimals.
                ' Example: value 100, quantity 3, ec_quant 2 gives 33 × 2 = 66 in the first case
                ' and Fix(6666.66) / 100 = 66.66 in the second.
                If oCldGsor.TrovaNdec(0) = 0 Then
                    drdett(i).Item("ec_oavaldis") = _
                        Fix(NTSCDec(drdett(i).Item("ec_oavaldis")) / NTSCDec(drdett(i).Item("ec_oaqtadis"))) _
                        * NTSCDec(drdett(i).Item("ec_quant"))
                Else
                    drdett(i).Item("ec_oavaldis") = _
                        Fix(((NTSCDec(drdett(i).Item("ec_oavaldis")) / NTSCDec(drdett(i).Item("ec_oaqtadis"))) * 100) * NTSCDec(drdett(i).Item("ec_quant"))) / 100
                End If
                ' After the value is rescaled, the released quantity and colli are set to the
                ' row's own quantity and colli.
                drdett(i).Item("ec_oaqtadis") = NTSCDec(drdett(i).Item("ec_quant"))
                drdett(i).Item("ec_oacoldis") = NTSCDec(drdett(i).Item("ec_colli"))
            Next
            ' 'S' rows are processed in ec_riga order.
            drdett = dttEC.Select("ec_oasalcon = 'S' AND ec_oanum > 0", "ec_riga")
            For i = 0 To drdett.Length - 1
                ' GetQuaevaOFA reads the origin row's situation. A new document passes number 0.
                ' The amounts this document already evaded come back in the ByRef decimals, and
                ' dttTmp1 receives QuaDiff, ColDiff, mo_valore and mo_flevas. A failed call aborts
                ' the whole realignment.
                If Not oCldGsor.GetQuaevaOFA(strDittaCorrente, _
                                            dttET.Rows(0).Item("et_tipork").ToString, _
                                            NTSCInt(dttET.Rows(0).Item("et_anno")), _
                                            dttET.Rows(0).Item("et_serie").ToString, _
                                            NTSCInt(IIf(bNew, 0, dttET.Rows(0).Item("et_numdoc"))), _
                                            drdett(i).Item("ec_oatipo").ToString, _
                                            NTSCInt(drdett(i).Item("ec_oaanno")), _
                                            drdett(i).Item("ec_oaserie").ToString, _
                                            NTSCInt(drdett(i).Item("ec_oanum")), _
                                            NTSCInt(drdett(i).Item("ec_oariga")), decQuaOFA, decQuaEvasa, _
                                            decColEvasa, decValEvasa, dttTmp1) Then
                    Return False
                End If
                ' If no origin data is returned, the row keeps its current released values.
                If dttTmp1.Rows.Count > 0 Then
                    strFlevas = NTSCStr(dttTmp1.Rows(0).Item("mo_flevas")).ToUpper
                    decQuaDiff = NTSCDec(dttTmp1.Rows(0).Item("QuaDiff"))
                    decColDiff = NTSCDec(dttTmp1.Rows(0).Item("ColDiff"))
                    decValDiff = NTSCDec(dttTmp1.Rows(0).Item("mo_valore"))
                    ' A negative residual, or an origin row flagged evaded (mo_flevas "S"), counts
                    ' as nothing left to release.
                    If decQuaDiff < 0 Or strFlevas = "S" Then
                        decQuaDiff = 0
                    End If
                    If decColDiff < 0 Or strFlevas = "S" Then
                        decColDiff = 0
                    End If
                    If decValDiff < 0 Or strFlevas = "S" Then
                        decValDiff = 0
                    End If
                    ' For a saved document, what it already released is added back, so its own
                    ' earlier share is not counted as consumed.
                    If Not bNew Then
                        'sommo quelle qui disimpegnate
                        decQuaDiff = decQuaDiff + decQuaEvasa
                        decColDiff = decColDiff + decColEvasa
                        decValDiff = decValDiff + decValEvasa
                    End If

                    'MODIFICA PERCHé SE ALLO STESSO =PROGRESSIVO LO SPEZZO IN TANTE RIGHE DI EC NON TORNAVA LA QUANTITA CORRETTA DA DISIMPEGNARE PER OGNI RIGO DI EC
                    'CHE è PROPORZIONALE A QUELLA DELL'ET
                    'Controllo che nella group non vi sia altro disimpegnato IN ALTRE RIGHE DI TMPEC
                    dttTmpGroupB.Clear()
                    ' Sums the released amounts of the 'C' rows that point to the same origin
                    ' type, year, series, number and line. The 'S' row then takes only what
                    ' remains. Example: residual 10 plus 4 already released here gives 14; if 'C'
                    ' rows already take 6, the 'S' row gets 8.
                    If Not oGroup.NTSGroupBy(dttEC, dttTmpGroupB, "Sum(ec_oaqtadis) AS QuaEvasa, Sum(ec_oacoldis) AS ColEvasa, " & _
                                                                     "Sum(ec_oavaldis) AS ValEvasa", _
                                                                     "ec_oatipo = " & CStrSQL(drdett(i).Item("ec_oatipo")) & " " & _
                                                                     "AND ec_oaanno = " & drdett(i).Item("ec_oaanno").ToString & " " & _
                                                                     "AND ec_oaserie = " & CStrSQL(drdett(i).Item("ec_oaserie")) & " " & _
                                                                     "AND ec_oanum = " & drdett(i).Item("ec_oanum").ToString & " " & _
                                                                     "AND ec_oariga = " & drdett(i).Item("ec_oariga").ToString & " " & _
                                                                     "AND ec_oasalcon = 'C'", "") Then
                        Return False
                    End If
                    If dttTmpGroupB.Rows.Count > 0 Then
                        decQuaDiff = decQuaDiff - NTSCDec(dttTmpGroupB.Rows(0).Item("QuaEvasa"))
                        decColDiff = decColDiff - NTSCDec(dttTmpGroupB.Rows(0).Item("ColEvasa"))
                        decValDiff = decValDiff - NTSCDec(dttTmpGroupB.Rows(0).Item("ValEvasa"))
                    End If
                    ' The result is written as computed, with no second clamp after the
                    ' subtraction.
                    drdett(i).Item("ec_oaqtadis") = decQuaDiff
                    drdett(i).Item("ec_oacoldis") = decColDiff
                    drdett(i).Item("ec_oavaldis") = decValDiff
                End If
            Next
            ' With bModTCO, and only when dttECTC has the ec_qtadis01 column, AggDisimpegnoTc also
            ' realigns the per-variant released quantities. Its failure makes the method fail.
            If bModTCO Then
                'PER LA PARTE x qVar SE SONO PRESENTI COLONNE CON LE QUANTITA AL DISIMPEGNO PER LE QVAR
                If dttECTC.Columns.Contains("ec_qtadis01") Then
                    'Devo lanciare anche la subr che riallinea le qtadis per le qvar
                    If Not AggDisimpegnoTc(dttET.Rows(0).Item("et_tipork").ToString, dttEC, dttECTC) Then
                        Return False
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Both temporary tables are cleared on every exit path, including early returns.
            dttTmp1.Clear()
            dttTmpGroupB.Clear()
        End Try
    End Function


#End Region

End Class
