' Extends the CLEMGDOCU document engine for order documents and binds a CLDORGSOR data object to
' it in Init. CorpoBeforeUpdate and CorpoAfterUpdate work as a pair on body rows of documents
' whose et_tipork is "H". The first stores in lDiffDatcons how many days a row's ec_datcons moved.
' The second passes that shift to AggImpegniDatcons and clears it. BloccaEvasione asks the data
' object whether a manual full evasion must be refused because a nota di prelievo row is still
' open. CheckAssegnazione validates quantities before notes di prelievo are generated, and the
' column hooks keep ec_datconsor in step and pass series values through TestSerieMaxLen.
Imports NS__Script
Imports SytaVan.CLN__STD

Partial Public Class CLEORGSOR
    Inherits CLEMGDOCU

	''' <summary>
	''' Assigned in Init by casting ocldBase, so it stays Nothing until Init has run; BloccaEvasione
	''' calls it directly.
	''' </summary>
	Public oCldGsor As CLDORGSOR

    ''' <summary> Ultimo TipoRk del registro documento che e' inserito in grglast </summary>
    Public strLastTiporkRegistroDoc As String = "."
	Public dtTimeStampDocY As DateTime
    'Progressivo di riga documento (fittizio) da attribuire alle righe della tabella d'appoggio per Mov. Prod (docmov)
    Public nOrdrig As Int32 = 0
    Public strBlocco As String = "*"
    Public strSospeso As String = "*"
    Public bNuovoDaPrev As Boolean = False
    Public strTipoPrev As String = ""
    Public nAnnoPrev As Integer = 0
    Public strSeriePrev As String = ""
    Public lNumPrev As Integer = 0
    Public lLettoRegistro As Boolean = False
    Public bRipristinaDocumento As Boolean = False
    Public bNonEreditaNoteDaPreventivoInIC As Boolean = False ' gestisce passaggio dati note/nome/indigeno da PV aD IC
    Public bNonEreditaNoteDaICInOF As Boolean = False ' gestisce passaggio dati note/nome/indigeno da aD IC a OF
    ' La gestione delle serie in T_RK e T_PBF deve essere fatta in modo diverso: Commerciale- solo serie ISO, Agricoltura solo serie Dare/Avere
    Public bSoloSerieInTRKTPBF As Boolean = False
    '
    ' GESTIONE DEMO: campo per riportare l'abbuono dell'offerta al documento
    Public bRiportaAbbuono1Offerta As Boolean = False

    ''' <summary>
    ''' These module fields are set only here and are returned unchanged by the read-only properties
    ''' in the Property region.
    ''' </summary>
    Private Moduli_P As Integer = 2
    ''' <summary> Moduli ros specifici della ext </summary>
    Private ModuliExt_P As Integer = 2048
    ''' <summary> Moduli rcs specifici (in ambito modulare </summary>
    Private ModuliSup_P As Integer = 0
    ''' <summary> Moduli rcs specifici della ext (in ambito modulare) </summary>
    Private ModuliSupExt_P As Integer = 0
    ''' <summary> Moduli rpn specifici (in ambito modulare) </summary>
    Private ModuliPtn_P As Integer = 0
    ''' <summary> Moduli rpn specifici della ext (in ambito modulare) </summary>
    Private ModuliPtnExt_P As Integer = 0

    Public bDemoHasChanges As Boolean = False ' Vero quando i dati della demo sono stati modificati
    Public dsDemoShared As DataSet ' Contenente i dati delle demo
    Public strDemoPrevCelValue As String = "" ' contiene l'ultimo valore di una cella prima di cambiare raga con le tecniche su object renderer.per la demo
    Public nSedoCodageAccdito As Integer = 0 ' contiene il codage della sede collegata all'accreditamento
    Public dsCastShared As DataSet
	''' <summary>
	''' Returns False if the base check rejects the row. For "H" documents it records the
	''' delivery-date shift that CorpoAfterUpdate will consume.
	''' </summary>
	Public Overrides Function CorpoBeforeUpdate(ByVal nRow As Integer) As Boolean
		Try
			Dim dtr As DataRow = dttEC.Rows(nRow)

			' The base check runs first, so a rejected row never sets lDiffDatcons.
			If Not MyBase.CorpoBeforeUpdate(nRow) Then Return False 'chiamata base

			' Added rows are skipped because a DataRow in the Added state has no Original version,
			' and reading one throws.
			If dttET.Rows(0).Item("et_tipork").ToString = "H" And dtr.RowState <> DataRowState.Added Then
				' The result is the number of day boundaries from the original date to the
				' proposed one, for example 10 to 15 gives 5. It is negative when the date moves
				' earlier.
				lDiffDatcons = NTSCInt(DateDiff("d", NTSCDate(dtr("ec_datcons", DataRowVersion.Original)), NTSCDate(dtr("ec_datcons"))))
			End If


			Return True

		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
		End Try

	End Function

	''' <summary>
	''' Applies the stored date shift before the base after-update runs. The Finally block clears
	''' the per-row state on success and on failure alike.
	''' </summary>
	Public Overrides Function CorpoAfterUpdate(ByVal nRow As Integer) As Boolean
		Try
			Dim dtr As DataRow = dttEC.Rows(nRow)

			If dttET.Rows(0).Item("et_tipork").ToString = "H" Then
				' Only a non-zero shift touches the linked commitments; a shift of 5 calls
				' AggImpegniDatcons(5, dtr).
				If lDiffDatcons <> 0 Then AggImpegniDatcons(lDiffDatcons, dtr)
				' The shift is cleared here so that a later row whose date did not change does not
				' reuse it.
				lDiffDatcons = 0 'azzeramento ad ogni "giro"
			End If


			' Runs after the commitment dates are adjusted; a False from the base is passed on.
			If Not MyBase.CorpoAfterUpdate(nRow) Then Return False

			Return True

		Catch Err As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        Finally
            ' These flags and counters are reset even when an exception occurs, so state from one
            ' row cannot leak into the next.
            bCancellaScarichi = False
            lDiffDatcons = 0
            dRapportoQta = 0
            bCambioFlevas = False
            bCambioQuantita = False
            bCambioCommessa = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order. The first one that fails raises a message that includes
    ''' ec_riga and returns False; True means the row may be assigned.
    ''' </summary>
    Public Overrides Function CheckAssegnazione(ByVal dtrTmp As DataRow) As Boolean
        Try
            If NTSCDec(dtrTmp.Item("xxo_qtadaass")) < 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128527365669096000, "Controllo assegnazione quantità per generazione note di prelievo, riga |" & NTSCInt(dtrTmp.Item("ec_riga")) & "|: è indicata una quantità da assegnare negativa.")))
                Return False
            End If
            If NTSCStr(dtrTmp.Item("ec_flevas")) = "S" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128527365649128000, "Controllo assegnazione quantità per generazione note di prelievo, riga |" & NTSCInt(dtrTmp.Item("ec_riga")) & "| impossibile assegnare quantità su righe già completamente evase.")))
                Return False
            End If
            If NTSCStr(dtrTmp.Item("ec_flevapre")) = "S" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128527365635868000, "Controllo assegnazione quantità per generazione note di prelievo, riga |" & NTSCInt(dtrTmp.Item("ec_riga")) & "|: impossibile assegnare quantità su righe già completamente prenotate.")))
                Return False
            End If
            ' A partial assignment ("C") must stay strictly below the residual quantity. Both
            ' sides go through ArrDbl with 3. For example, with ec_quant 10, ec_quaeva 3 and
            ' ec_quapre 2 the residual is 5, so 5 is refused and 4 is accepted.
            If NTSCStr(dtrTmp.Item("xxo_flevasass")) = "C" And ArrDbl(NTSCDec(dtrTmp.Item("xxo_qtadaass")), 3) >= ArrDbl(NTSCDec(dtrTmp.Item("ec_quant")) - NTSCDec(dtrTmp.Item("ec_quaeva")) - NTSCDec(dtrTmp.Item("ec_quapre")), 3) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128527365623076000, "Controllo assegnazione quantità per generazione note di prelievo, riga |" & NTSCInt(dtrTmp.Item("ec_riga")) & "|: impossibile assegnare una quantità in conto, che supera o è uguale alla quantità residua (ordinato - prenotato - evaso) della riga.")))
                Return False
            End If
            ' For lot-managed articles, lot 0 counts as missing.
            If NTSCStr(dtrTmp.Item("xxo_geslotti")) = "S" And NTSCInt(dtrTmp.Item("ec_lotto")) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128527365609972000, "Controllo assegnazione quantità per generazione note di prelievo, riga |" & NTSCInt(dtrTmp.Item("ec_riga")) & "|: indicazione del numero lotto obbligatoria per questo articolo.")))
                Return False
            End If

            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' True means the change must be blocked. Blocking applies only to saved documents of type R, X
    ''' or H and only to existing rows whose ec_flevas went from "C" to "S". Every other case
    ''' returns False.
    ''' </summary>
    Public Overrides Function BloccaEvasione(ByVal dtrTmp As DataRow) As Boolean
        Dim dtChkEva As New DataTable
        Dim dtrImp() As DataRow = Nothing
        Try
            BloccaEvasione = False

            If bNew Then
                Return False
            End If

            Select Case dttET.Rows(0).Item("et_tipork").ToString
                Case "R", "X", "H"
                Case Else
                    Return False
            End Select

            ' Together with the next check, only Modified or Unchanged rows with a C to S
            ' transition go further; Added rows always return False.
            If Not dtrTmp.RowState = DataRowState.Added Then
                If Not (dtrTmp.Item("ec_flevas").ToString = "S" And NTSCStr(dtrTmp.Item("ec_flevas", DataRowVersion.Original)) = "C") Then
                    Return False
                End If
            End If

            If dtrTmp.RowState = DataRowState.Added Then
                Return False
            End If

            ' The open-note lookup runs only when the row has a reserved quantity or is flagged
            ' fully reserved.
            If Not NTSCDec(dtrTmp.Item("ec_quapre")) = 0 Or NTSCStr(dtrTmp.Item("ec_flevapre")) = "S" Then
                ' A False from the data object blocks evasion with no message.
                If Not oCldGsor.BloccaEvasione(strDittaCorrente, dtrTmp.Item("ec_tipork").ToString, NTSCInt(dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, NTSCInt(dttET.Rows(0).Item("et_numdoc")), NTSCInt(dtrTmp.Item("ec_riga")), dtChkEva) Then
                    Return True
                End If

                ' The message reports the first returned row: number, series, year and row of the
                ' open nota di prelievo.
                If dtChkEva.Rows.Count > 0 Then
                    ' The "/series" suffix is added only when the series is not a single space.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128551683855636000, "Attenzione! La riga corrente n°|" & NTSCInt(dtrTmp.Item("ec_riga")).ToString & "| risulta essere evasa con la Nota di Prelievo n°|" & dtChkEva.Rows(0).Item("mm_numdoc").ToString & IIf(NTSCStr(dtChkEva.Rows(0).Item("mm_serie")) <> " ", "/" & NTSCStr(dtChkEva.Rows(0).Item("mm_serie")), "").ToString & "| del |" & dtChkEva.Rows(0).Item("mm_anno").ToString & "|, nella riga |" & dtChkEva.Rows(0).Item("mm_riga").ToString & "|: tale riga di nota di prelievo è ancora inevasa. Modifica manuale del saldo (Evasione totale) non possibile.")))
                    ' The table is cleared on every path so that the "H" check below starts from
                    ' an empty dtChkEva.
                    dtChkEva.Clear()
                    Return True
                End If

                dtChkEva.Clear()
            End If

            ' For "H" documents the commitment rows in dttECIMP are checked as well.
            ' BloccaEvasioneY receives the header's et_tipork instead of the row's ec_tipork.
            If dttET.Rows(0).Item("et_tipork").ToString = "H" Then
                dtrImp = dttECIMP.Select("ec_quapre <> 0 or ec_flevapre = 'S'")
                If dtrImp.Length > 0 Then
                    If Not oCldGsor.BloccaEvasioneY(strDittaCorrente, dttET.Rows(0).Item("et_tipork").ToString, NTSCInt(dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, NTSCInt(dttET.Rows(0).Item("et_numdoc")), NTSCInt(dtrTmp.Item("ec_riga")), dtChkEva) Then
                        Return True
                    End If

                    If dtChkEva.Rows.Count > 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128551685805948000, "Attenzione! La riga corrente n°|" & NTSCInt(dtrTmp.Item("ec_riga")).ToString & "| possiede righe negli Impegni collegati che risultano essere evase con la Nota di Prelievo n°|" & dtChkEva.Rows(0).Item("mm_numdoc").ToString & IIf(NTSCStr(dtChkEva.Rows(0).Item("mm_serie")) <> " ", "/" & NTSCStr(dtChkEva.Rows(0).Item("mm_serie")), "").ToString & "| del |" & dtChkEva.Rows(0).Item("mm_anno").ToString & "|, nella riga |" & dtChkEva.Rows(0).Item("mm_riga").ToString & "|: tale riga di nota di prelievo è ancora inevasa. Modifica manuale del saldo (Evasione totale) non possibile.")))
                        dtChkEva.Clear()
                        Return True
                    End If

                    dtChkEva.Clear()
                End If
            End If

            ' Reached when neither lookup found an open note, so the change is allowed.
            Return False
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

#Region " Eventi specifico documento "

    ''' <summary>
    ''' On a new document each delivery-date change is copied into ec_datconsor, so the original
    ''' date follows the delivery date. On an existing document ec_datconsor keeps its value.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_datcons(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try
            'Quando creo un documento nuovo sincronizzo la data consegna originale con la data 
            'consegna
            If bNew Then
                e.Row.Item("ec_datconsor") = e.ProposedValue
            End If

            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Writes the TestSerieMaxLen result back to e.ProposedValue only when it differs from the
    ''' proposed value.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_oaserie(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strSerie As String = ""
        ' Case 20141218-000004 Test lunghezza massima serie
        Try
            strSerie = TestSerieMaxLen(NTSCStr(e.ProposedValue), False)
            If strSerie <> NTSCStr(e.ProposedValue) Then
                e.ProposedValue = strSerie
            End If
            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Applies the same series rule as ec_oaserie, here to ec_oqserie.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_oqserie(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strSerie As String = ""
        ' Case 20141218-000004 Test lunghezza massima serie
        Try
            strSerie = TestSerieMaxLen(NTSCStr(e.ProposedValue), False)
            If strSerie <> NTSCStr(e.ProposedValue) Then
                e.ProposedValue = strSerie
            End If
            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

#End Region

#Region " Property "
    ''' <summary>
    ''' Each property returns its backing field, which is fixed at declaration.
    ''' </summary>
    Public ReadOnly Property Moduli() As Integer
        Get
            Return Moduli_P
        End Get
    End Property

    Public ReadOnly Property ModuliExt() As Integer
        Get
            Return ModuliExt_P
        End Get
    End Property

    Public ReadOnly Property ModuliSup() As Integer
        Get
            Return ModuliSup_P
        End Get
    End Property

    Public ReadOnly Property ModuliSupExt() As Integer
        Get
            Return ModuliSupExt_P
        End Get
    End Property

    Public ReadOnly Property ModuliPtn() As Integer
        Get
            Return ModuliPtn_P
        End Get
    End Property

    Public ReadOnly Property ModuliPtnExt() As Integer
        Get
            Return ModuliPtnExt_P
        End Get
    End Property
#End Region

    ''' <summary>
    ''' strProgName and the data-layer name are set before MyBase.Init so the base sees them. The
    ''' name is replaced only when it is still the generic "BD__BASE", which keeps any other name
    ''' already set. The method has no Try, so an error here, including a failed cast of ocldBase,
    ''' reaches the caller.
    ''' </summary>
    Public Overrides Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean

        strProgName = "BNORGSOR"
        If strNomeDal = "BD__BASE" Then
            strNomeDal = "BDORGSOR"
        End If

        MyBase.Init(App, oScriptEngine, oCleLbmenu, strTabella, bRemoting, strRemoteServer, strRemotePort)
        ' CType throws if ocldBase is not a CLDORGSOR.
        oCldGsor = CType(ocldBase, CLDORGSOR)
        oCldGsor.Init(oApp)
        BORDINI = True

        VerificaUsoSettaCondCommerciali()

        Return True
    End Function

    ''' <summary>
    ''' Returns the base InitExt result and then turns on bPrelistIvato whatever that result is. On
    ''' an unrethrown exception it returns False.
    ''' </summary>
    Public Overrides Function InitExt() As Boolean

        Try
            InitExt = MyBase.InitExt()
            bPrelistIvato = True
        Catch Err As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
