' Handles header column changes for an order document and saves the whole order. The
' BeforeColUpdate handlers check or rewrite e.ProposedValue before it is stored: they ask the user
' through ThrowRemoteEvent, look up codes, or put back the row's current value to reject a change.
' The promotion date and time handlers share bNoCambioDataContratto with their AfterColUpdate
' counterparts, so a refused change skips the contract reload. SalvaOrdine runs the checks, stamps
' the header and the rows, calls oCldGsor.SalvaOrdine, rolls the stamp back if that fails, shows
' any returned message, and finally calls the SalvaOrdine_Pers hook.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLA_BASEP
Imports SytaVan.CLC_PUBLIC
Imports SytaVan.CLN__APP
Imports SytaVan.CLN_RIGHE
Imports System.Math

Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Asks whether the new delivery date should also go to the rows, with a different question
    ''' when et_tipork is "H". On YES it passes the proposed value to CambioDatiTestataInGriglia as
    ''' its eighth argument, with zeros and empty strings for the others. The header keeps the new
    ''' date whatever the answer, because the proposed value is never reverted.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_datcons(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_datcons = False

        Try
            ' If dttEC has no rows, no question is asked and the change is simply accepted.
            If dttEC.Rows.Count > 0 Then
                Dim myMSG As NTSEventArgs
                If dttET.Rows(0).Item("et_tipork").ToString <> "H" Then
                    myMSG = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127791956594531250, "Modificare la data di consegna su tutte le righe di questo documento?"))
                Else
                    myMSG = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128588727908125000, "Modificare la data di consegna su tutte le righe di questo ordine di produzione (comprese le righe degli impegni di produzione/lavorazioni collegate)?"))
                End If

                ThrowRemoteEvent(myMSG)
                ' RetValue is read straight after the event is raised. Any answer other than
                ' "YES", including no answer at all, leaves the rows untouched.
                If myMSG.RetValue = "YES" Then
                    CambioDatiTestataInGriglia(0, 0, 0, 0, 0, 0, "", e.ProposedValue.ToString, "")
                End If
            End If
            BeforeColUpdate_TESTA_et_datcons = True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Passes the proposed series through TestSerieMaxLen and writes the result back only when it
    ''' differs, so the stored value is always the one TestSerieMaxLen returns.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_alfpar(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_alfpar = False


        Dim strSerie As String = ""

        Try
            strSerie = TestSerieMaxLen(NTSCStr(e.ProposedValue))

            If strSerie <> NTSCStr(e.ProposedValue) Then
                e.ProposedValue = strSerie
            End If
            BeforeColUpdate_TESTA_et_alfpar = True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try

    End Function

    ''' <summary>
    ''' A proposed 0 clears the person and its description. Any other code is looked up in ORGANIG
    ''' for strDittaCorrente. The change is rejected if the code is not found or if its og_conto
    ''' differs from the row's et_conto: for example, og_conto 1001 against et_conto 1002 is
    ''' rejected.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_organig(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_organig = False

        Dim dt As New DataTable

        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row.Item("xx_organig") = ""
                Return True
            End If

            Dim strErr As String = ""
            oCldGsor.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "ORGANIG", "S", strErr, dt)

            If dt.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130474639785441882, "La persona non esiste")))
                ' Putting the row's current value back into ProposedValue cancels the change
                ' without raising an error, so the row stays as it was.
                e.ProposedValue = e.Row.Item("et_organig")
                Exit Function
            End If

            If NTSCInt(dt.Rows(0).Item("og_conto")) <> NTSCInt(e.Row.Item("et_conto")) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130474640355904363, "Questa persona lavora per un'altra azienda.")))
                e.ProposedValue = e.Row.Item("et_organig")
                Exit Function
            End If
            ' The description is og_descont and og_descont2 joined by a space and trimmed, so
            ' "ABC" with an empty second part gives "ABC" with no trailing space.
            e.Row.Item("xx_organig") = (NTSCStr(dt.Rows(0).Item("og_descont")) & " " & NTSCStr(dt.Rows(0).Item("og_descont2"))).Trim

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' ValidaContratto returns the value to store, and it becomes the new ProposedValue. It
    ''' receives the row, the code and the pair of column names (code column and description column)
    ''' to work on.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_codtes(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_codtes = False

        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "et_codtes", "xx_codtes")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the et_codtes handler, using the second column pair. The handlers for slots 3
    ''' to 6 differ only in the column names they pass.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_codtes2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_codtes2 = False

        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "et_codtes2", "xx_codtes2")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codtes3(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_codtes3 = False

        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "et_codtes3", "xx_codtes3")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codtes4(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_codtes4 = False

        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "et_codtes4", "xx_codtes4")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codtes5(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_codtes5 = False

        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "et_codtes5", "xx_codtes5")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    Public Overridable Function BeforeColUpdate_TESTA_et_codtes6(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_codtes6 = False

        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "et_codtes6", "xx_codtes6")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' The user is asked only when bModCCC is set and dttEC has rows; otherwise the change is
    ''' accepted without touching the flag, so the After handler reloads contracts. On refusal the
    ''' old date is put back and bNoCambioDataContratto is set, so the After handler skips the
    ''' reload. The function returns True after either answer.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_datpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_datpromo = False

        Try
            If bModCCC = False Then Return True
            If dttEC.Rows.Count = 0 Then Return True

            Dim myMSG As New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130597599410480073, "Il cambio della data promozione comporterà il caricamento dei contratti validi a quella data e l'annullamento delle promozioni precedentemente applicate." & vbCrLf & "Procedere con il cambio di data?"))
            ThrowRemoteEvent(myMSG)
            If myMSG.RetValue = "YES" Then
                Return True
            Else
                e.ProposedValue = e.Row.Item("et_datpromo")
                bNoCambioDataContratto = True
                Return True
            End If

        Catch ex As Exception
            ' In these promotion handlers, errors go to GestError with oApp.ErrorLogFile. They do
            ' not use the GestErrorCallThrow and ThrowRemoteEvent pair used elsewhere in this
            ' file.
            GestError(ex, Me, , , oApp.ErrorLogFile, True)
        End Try
    End Function

    ''' <summary>
    ''' Same prompt and flag logic as the et_datpromo handler, but for the promotion time. It shares
    ''' the single bNoCambioDataContratto flag with it.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_orpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        BeforeColUpdate_TESTA_et_orpromo = False

        Try
            If bModCCC = False Then Return True
            If dttEC.Rows.Count = 0 Then Return True

            Dim myMSG As New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130597607273744390, "Il cambio dell'ora promozione comporterà il caricamento delle promozioni valide in quella fascia oraria e quindi l'annullamento delle promozioni precedentemente applicate." & vbCrLf & "Procedere con il cambio di orario?"))
            ThrowRemoteEvent(myMSG)
            If myMSG.RetValue = "YES" Then
                Return True
            Else
                e.ProposedValue = e.Row.Item("et_orpromo")
                bNoCambioDataContratto = True
                Return True
            End If

        Catch ex As Exception
            GestError(ex, Me, , , oApp.ErrorLogFile, True)
        End Try
    End Function

    ''' <summary>
    ''' Calls CaricaContrattiCliente unless the Before handler for the same edit set
    ''' bNoCambioDataContratto. The Finally block clears the flag even after an error, so a refusal
    ''' affects only that one change.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_datpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        AfterColUpdate_TESTA_et_datpromo = False

        Try
            If bNoCambioDataContratto = False Then
                CaricaContrattiCliente()
            End If

        Catch ex As Exception
            GestError(ex, Me, , , oApp.ErrorLogFile, True)
        Finally
            bNoCambioDataContratto = False
        End Try

    End Function

    ''' <summary>
    ''' Counterpart of AfterColUpdate_TESTA_et_datpromo for the promotion time, with the same flag
    ''' reset in Finally.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_orpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        AfterColUpdate_TESTA_et_orpromo = False

        Try
            If bNoCambioDataContratto = False Then
                CaricaContrattiCliente()
            End If

        Catch ex As Exception
            GestError(ex, Me, , , oApp.ErrorLogFile, True)
        Finally
            bNoCambioDataContratto = False
        End Try

    End Function

    ''' <summary>
    ''' Runs the base class restore first. DocumentLockRemove is reached only if the base call does
    ''' not throw.
    ''' </summary>
    Public Overrides Function RipristinaDocumento() As Boolean
        RipristinaDocumento = False

        Try
            MyBase.RipristinaDocumento()

            DocumentLockRemove()

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

    ''' <summary>
    ''' strState "D" takes the delete path and "N" also records creation data. Any other value
    ''' follows the normal save path. Each guard that fails returns False before anything is
    ''' written.
    ''' </summary>
    Public Overridable Function SalvaOrdine(ByVal strState As String) As Boolean

        Dim LoadRow As DataRow
        SalvaOrdine = False
        Dim bRes As Boolean = False
        Dim bEliminaTestord As Boolean = False
        Dim strMsgAvviso As String = ""
        Dim bModRA As Boolean = False

        Dim tMyDate As DateTime
        Dim strMyOperatore As String
        Dim strTipoOP As String = ""

        ' A local copy is used so that narrowing it for this save does not change bModuloRA.
        bModRA = bModuloRA

        ' The previous stamp and operator are kept so they can be put back if the save fails or
        ' throws.
        tMyDate = NTSCDate(dttET.Rows(0).Item("et_ultagg"))
        strMyOperatore = NTSCStr(dttET.Rows(0).Item("et_opnome"))

        Dim bAperturaScheda As Boolean = False

        Dim Index As Integer = 0

        Try
            ' Finally resets this flag and the two silent flags on every exit, including the early
            ' Return False paths.
            bInSalvaOrdine = True
            strTipoOP = dttET.Rows(0).Item("et_tipork").ToString

            ' Only existing documents go through the retail, lock and CheckTimeStamp checks; new
            ' documents skip them.
            If bNew = False Then
                If bDocRetail Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128832250775746000, "Documenti generati con il modulo RETAIL non possono essere salvati e/o cancellati con questo programma")))
                    Return False
                End If
                If bDocumentLockNoSave Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129176049337099610, _
                        "Il documento non può essere modificato/cancellato perchè (come avvisato in apertura documento) un altro operatore lo aveva già in consultazione/modifica. E' possibile solo ripristinare")))
                    Return False
                End If
                If CheckTimeStamp(strState) = False Then Return False
            End If

            If strState = "D" Then
                If TestPreCancellaTestord(bEliminaTestord) = False Then Return False
            Else
                ' The checks run in a fixed order and stop at the first False, so later steps such
                ' as AggDisimpegno never run on a header that failed an earlier check.
                If OkTestata() = False Then Return False
                If TestPreSalvaTestord() = False Then Return False
                If CalcolaTotali() = False Then Return False
                If TestPreSalvaTestord_CheckFido() = False Then Return False
                If AggDisimpegno() = False Then Return False
            End If

            If strState <> "D" Then
                ' When CheckAperturaSchetrasp returns True, a "SCHEDATRAS:" event is raised and
                ' saving continues. When it returns False with bAperturaScheda set, the function
                ' exits with False and nothing is saved. Deletes skip this step.
                If CheckAperturaSchetrasp(True, bAperturaScheda) = True Then
                    ThrowRemoteEvent(New NTSEventArgs("SCHEDATRAS:", ""))
                Else
                    If bAperturaScheda = True Then
                        Exit Function
                    End If
                End If
            End If
            ' The flag stays on only for type "O", or for "H" when bTerzista is set. For example,
            ' "H" without bTerzista turns it off, and any other type such as "A" also turns it
            ' off.
            If bModRA = True Then
                If strTipoOP <> "O" And strTipoOP <> "H" Then bModRA = False
                If strTipoOP = "H" And bTerzista = False Then bModRA = False
            End If


            ' All eight instalment slots (payment type, due date and amounts) are cleared on every
            ' save, deletes included. CalcolaScadenzeStandard fills them again only when
            ' et_codpaga is not 0, so with et_codpaga 0 all eight slots stay empty.
            For Index = 1 To 8
                dttET.Rows(0).Item("et_tippaga_" & Index.ToString) = 0
                dttET.Rows(0).Item("et_datsca_" & Index.ToString) = DBNull.Value
                dttET.Rows(0).Item("et_impsca_" & Index.ToString) = 0
                dttET.Rows(0).Item("et_impscav_" & Index.ToString) = 0
            Next

            If NTSCInt(dttET.Rows(0).Item("et_codpaga")) <> 0 Then
                If CalcolaScadenzeStandard() = False Then Return False
            End If

            ' Header and rows get the same stamp, from Date.Now. AcceptChanges then leaves every
            ' remaining row of dttEC in the Unchanged state.
            dttET.Rows(0).Item("et_ultagg") = Date.Now
            dttET.Rows(0).Item("et_opnome") = oApp.User.Nome

            For Each LoadRow In dttEC.Rows
                LoadRow.Item("ec_ultagg") = dttET.Rows(0).Item("et_ultagg")
            Next
            dttEC.AcceptChanges()

            ' dttECIMP may be Nothing, in which case it is skipped.
            If Not dttECIMP Is Nothing Then
                For Each LoadRow In dttECIMP.Rows
                    LoadRow.Item("ec_ultagg") = dttET.Rows(0).Item("et_ultagg")
                Next
                dttECIMP.AcceptChanges()
            End If

            If strState = "N" Then
                SettaDatiCreazione()
            End If

            ' The data layer receives the shared dataset and all module and origin flags.
            ' strMsgAvviso is read afterwards for any message the call leaves in it.
            bRes = oCldGsor.SalvaOrdine(dsShared, strState, bEliminaTestord, bModPM, _
                                        bModRA, bModTCO, bProgrCambiato, _
                                        bNuovoDaPrev, strTipoPrev, nAnnoPrev, strSeriePrev, lNumPrev, _
                                        bNuovoDaImportExport, _
                                        strMsgAvviso, strNetProDB)

            ' bHasChangesET is cleared only when the save succeeds.
            If bRes = True Then bHasChangesET = False
            ' the Y document of a production order is stored with the header's stamp: a later save checks against it
            If bRes = True And strTipoOP = "H" Then dtTimeStampDocY = NTSCDate(dttET.Rows(0).Item("et_ultagg"))

            ' If the save fails, the previous stamp and operator are put back on the header and on
            ' every row of both row tables.
            If bRes = False Then
                dttET.Rows(0).Item("et_ultagg") = tMyDate
                dttET.Rows(0).Item("et_opnome") = strMyOperatore

                For Each LoadRow In dttEC.Rows
                    LoadRow.Item("ec_ultagg") = tMyDate
                Next
                dttEC.AcceptChanges()

                If Not dttECIMP Is Nothing Then
                    For Each LoadRow In dttECIMP.Rows
                        LoadRow.Item("ec_ultagg") = tMyDate
                    Next
                    dttECIMP.AcceptChanges()
                End If

            End If

            ' The message is shown whether or not the save succeeded. A "*N*" prefix (3
            ' characters) is removed and CambiaNumdoc is called with the current et_numdoc before
            ' the plain message is shown, so "*N*abc" shows "abc". A "display_info" prefix (12
            ' characters) is removed and the rest is shown as MSG_INFO. Any other text is shown as
            ' is.
            If strMsgAvviso <> "" Then
                If strMsgAvviso.StartsWith("*N*") Then
                    strMsgAvviso = strMsgAvviso.Substring(3)
                    Call CambiaNumdoc(dsShared, NTSCInt(dttET.Rows(0).Item("et_numdoc")))
                    ThrowRemoteEvent(New NTSEventArgs("", strMsgAvviso))
                Else
                    If strMsgAvviso.StartsWith("display_info") Then
                        strMsgAvviso = strMsgAvviso.Substring(12)
                        ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", strMsgAvviso))
                    Else
                        ThrowRemoteEvent(New NTSEventArgs("", strMsgAvviso))
                    End If
                End If
            End If
            ' After a successful save: the lock is removed, AlertSottoCosto runs only for
            ' non-deletes when bGestAlert is set, and SalvaOrdine_Pers runs last. The return value
            ' of SalvaOrdine_Pers is ignored.
            If bRes = True Then
                DocumentLockRemove()
            End If
            If bRes = True And bGestAlert = True And strState <> "D" Then
                AlertSottoCosto()
            End If
            If bRes = True Then SalvaOrdine_Pers(strState)


            Return bRes


        Catch ex As Exception
            ' The exception path restores only the two header fields; the row stamps set earlier
            ' stay as they are.
            dttET.Rows(0).Item("et_ultagg") = tMyDate
            dttET.Rows(0).Item("et_opnome") = strMyOperatore


            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        Finally
            bInSalvaOrdine = False
            bInNuovoDocSilent = False
            bInApriDocSilent = False
        End Try

    End Function

    ''' <summary>
    ''' Hook that SalvaOrdine calls only after a successful save, with the same strState. Here it
    ''' does nothing and returns True, so overriding classes can add steps that run after saving.
    ''' </summary>
    Public Overridable Function SalvaOrdine_Pers(ByVal strState As String) As Boolean
        SalvaOrdine_Pers = False

        Try

            'Codice CLIENTE
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try

    End Function

End Class
