' Extends the order and commitment business class with four jobs: recalculating the quantities
' still available on commitment-linked body rows, reversing a whole order or commitment, detecting
' concurrent edits through stored timestamps, and building a filter through the data layer. The
' database work is delegated to oCldGsor; these methods prepare keys, apply rules and report
' messages. AggDisimpegnoTc, CheckTimeStamp and ScriviMotransPerCreaNota work on the document
' already held in dttET (header) and dttEC (body). OrdStornaImportExport loads its own document
' through ApriOrdine and then checks those same tables. Errors pass through GestError and are
' either rethrown as NTSException or raised as a remote event, after which the function returns
' False or an empty string.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports SytaVan.CLDORGSOR
Imports System.Reflection
Imports SytaVan.CLE__DATA
Imports SytaVan.CLEORGBASE

Partial Public Class CLEORGSOR
	Inherits CLEMGDOCU


    'Questo metodo gestisce lo scarico delle conferme associate agli impegni.
    'In:
    '   strTipork = Tipo dell'ordine/impegno:
    '   dttIn = Datatable contenente EC associati al TC:
    '   dttInTC = Datatable contenente TC:
	Public Overridable Function AggDisimpegnoTc(ByVal strTipork As String, ByRef dttIn As DataTable, ByRef dttInTC As DataTable) As Boolean

        Dim oRowsEC() As DataRow = Nothing
        Dim oRowsConf() As DataRow = Nothing
        Dim oRowsTC() As DataRow = Nothing
        Dim nIdx As Integer = 0
        Dim nInd As Integer = 0
        Dim i As Integer = 0
        Dim dttRows As New DataTable
        ' Both arrays are used at indexes 1 to 24, matching the two-digit suffixes 01..24 of the
        ' ec_quantNN, ec_qtadisNN and QuaDiffNN columns; index 0 is never read.
        Dim decScar(25) As Decimal
        Dim decQuaResComp(25) As Decimal
        Dim strFLevas As String = ""

        Try

            'CERCO LE CONFERME CLIENTE ASSOCIATE ED IL TC 
            oRowsEC = dttIn.Select("xxo_codtagl <> 0 AND ec_oasalcon = 'C' AND ec_oanum > 0 AND ec_oaqtadis > 0")
            ' First pass: each confirmation row ('C') still tied to a commitment with quantity to
            ' draw has its TC row reset so that every residual column equals the full quantity.
            ' The balance pass below subtracts these values, so it must run after this loop.
            For nIdx = 0 To oRowsEC.Length - 1
                Dim oRowEC As DataRow = oRowsEC(nIdx)
                ' Rows are matched on ec_riga and only the first match is written.
                oRowsTC = dttInTC.Select("ec_riga = " & oRowEC("ec_riga").ToString)
                If oRowsTC.Length > 0 Then
                    i = 1
                    ' Runs for i = 1 to 24; the loop stops as soon as i reaches 25.
                    Do Until i >= 25
                        oRowsTC(0)("ec_qtadis" & i.ToString("00")) = NTSCDec(oRowsTC(0)("ec_quant" & i.ToString("00")))
                        i = i + 1
                    Loop
                End If
                oRowEC = Nothing
            Next nIdx

            'CERCO LA CONFERMA SALDO AD IMPEGNO 
            oRowsEC = dttIn.Select("xxo_codtagl <> 0 AND ec_oasalcon = 'S' AND ec_oanum > 0", "ec_riga")
            ' Second pass, in ec_riga order: for each balance row ('S') the amount still available
            ' on the linked commitment line is read from the database, and the residuals of its
            ' confirmations are then taken away.
            For i = 0 To oRowsEC.Length - 1
                ' The header key is sent with document number 0 when bNew is set. decScar and
                ' dttRows come back filled from this call, and a False return stops the whole
                ' update with False.
                Dim oRowSaldo As DataRow = oRowsEC(i)

                'IN QUESTO CASO LEGGO IL FLAG CHE INDICA L'EFFETTIVA EVASIONE DELL'IMPEGNO (QUANTITA')
                If Not oCldGsor.GetQuaevaOFAtc(strDittaCorrente, dttET.Rows(0)("et_tipork").ToString, NTSCInt(dttET.Rows(0)("et_anno")), dttET.Rows(0)("et_serie").ToString, NTSCInt(IIf(bNew, 0, dttET.Rows(0)("et_numdoc"))), _
                                               oRowSaldo("ec_oatipo").ToString, NTSCInt(oRowSaldo("ec_oaanno")), oRowSaldo("ec_oaserie").ToString, NTSCInt(oRowSaldo("ec_oanum")), NTSCInt(oRowSaldo("ec_oariga")), decScar, dttRows) Then
                    Return False
                End If

                If dttRows.Rows.Count > 0 Then

                    ' The flag is upper-cased, so 's' and 'S' both mark the commitment line as
                    ' delivered.
                    strFLevas = NTSCStr(dttRows.Rows(0)("FLEVAS")).ToUpper

                    'VADO AD AGGIORNARE LE QUANTITA' AVANZATE
                    For nInd = 1 To 24
                        ' Negative differences are clamped to 0, and a delivered line sets all 24
                        ' values to 0. For example, QuaDiff03 = -2 gives 0, while QuaDiff03 = 5
                        ' stays 5 unless FLEVAS is 'S'.
                        decQuaResComp(nInd) = NTSCDec(dttRows.Rows(0)("QuaDiff" & nInd.ToString("00")))

                        'Se la riga è provenuta da conferma ad impegno ed è già evasa allora lascio tutto a 0
                        If decQuaResComp(nInd) < 0 Or strFLevas = "S" Then
                            decQuaResComp(nInd) = 0
                        End If
                    Next nInd

                    'in caso di variazione sommo esplicitamente quanto si scarica dall'ordine al momento di ricalcolare la qta aggiornata
                    If Not bNew Then
                        ' When an existing document is being changed, the quantity it already
                        ' draws from the commitment (decScar) is added back. For example, a
                        ' residual of 5 plus 3 already drawn makes 8 available before the
                        ' confirmations are counted.
                        For nInd = 1 To 24
                            decQuaResComp(nInd) = decQuaResComp(nInd) + decScar(nInd)
                        Next
                    End If

                    ' CERCO LA CONFERMA AD IMPEGNO ASSOCIATA 
                    oRowsConf = dttIn.Select("ec_oatipo = " & CStrSQL(oRowsEC(i)("ec_oatipo")) & " AND ec_oaanno = " & oRowsEC(i)("ec_oaanno").ToString & " AND ec_oaserie = " & CStrSQL(oRowsEC(i)("ec_oaserie")) & " AND ec_oanum = " & oRowsEC(i)("ec_oanum").ToString & " AND ec_oariga = " & oRowsEC(i)("ec_oariga").ToString & " AND ec_oasalcon = 'C'")
                    ' VADO AD AGGIORNARE I TC 
                    For nIdx = 0 To oRowsConf.Length - 1

                        ' Each confirmation of the same commitment line (same type, year, series,
                        ' number and line) subtracts the residual set for it in the first pass.
                        ' Continuing the example, confirmations of 2 and 1 leave 8 - 2 - 1 = 5.
                        oRowsTC = dttInTC.Select("ec_riga = " & oRowsConf(nIdx)("ec_riga").ToString)
                        For nInd = 1 To 24
                            decQuaResComp(nInd) = decQuaResComp(nInd) - NTSCDec(oRowsTC(0)("ec_qtadis" & nInd.ToString("00")))
                        Next nInd
                    Next nIdx

                    'CERCO LA RIGA DEL TC CHE STO ELABORANDO
                    oRowsTC = dttInTC.Select("ec_riga = " & oRowsEC(i)("ec_riga").ToString)
                    ' No clamp follows the subtractions, so the balance row receives whatever is
                    ' left, including values below zero.
                    If oRowsTC.Length > 0 Then
                        For nInd = 1 To 24
                            oRowsTC(0)("ec_qtadis" & nInd.ToString("00")) = decQuaResComp(nInd)
                        Next nInd
                    End If
                End If

                oRowSaldo = Nothing
            Next i

            'Fine OK
            Return True

        Catch Err As System.Exception

            ' If the caller asked for rethrow the error leaves as NTSException; otherwise it is
            ' raised as a remote event and the function ends without a Return, so it yields False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))

        Finally
            ' The same table is passed to every GetQuaevaOFAtc call in the loop and is cleared
            ' only here, on every exit.
            dttRows.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Reverses one order or commitment identified by company, type, year, series and number, and
    ''' records each step in the reversal log; with bMsg set, the outcome is also shown through
    ''' remote events. It returns False for production types H and Y, for documents with
    ''' project-management movements when that module is enabled, for missing documents and for
    ''' documents without body rows.
    ''' </summary>
    Public Overridable Function OrdStornaImportExport(ByVal strDitta As String, ByVal strTipoRk As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal bMsg As Boolean) As Boolean

        Dim bOk As Boolean
        Dim bPM As Boolean
        Dim bExt As Boolean
        Dim dtt As New DataTable
        Dim strMsg As String = ""
        Dim strDescrTipork As String = ""

        Try

            'Inizializzo il file di Log dello storno documenti
            If Not LogStart("OrdStorna") Then
                Return False
            End If

            LogWrite("--> " & CStr(Now) & oApp.Tr(Me, 129381688591250000, " chiamata metodo OrdStorna: operazione di storno ordini/impegni"))

            Dim strSI As String = oApp.Tr(Me, 129381689270781250, "vero")
            Dim strNO As String = oApp.Tr(Me, 129381689346562500, "falso")
            'Salvo i parametri nel file di log
            strMsg = oApp.Tr(Me, 129381688714843750, "Il ricalcolo è stato lanciato con i seguenti parametri:" & vbNewLine & "     . Tipo record: '|" & strTipoRk & "|'" & vbNewLine & "     . anno: |" & nAnno & vbNewLine & "|     . serie: '|" & strSerie & "|'" & vbNewLine & "     . numero: |" & lNumord & vbNewLine & "|     . flag messaggi: ") & NTSCStr(IIf(bMsg, strSI, strNO))

            LogWrite(strMsg)

            'Formatto la stringa da usarsi nel caso di messaggio di errore per evidenziare la tipologia di documento
            Select Case strTipoRk
                Case "$"
                    strDescrTipork = oApp.Tr(Me, 129381689556875000, "Ordine fornitore aperto")
                Case "H"
                    strDescrTipork = oApp.Tr(Me, 129381689782343750, "Ordine di produzione")
                Case "O"
                    strDescrTipork = oApp.Tr(Me, 129381689795468750, "Ordine fornitore")
                Case "Q"
                    strDescrTipork = oApp.Tr(Me, 129381689803593750, "Preventivo")
                Case "R", "#"
                    strDescrTipork = oApp.Tr(Me, 129381689810000000, "Impegno cliente")
                Case "V"
                    strDescrTipork = oApp.Tr(Me, 129381689818593750, "Impegno cliente aperto")
                Case "X"
                    strDescrTipork = oApp.Tr(Me, 129381689825625000, "Impegno di trasferimento")
                Case "Y"
                    strDescrTipork = oApp.Tr(Me, 129381689838281250, "Impegno di produzione")
            End Select

            strMsg = ""
            'I documenti di produzione non possono essere ricalcolati
            If strTipoRk = "H" Or strTipoRk = "Y" Then
                strMsg = oApp.Tr(Me, 129381689974062500, "L'ordine/impegno è di tipo '|" & strDescrTipork & "|' quindi non calcolabile." & vbNewLine & "    Elaborazione non effettuata.")
                LogWrite(strMsg, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                Return False
            End If

            'Verifico l'abilitazione della produzione
            If (ModuliDittaDitt(strDitta) And 131072) <> 0 Then
                bPM = True
            Else
                bPM = False
            End If

            'Verifico l'abilitazione dell'estensione 'agganci'
            If (ModuliExtDittaDitt(strDitta) And 4) <> 0 Then
                bExt = True
            Else
                bExt = False
            End If

            'Lo storno è possibile se non esistono passaggi in produzione e se la produzione è attiva
            If bPM Then

                ' CheckPM returns a count in the Records column of dtt, and any count other than
                ' zero blocks the reversal. Without the production module this check is skipped.
                If Not oCldGsor.CheckPM(strDitta, strTipoRk, nAnno, strSerie, lNumord, dtt) Then Return False

                If Not NTSCInt(dtt.Rows(0)("Records")) = 0 Then
                    strMsg = oApp.Tr(Me, 129381692950156250, "Questo ordine/impegno di tipo '|" & strDescrTipork & "|'" & vbNewLine & "    movimenta attività del Project Management" & vbNewLine & "    pertanto non è possibile effettuare un ricalcolo.")
                    LogWrite(strMsg, True)
                    If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                    Return False
                End If
            End If

            'Verifico se carico un impegno da conferma da associare ad un impegno
            Select Case strTipoRk
                Case "Q", "R", "#", "Y", "X", "V"
                    bOk = True
                Case Else
                    bOk = False
            End Select

            'Chiamo l'applicativo
            If Not ApriOrdine(strDitta, False, strTipoRk, nAnno, strSerie, lNumord, dsShared) Then Return False

            'Se non trovo l'ordine esco
            If dttET.Rows.Count = 0 Then
                ' A series equal to a single space is left out of the displayed number; any other
                ' series is shown as "series/number".
                strMsg = oApp.Tr(Me, 129381695129687500, "Ordine/impegno di tipo '|" & strDescrTipork & "|'" & vbNewLine & "    anno: |" & nAnno & "|, numero: |" & NTSCStr(IIf(strSerie <> " ", strSerie & "/", "")) & lNumord & "| inesistente." & vbNewLine & "    Elaborazione non effettuata.")
                LogWrite(strMsg, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                Return False
            End If

            'Se non si ha accesso al corpo esco
            If dttEC.Rows.Count = 0 Then
                strMsg = oApp.Tr(Me, 129381695715781250, "Questo ordine/impegno di tipo '|" & strDescrTipork & "|'" & vbNewLine & "    non possiede righe nel corpo." & vbNewLine & "    Elaborazione non effettuata.")
                LogWrite(strMsg, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                Return False
            End If

            'Eseguo lo storno dei documenti
            If Not oCldGsor.OrdStornaImportExport(strDittaCorrente, bExt, strTipoRk, nAnno, strSerie, lNumord, strMsg) Then
                ' The message filled in by the data layer is shown and logged as it is.
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsg))
                LogWrite(strMsg)
                Return False
            End If

            strMsg = oApp.Tr(Me, 129381702250937500, "Storno ordine/impegno di tipo '|" & strDescrTipork & "|'" & vbNewLine & "    anno: |" & nAnno & "|, numero: |" & NTSCStr(IIf(strSerie <> " ", strSerie & "/", "")) & lNumord & vbNewLine & "|    effettuato regolarmente.")

            If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsg))
            LogWrite(strMsg)
            Return True

        Catch Err As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))

        Finally

            ' Runs on every exit, early returns included. If the log holds entries and messages
            ' are enabled, the log is stopped and the user may open it in Notepad; the file is
            ' named after the class and the current user.
            If nCountLog > 0 Then
                If bMsg Then
                    LogStop()
                    strMsg = oApp.Tr(Me, 129381095913691033, "Esistono dei messaggi nel file di log dello storno documenti." & vbNewLine & "Visualizzare il file?")
                    Dim oEv As New NTSEventArgs("MSG_YESNO", strMsg)
                    ThrowRemoteEvent(oEv)
                    If oEv.RetValue = "YES" Then
                        Shell("notepad.exe """ & Me.GetType.Name & "_" & oApp.User.Nome & ".log""", vbNormalFocus)
                    End If
                End If
            End If
        End Try
    End Function

    Public Overridable Function CheckTimeStamp(ByVal strState As String) As Boolean

        ' Compares the et_ultagg value loaded with the header against the timestamp now in the
        ' database. For type H it also compares dtTimeStampDocY with the current timestamp of the
        ' Y document that has the same year, series and number. strState "D" selects the delete
        ' wording and any other value the save wording. A mismatch raises the message and returns
        ' False.
        Try

            'Controllo se è cambiato il TimeStamp dell'Ordinato
            If NTSCDate(dttET.Rows(0)("et_ultagg")) <> oCldGsor.GetTimeStampTestord(strDittaCorrente, NTSCStr(dttET.Rows(0)("et_tipork")), NTSCInt(dttET.Rows(0)("et_anno")), NTSCStr(dttET.Rows(0)("et_serie")), NTSCInt(dttET.Rows(0)("et_numdoc"))) Then
                If strState = "D" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523808025230000, "L'ordine che si cerca di eliminare è stato modificato da un altro utente o sessione. E' possibile solo ripristinare.")))
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523810613114000, "L'ordine che si cerca di salvare è stato modificato da un altro utente o sessione. E' possibile solo ripristinare.")))
                End If
                Return False
            End If

            If NTSCStr(dttET.Rows(0)("et_tipork")) = "H" Then

                If dtTimeStampDocY <> oCldGsor.GetTimeStampTestord(strDittaCorrente, "Y", NTSCInt(dttET.Rows(0)("et_anno")), NTSCStr(dttET.Rows(0)("et_serie")), NTSCInt(dttET.Rows(0)("et_numdoc"))) Then
                    If strState = "D" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523811414174000, "L'ordine (IMPEGNO DI PRODUZIONE) che si cerca di eliminare è stato modificato da un altro utente o sessione. E' possibile solo ripristinare.")))
                    Else
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523811401070000, "L'ordine (IMPEGNO DI PRODUZIONE) che si cerca di salvare è stato modificato da un altro utente o sessione. E' possibile solo ripristinare.")))
                    End If
                    Return False
                End If
            End If

            Return True

        Catch Err As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))

        End Try

    End Function

    Public Overridable Function ScriviMotransPerCreaNota(ByVal lIIMotrans As Integer) As Boolean
        Try

            ' Passes the loaded body table dttEC to the data layer together with the current
            ' company and the given transport-reason value.
            Return oCldGsor.ScriviMotransPerCreaNota(strDittaCorrente, lIIMotrans, dttEC)

        Catch Err As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))

        End Try
    End Function

    Public Overridable Function GetWhereHlof(ByVal lContoLead As Integer) As String
        Try

            ' This overload sends 0 as nValuta to the two-parameter version.
            Return GetWhereHlof(lContoLead, 0)

        Catch Err As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))

            Return ""

        End Try

    End Function

    Public Overridable Function GetWhereHlof(ByVal lContoLead As Integer, ByVal nValuta As Integer) As String
        Dim oResult As Object
        Dim aParam As ArrayList

        Try

            oResult = Nothing
            ' Parameters are packed in declaration order, so a custom handler for this method
            ' receives (lContoLead, nValuta). When it takes over the call, its result converted to
            ' a string replaces the data-layer filter.
            aParam = New ArrayList(New Object() {lContoLead, nValuta})

            'Controllo se ho una chiamata custom al metodo.
            'CUSTOM CALL
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod, aParam, oResult) Then
                Return NTSCStr(oResult)
            End If

            'Chiamo l'metodo base
            'BASE CALL
            Return oCldGsor.GetWhereHlof(strDittaCorrente, lContoLead, nValuta)


        Catch Err As Exception

            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))

            ' Reached only when the error was not rethrown, so callers get an empty filter.
            Return ""

        End Try

    End Function

End Class
