Partial Public Class CLEORGSOR

    ''' <summary> The register of the documents of type strLastTiporkRegistroDoc, filled by LeggiRegistroDoc </summary>
    Public dttRegistro As New DataTable

    ''' <summary>
    ''' Reads the register of the documents of type strTipork (the latest first, as grglast shows it)
    ''' into dttRegistro; strLastTiporkRegistroDoc tells whose register it is.
    ''' </summary>
    Public Overridable Sub LeggiRegistroDoc(ByVal strTipork As String)
        Try
            oCldGsor.GetRegistroDoc(strDittaCorrente, strTipork, dttRegistro)
            strLastTiporkRegistroDoc = strTipork
            lLettoRegistro = True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Public Overridable Function TestPreSalvaTestord_CheckEvasioneSaldo() As Boolean
        Dim rows() As DataRow = Nothing
        Try
            ' A source line is closed in full ('S') by one row only: two rows of this document that close
            ' the same line of the same source document are refused.
            rows = dttEC.Select("ec_oasalcon = 'S' AND ec_oanum > 0", "ec_oatipo, ec_oaanno, ec_oaserie, ec_oanum, ec_oariga, ec_riga")
            For i As Integer = 1 To rows.Length - 1
                If NTSCStr(rows(i)("ec_oatipo")) = NTSCStr(rows(i - 1)("ec_oatipo")) And NTSCInt(rows(i)("ec_oaanno")) = NTSCInt(rows(i - 1)("ec_oaanno")) _
                   And NTSCStr(rows(i)("ec_oaserie")) = NTSCStr(rows(i - 1)("ec_oaserie")) And NTSCInt(rows(i)("ec_oanum")) = NTSCInt(rows(i - 1)("ec_oanum")) _
                   And NTSCInt(rows(i)("ec_oariga")) = NTSCInt(rows(i - 1)("ec_oariga")) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 0, "Le righe |" & rows(i - 1)("ec_riga").ToString & "| e |" & rows(i)("ec_riga").ToString & _
                        "| evadono a saldo la stessa riga del documento di origine: solo una riga può evaderla a saldo.")))
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Opens the stored order, or with bNuovo a new empty one (number 0 = the next of the register): the
    ''' default values are set on its tables, which become dsShared. A missing order leaves TESTA empty.
    ''' </summary>
    Public Overridable Function ApriOrdine(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef ds As DataSet) As Boolean
        Dim strLockInfo As String = ""
        Try
            DocumentLockRemove()
            If Not oCldGsor.ApriOrdine(strDitta, bNuovo, strTipork, nAnno, strSerie, lNumord, ds) Then Return False
            SetDefaultValueTestord(ds)
            SetDefaultValueMovord(ds, False)
            SetDefaultValueMovord(ds, True)
            SetDefaultValueMovordTC(ds)
            SetDefaultValueMovordImpTC(ds)
            SetDefaultValueAssris(ds)
            SetDefaultValueAttivit(ds)
            SetDefaultValueProesec(ds)
            If bNuovo Then
                Dim dtrTesta As DataRow = ds.Tables("TESTORD").NewRow
                dtrTesta("td_tipork") = strTipork
                dtrTesta("td_anno") = nAnno
                dtrTesta("td_serie") = strSerie
                dtrTesta("td_numord") = If(lNumord = 0, LegNuma(strTipork, strSerie, nAnno), lNumord)
                ds.Tables("TESTORD").Rows.Add(dtrTesta)
            End If
            ImpostaDocumento(ds)
            bNew = bNuovo
            bNuovoDaPrev = False
            bDocumentLockNoSave = False
            oCleComm.AccconfGetBlocchi(strDitta, strTipork, dttAccconf)
            If strTipork = "H" Then dtTimeStampDocY = oCldGsor.GetTimeStampTestord(strDitta, "Y", nAnno, strSerie, lNumord)
            ' a production order whose commitments warehouse is a subcontractor's is a subcontracting order
            bTerzista = strTipork = "H" AndAlso dttET.Rows.Count > 0 AndAlso oCleComm.IsTerzista(strDitta, NTSCInt(dttET.Rows(0)("et_magimp")))
            If Not bNuovo And dttET.Rows.Count > 0 Then
                ' another user's open document can only be looked at
                DocumentLockCheck(strTipork, nAnno, strSerie, lNumord, 0, strLockInfo)
                If strLockInfo <> "" Then
                    bDocumentLockNoSave = True
                    ThrowRemoteEvent(New NTSEventArgs("", strLockInfo))
                Else
                    DocumentLockAdd(strTipork, nAnno, strSerie, lNumord, 0, False)
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary> A production order whose commitments warehouse becomes a subcontractor's is a subcontracting order, as ApriOrdine sets it </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_magimp(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs) As Boolean
        bTerzista = NTSCStr(e.Row("et_tipork")) = "H" AndAlso oCleComm.IsTerzista(strDittaCorrente, NTSCInt(e.Row("et_magimp")))
        Return True
    End Function

    ''' <summary>
    ''' Extension point, called with the new order row and its source open-order row. Returning False
    ''' discards the new row.
    ''' </summary>
    Public Overridable Function ScriviRigaOrd_Pers(ByRef dtrNew As DataRow, ByRef dtrMo As DataRow) As Boolean

        Try

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try

    End Function
End Class
