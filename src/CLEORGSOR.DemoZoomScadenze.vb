' Implements part of an order-management class: an edit cycle for the "DEMO" table of
' dsDemoShared, code checks for accounts and bolla/fattura types, order zoom searches passed on to
' oCldGsor, and the opening of payment installments on the first dttET row. Column edits pass
' through DemoBeforeColUpdate and then DemoAfterColUpdate, which share strDemoPrevCelValue to spot
' unchanged values. They set bDemoHasChanges, which DemoSalva and DemoRipristina reset. Per-column
' logic is found by reflection from the column name, e.g. DemoAfterColUpdate_ec_colli. Every Catch
' except DemoRipristina's either rethrows as NTSException or raises a remote event, chosen by
' GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Reflection

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_TO_SRV

Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU

#Region "Dichiarazioni"

    ' --- Riferimenti ai DB manager

    ' --- Demo

        '--- Variabili di WorkSpace per l'applicazione
    '---- variabile utilizzata per gli studio associati 
    '--- e per i consulenti commerciali. Per la ricerca
    '--- degli ordini quando l'opzione CRM e' attiva non sarra'
    '--- preso in considerazione il filtro Cliente/fornitore

#End Region ' Dichiarazioni

#Region "Demo"

    ''' <summary>
    ''' nRow indexes the rows that match strFilter, not the whole table. Any exception, such as nRow
    ''' past the number of matches, is swallowed: the result stays False and bDemoHasChanges keeps
    ''' its value.
    ''' </summary>
    Public Overridable Function DemoRipristina(ByVal nRow As Integer, ByVal strFilter As String) As Boolean
        Try
            dsDemoShared.Tables("DEMO").Select(strFilter)(nRow).RejectChanges()
            bDemoHasChanges = False
            DemoRipristina = True
        Catch exc As Exception
        End Try
    End Function
    ''' <summary>
    ''' With bDelete True the pre-save checks are skipped. If DemoTestPreSalva fails, Exit Function
    ''' returns False and the changes stay pending.
    ''' </summary>
    Public Overridable Function DemoSalva(ByVal bDelete As Boolean) As Boolean
        Try
            ' Effettua eventuali controlli pre-committ
            If bDelete = False Then
                If DemoTestPreSalva() = False Then Exit Function
            End If
            ' AcceptChanges commits every pending row of the DEMO table, not just the current one.
            dsDemoShared.Tables("DEMO").AcceptChanges()
            bDemoHasChanges = False
            DemoSalva = True
        Catch ex As Exception
            ' Thrown when the caller wants exceptions; otherwise the message goes out as a remote
            ' event and the function returns its default (False here).
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    Public ReadOnly Property DemoRecordIsChanged() As Boolean
        Get
            DemoRecordIsChanged = bDemoHasChanges
        End Get
    End Property
    ''' <summary>
    ''' When the proposed value equals the current one, the column name plus ";" overwrites
    ''' strDemoPrevCelValue. DemoAfterColUpdate then finds that marker and leaves the record clean,
    ''' so a no-op edit such as ESC does not set bDemoHasChanges.
    ''' </summary>
    Public Overridable Sub DemoBeforeColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim oMethod As MethodInfo, strErr As String = ""
        Dim strFunctionName As String

        Try

            ' Se il valore della cella non e' cambiato esce senza fare nulla
            If ValoriUguali(e.ProposedValue.ToString(), e.Row.Item(e.Column.ColumnName).ToString()) Then
                strDemoPrevCelValue = e.Column.ColumnName.ToUpper + ";"
                Exit Sub
            End If

            ' Controlli di compatibilita' del valore della colonna
            If CheckCellaShort(e, strErr) = False Then Throw New NTSException(strErr)

            ' Invoco il metodo per la colonna
            strFunctionName = "DemoBeforeColUpdate_" + e.Column.ColumnName.ToLower
            oMethod = Me.GetType().GetMethod(strFunctionName)
            If Not (oMethod Is Nothing) Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If

        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub
    Public Overridable Sub DemoAfterColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim oMethod As MethodInfo, strFunctionName As String

        Try

            ' Se la chiave precedente e' uguale, significa che e' stato premuto ESC
            ' quindi corrispondentemente puoi resettare il DirtyFlag
            If strDemoPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";") > -1 Then
                strDemoPrevCelValue = strDemoPrevCelValue.Remove(strDemoPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            Else
                bDemoHasChanges = True
            End If

            ' Notifies the other side that a cell changed, passing table and column joined by "§",
            ' e.g. "DEMO§EC_COLLI".
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName + "§" + e.Column.ColumnName))

            ' !NOTE! L'EndEdit non scatena l'evento DocColChanged
            ' quindi devo invocarne uno manualmente. Lo faccio per inizializzare le
            ' colonne MemoXYZ in Update
            e.Row.EndEdit()

            'Salvataggio dei dati del record
            e.Row.EndEdit()

            ' Invoca il metodo dell'utente (se dichiarato)
            strFunctionName = "DemoAfterColUpdate_" + e.Column.ColumnName.ToLower
            ' Same reflection lookup as in DemoBeforeColUpdate, with the "DemoAfterColUpdate_"
            ' prefix. The Boolean returned by the hook is ignored.
            oMethod = Me.GetType().GetMethod(strFunctionName)
            If Not (oMethod Is Nothing) Then
                oMethod.Invoke(Me, New Object() {sender, e})
            End If
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Keeps ec_quant in step with ec_colli. Codes "D" and "M" copy colli straight into quantity.
    ''' Other items are converted through ConvQuantUMP using the unit, the three measures and
    ''' oApp.NDecQta decimals. A failed conversion sets quantity to 0.
    ''' </summary>
    Public Overridable Function DemoAfterColUpdate_ec_colli(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        Try
            Dim nqta As Decimal = 0
            Dim strerr As String = ""
            ' Articolo Descrittivo o Macro: quantita' = colli
            If e.Row.Item("ec_codart").ToString = "D" Or e.Row.Item("ec_codart").ToString = "M" Then
                e.Row("ec_quant") = e.Row.Item("ec_colli")
            Else
                'devo ricalcolare la quantità, nel caso, per quanto riguarda articoli con unità multipla
                If CType(oCleComm, CLELBMENU).ConvQuantUMP(strDittaCorrente, e.Row.Item("ec_codart").ToString, e.Row.Item("ec_unmis").ToString, NTSCDec(e.Row.Item("ec_colli")), _
                                                           NTSCDec(e.Row.Item("ec_misura1")), NTSCDec(e.Row.Item("ec_misura2")), NTSCDec(e.Row.Item("ec_misura3")), _
                                                           nqta, False, strerr, oApp.NDecQta, _
                                                           ".", ".", -1, ".", -1, ".", ".") Then
                    e.Row("ec_quant") = nqta
                Else
                    e.Row("ec_quant") = 0
                End If
                ' strerr is reported whenever ConvQuantUMP filled it, even if the conversion
                ' succeeded.
                If Not strerr = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", strerr))
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Function

    Public Overridable Function DemoTestPreSalva() As Boolean
        Dim i As Integer = 0
        Dim oRows As DataRow()
        Try

            ' Passing Nothing for filter and sort takes every row in the Added or ModifiedCurrent
            ' state; Deleted rows are excluded.
            oRows = dsDemoShared.Tables("DEMO").Select(Nothing, Nothing, DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)

            For i = 0 To oRows.Length - 1

            Next i

            ' The result is True whenever no exception occurs. False is assigned only in the
            ' Catch, and only when the error was not rethrown.
            DemoTestPreSalva = True
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
            DemoTestPreSalva = False
        End Try
    End Function

#End Region ' Demo

#Region "Validate"

    Public Overridable Function Bnorseor_edConto_Validated(ByVal nCod As Integer, ByRef strDescr As String) As Boolean
        Dim bTrovato As Boolean = False
        Dim oTbl As New DataTable
        Try
            ' Zero means "no account": the description is cleared and the value accepted without a
            ' lookup.
            If nCod = 0 Then
                strDescr = ""
                Return True
            End If
            ' ValCodiceDb fills strDescr and the ANAGRA row into oTbl. That row is needed below to
            ' read an_tipo.
            bTrovato = oCldGsor.ValCodiceDb(nCod.ToString, strDittaCorrente, "ANAGRA", "N", strDescr, oTbl)
            If Not bTrovato Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128602583906093750, "Codice conto |'" & nCod.ToString & "'| inesistente")))
                Return False
            Else
                ' An account whose an_tipo is "S" is found but still rejected.
                If oTbl.Rows(0).Item("an_tipo").ToString = "S" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128602583976250000, "Il codice conto non può essere un sottoconto")))
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally
            ' Clear runs on every exit path, including the early Return for zero.
            oTbl.Clear()
        End Try
    End Function

    Public Overridable Function Bnorseor_edTipoBf_Validated(ByVal nCod As Integer, ByRef strDescr As String) As Boolean
        Dim bTrovato As Boolean = False
        Try
            ' As for the account, zero is accepted as "no type" with an empty description.
            If nCod = 0 Then
                strDescr = ""
                Return True
            End If
            bTrovato = oCldGsor.ValCodiceDb(nCod.ToString, strDittaCorrente, "TABTPBF", "N", strDescr)
            If Not bTrovato Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128602584562343750, "Codice tipo bolla/fattura |'" & nCod.ToString & "'| inesistente")))
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

#End Region ' Validate

#Region "Zoom Ordini"

    Public Overridable Function ZoomSeor(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lContoDa As Integer, ByVal lContoA As Integer, ByVal strDataDa As String, ByVal strDataA As String, ByVal strDatConsDa As String, ByVal strDatConsA As String, ByVal strEvaso As String, ByVal strRiferim As String, ByVal strDitta As String) As DataSet
        Try
            Dim oParArray As New ArrayList(New Object() {strTipork, nAnno, strSerie, lContoDa, lContoA, strDataDa, strDataA, strDatConsDa, strDatConsA, strEvaso, strRiferim, strDitta})
            Dim oResult As Object = Nothing
            ' The arguments are packed in declaration order so a custom implementation can take
            ' over. Only when none handles the call does the 14-parameter overload run, with both
            ' extended WHERE filters empty.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, oParArray, oResult) Then
                ZoomSeor = CType(oResult, System.Data.DataSet)
            Else
                ZoomSeor = ZoomSeor(strTipork, nAnno, strSerie, lContoDa, lContoA, strDataDa, strDataA, strDatConsDa, strDatConsA, strEvaso, strRiferim, strDitta, "", "")
            End If
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
            Return Nothing
        End Try
    End Function
    Public Overridable Function ZoomSeor(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lContoDa As Integer, ByVal lContoA As Integer, ByVal strDataDa As String, ByVal strDataA As String, ByVal strDatConsDa As String, ByVal strDatConsA As String, ByVal strEvaso As String, ByVal strRiferim As String, ByVal strDitta As String, ByVal strWhereFiltriEstesi As String, ByVal strWhereFiltriEstesiRighe As String) As DataSet
        Try
            ' Besides the search arguments, the data layer receives this instance's state:
            ' strBlocco, strSospeso, the CRM flags and nSedoCodageAccdito.
            ZoomSeor = oCldGsor.ZoomSeor(strTipork, nAnno, strSerie, lContoDa, lContoA, strDataDa, strDataA, strDatConsDa, strDatConsA, strEvaso, strRiferim, strDitta, strBlocco, strSospeso, bModuloCRM, bIsCRMUser, nSedoCodageAccdito, strWhereFiltriEstesi, strWhereFiltriEstesiRighe)
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
            Return Nothing
        End Try
    End Function

    ' --- Dato il codice ditta ritorna lo studio associato 
    '--- per il non inserimento e la ricerca dei saldi
    '--- Viene considerato il primo record nel caso in cui
    '--- lo stesso codice ditta risulti piu' volte assegnato
    '--- al solito o a piu' studi associati
    ' -------------------------------------------------------
    Public Overridable Function RitornaCodcageAccdito() As Integer
        Try
            ' On a reported (not rethrown) error, the function returns the Integer default 0.
            Return oCldGsor.RitornaCodcageAccdito(strDittaCorrente)
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

#End Region ' ZoomSeor

#Region "Scadenze"

    Public Overridable Function ApriScadenze() As Boolean
        Dim oTbl As New DataTable
        Dim nRata As Integer = 0
        Try
            ' Installments can be computed only after a payment code is set. Otherwise all eight
            ' installment slots are reset and False is returned.
            If NTSCInt(dttET.Rows(0).Item("et_codpaga")) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130904195471978111, "Attenzione!" & vbCrLf & "Inserire il codice pagamento prima di visualizzare le rate delle scadenze.")))
                ' Slots are numbered 1 to 8 in the column names, e.g. nRata = 3 resets
                ' et_tippaga_3, et_datsca_3, et_impsca_3 and et_impscav_3. The date becomes DBNull
                ' and the other fields become 0.
                For nRata = 1 To 8
                    dttET.Rows(0).Item("et_tippaga_" & nRata.ToString) = 0
                    dttET.Rows(0).Item("et_datsca_" & nRata.ToString) = DBNull.Value
                    dttET.Rows(0).Item("et_impsca_" & nRata.ToString) = 0
                    dttET.Rows(0).Item("et_impscav_" & nRata.ToString) = 0

                Next
                Return False
            End If

            ' Controllo sul tipo Bolla/Fattura
            oCldGsor.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_tipobf")).ToString, strDittaCorrente, "TABTPBF", "N", "", oTbl)
            If oTbl.Rows.Count = 0 Then

                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669125857031250, "Attenzione!" & vbCrLf & "Il codice Tipo Bolla/Fattura inserito non è valido.")))
                For nRata = 1 To 8
                    dttET.Rows(0).Item("et_tippaga_" & nRata.ToString) = 0
                    dttET.Rows(0).Item("et_datsca_" & nRata.ToString) = DBNull.Value
                    dttET.Rows(0).Item("et_impsca_" & nRata.ToString) = 0
                    dttET.Rows(0).Item("et_impscav_" & nRata.ToString) = 0

                Next
                Return False
            End If

            ' The actual schedule comes from CalcolaScadenzeStandard; its failure is passed
            ' through as False.
            If Not CalcolaScadenzeStandard(False) Then Return False

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally
            ' oTbl is cleared and disposed on every path, including the early returns.
            oTbl.Clear()
            oTbl.Dispose()
        End Try
    End Function

#End Region ' Scadenze

    ''' <summary>
    ''' dsCastShared keeps a reference to the caller's DataSet, not a copy. AcceptChanges therefore
    ''' marks the caller's rows unchanged, so later change tracking starts from this point.
    ''' </summary>
    Public Overridable Function CastApri(ByRef dsCast As DataSet) As Boolean
        Try
            dsCastShared = dsCast
            dsCastShared.AcceptChanges()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function

End Class
