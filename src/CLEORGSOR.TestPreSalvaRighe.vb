' Validates a production order before it is saved, working on in-memory DataTables: the header
' (dttET), the order rows (dttEC), the linked commitments (dttECIMP) with their size and colour
' detail (dttECIMPTC), and the activities (dttATTIVIT) with their work-centre assignments
' (dttASSRIS). Each function is independent and reads these shared fields together with flags such
' as bTerzista. A function stops at the first violation, raises a remote event whose translated
' message names the offending row, and returns False. On an exception, GestError either rethrows
' it as an NTSException or reports it as an event, in which case the function ends without a
' Return and so yields the Boolean default, False.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports System.Data.SqlClient
Imports SytaVan.CLE__APP
Imports SytaVan.CLE_STAMPA
Imports SytaVan.CLD_STAMPA
Imports Microsoft.VisualBasic
Imports System
Imports System.Data


Partial Public Class CLEORGSOR
  Inherits CLEMGDOCU


#Region " TESTS "

#Region " SCRITTURA "

  ''' <summary>
  ''' Checks that fulfilment and booking flags agree with the quantities. A row flagged as partially
  ''' fulfilled ('C') is rejected when its fulfilled quantity already covers the ordered one. For
  ''' example, ec_quant=10 with ec_quaeva=10 is rejected, and so is ec_quaeva=12. Rows with
  ''' ec_quant=0 are excluded from these checks.
  ''' </summary>
  Public Overridable Function TestPreSalvaTestord_CheckEvasione() As Boolean
    Dim rows() As DataRow = Nothing
    Dim rowsExists() As DataRow = Nothing

    Try

      ' Quantita' completamente Evasa se quant<=quaeva
      ' and FLEVAS='S'
      ' Non posso evadere parzialmente (FLEVAS='C') se quant<=quaeva
      rows = dttEC.Select("ec_flevas = 'C' AND ec_quant <= ec_quaeva AND ec_quant <> 0")
      ' Only the first matching row is reported, even when several rows break the rule.
      If rows.Length > 0 Then
        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128763308332788000, "La riga |" & rows(0).Item("ec_riga").ToString & "| non può essere evasa parzialmente (in conto), quando la quantità ordinata è inferiore o uguale alla quantità evasa.")))
        Return False
      End If

      ' The commitment checks run only for header type "H", and they read dttET.Rows(0), so the
      ' header table must contain a row.
      If dttET.Rows(0).Item("et_tipork").ToString = "H" Then

        ' Quantita' completamente Evasa se quant<=quaeva
        ' and FLEVAS='S'
        ' Non posso evadere parzialmente (FLEVAS='C') se quant<=quaeva
        rows = dttECIMP.Select("ec_flevas = 'C' AND ec_quant <= ec_quaeva AND ec_quant <> 0")
        If rows.Length > 0 Then
          Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128763308346048000, "La riga |" & rows(0).Item("ec_riga").ToString & "| dell'IMPEGNO DI PRODUZIONE (associata alla riga |" & rows(0).Item("ec_rigaor").ToString & "| dell'ORDINE DI PRODUZIONE) non può essere evasa parzialmente (in conto), quando la quantità ordinata è inferiore o uguale alla quantità evasa.")))
          Return False
        End If


        ' A commitment links to its parent order row through ec_rigaor = parent ec_riga. Once the
        ' parent row is closed ('S'), no linked commitment may still be open ('C').
        rows = dttEC.Select("ec_flevas = 'S'")
        For Each row As DataRow In rows
          rowsExists = dttECIMP.Select("ec_flevas = 'C' AND ec_rigaor = " & NTSCInt(row("ec_riga")).ToString)
          If rowsExists.Length > 0 Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128526625076100000, "La riga |" & rowsExists(0).Item("ec_riga").ToString & "| dell'IMPEGNO DI PRODUZIONE (associata alla riga |" & rowsExists(0).Item("ec_rigaor").ToString & "| dell'ORDINE DI PRODUZIONE) deve essere evasa a saldo in quanto la riga dell'articolo padre risulta già evasa a saldo.")))
            Return False
          End If
        Next 'row

        ' Quantita' completamente Prenotata o Evasa se quant<=(quaeva+quapre)
        ' and FLEVAS='S'
        ' Non posso prenotare parzialmente (FLEVAPRE='C') se quant<=(quaeva+quapre)
        rows = dttECIMP.Select("ec_flevapre = 'C' AND ec_quant <= (ec_quaeva + ec_quapre) AND ec_quant <> 0 AND ec_flevas = 'C'")
        ' The booking rule applies only to rows that are still open (ec_flevas='C'). For example,
        ' ec_quant=10, ec_quaeva=4 and ec_quapre=6 give 10 <= 10, so a partial booking flag ('C')
        ' is rejected.
        If rows.Length > 0 Then
          Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128763308361024000, "La riga |" & rows(0).Item("ec_riga").ToString & "| dell'IMPEGNO DI PRODUZIONE (associata alla riga |" & rows(0).Item("ec_rigaor").ToString & "| dell'ORDINE DI PRODUZIONE) non può essere prenotata parzialmente (in conto), quando la quantità ordinata è inferiore o uguale alla somma tra la quantità evasa e quella prenotata.")))
          Return False
        End If

        ' Quantita' completamente Prenotata o Evasa se quant<=(quaeva+quapre)
        ' and FLEVAS='S'
        ' Non posso prenotare parzialmente (FLEVAPRE='C') se quant<=(quaeva+quapre)
        rows = dttEC.Select("ec_flevapre = 'C' AND ec_quant <= (ec_quaeva + ec_quapre) AND ec_quant <> 0 AND ec_flevas = 'C'")
        ' The same booking rule is applied to the order rows themselves, after the commitment
        ' rows.
        If rows.Length > 0 Then
          Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128526628159128000, "La riga |" & rows(0).Item("ec_riga").ToString & "| non può essere prenotata parzialmente (in conto), quando la quantità ordinata è inferiore o uguale alla somma tra la quantità evasa e quella prenotata.")))
          Return False
        End If
      End If


      Return True

    Catch ex As Exception
      ' When GestErrorCallThrow is true, the exception propagates to the caller and no event is
      ' raised here.
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

  ''' <summary>
  ''' Checks the work centres assigned to the activity phases. Every assignment needs a non-zero
  ''' centre. For subcontracted work, each order row may have only one activity, and the centre's
  ''' warehouse must belong to the header's subcontractor. For in-house work, the centre must not
  ''' sit in a subcontractor warehouse.
  ''' </summary>
  Public Overridable Function TestPreSalvaTestord_CheckAttivit() As Boolean
    Dim rows() As DataRow = Nothing
    Dim rowsExists() As DataRow = Nothing
    Dim dttSide As New DataTable
    Dim oGroup As CLEGROUPBY = Nothing


    Try
      ' Controllo presenza centro Lavoro

      For Each rowAttiv As DataRow In dttATTIVIT.Rows
        ' Only the first assignment for a given (row, phase) pair is checked. A phase with no
        ' assignment at all is not treated as an error here.
        rowsExists = dttASSRIS.Select("as_riga = " & NTSCInt(rowAttiv.Item("at_riga")).ToString & " AND as_fase = " & NTSCInt(rowAttiv.Item("at_fase")).ToString)
        If rowsExists.Length > 0 Then
          If NTSCInt(rowsExists(0).Item("as_codcent")) = 0 Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128527492182932000, "La fase n° |" & NTSCInt(rowAttiv.Item("at_fase")).ToString & "|, delle attività associate alla riga n° |" & NTSCInt(rowAttiv.Item("at_riga")).ToString & "|, dell'ORDINE DI PRODUZIONE, possiede il Codice centro pari a 0.")))
            Return False
          End If
        End If
      Next 'rowAttiv

      ' Controllo velocizzato solo se terzista

      If bTerzista Then

        oGroup = New CLEGROUPBY

        dttSide.Clear()
        ' Groups the activities by at_riga to count them. For example, two activities on row 3
        ' give NumDuplicati=2, which is rejected. If the grouping itself fails, the method returns
        ' False without raising any message of its own.
        If Not oGroup.NTSGroupBy(dttATTIVIT, dttSide, "First(at_riga) AS Riga, Count(at_riga) AS NumDuplicati", "", "at_riga") Then Return False
        rows = dttSide.Select("NumDuplicati > 1")
        If rows.Length > 0 Then
          Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128527495252856000, "Associata alla riga |" & rows(0).Item("RIGA").ToString & "| dell'ORDINE DI PRODUZIONE esistono |" & rows(0).Item("NumDuplicati").ToString & "| righe di attività. Per le lavorazioni a terzisti è obbligatorio dichiarare una sola lavorazione per riga d'ordine.")))
          Return False
        End If

        ' dttSide is reused as the lookup output for every assignment, so it is emptied first to
        ' drop the grouping result.
        dttSide.Clear()
        For Each rowAssris As DataRow In dttASSRIS.Rows
          ' controllo che il centro di lavoro appartenga al terzista che ha eseguito la lavorazione
          Call oCldGsor.ValCodiceDb(NTSCInt(rowAssris.Item("as_codcent")).ToString, strDittaCorrente, "TABCENT", "N", "", dttSide, "", "", "")
          ' A centre that the lookup does not find is skipped, not rejected.
          If dttSide.Rows.Count > 0 Then
            ' The work centre's warehouse must belong to the subcontractor (tb_conto) of the
            ' commitment warehouse in the header; the warehouse itself is checked below, by option.
            If NTSCInt(dsTabmaga.Tables("TABMAGA").Compute("MAX(tb_conto)", "tb_codmaga = " & NTSCInt(dttSide.Rows(0).Item("tb_magterz")))) <> NTSCInt(dsTabmaga.Tables("TABMAGA").Compute("MAX(tb_conto)", "tb_codmaga = " & NTSCInt(dttET.Rows(0).Item("et_magimp")))) Then
              ' The error message reads rowsExists(0), so an order row with the assignment's
              ' as_riga has to exist in dttEC.
              rowsExists = dttEC.Select("ec_riga = " & NTSCInt(rowAssris.Item("as_riga")))
              Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128527498272860000, "Per la fase |" & NTSCInt(rowAssris.Item("as_fase")).ToString & "| , delle attività associata alla riga |" & NTSCInt(rowAssris.Item("as_riga")).ToString & "| (articolo |" & NTSCStr(rowsExists(0).Item("ec_codart")) & "|) dell'ORDINE DI PRODUZIONE, il centro |" & NTSCInt(rowAssris.Item("as_codcent")).ToString & "| non appartiene al terzista che ha eseguito la lavorazione.")))
              Return False
            End If

            ' controllo la coerenza dei magazzini associati ai centri di lavoro con il magazzino indicato in testata nel caso di terzista
            If bTestCoerenzaCentriLavMagaz And NTSCInt(dttET.Rows(0).Item("et_magimp")) <> 0 Then
              If NTSCInt(dttSide.Rows(0).Item("tb_magterz")) <> NTSCInt(dttET.Rows(0).Item("et_magimp")) Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128528260047818000, "ATTENZIONE: per l'articolo da produrre sulla riga |" & NTSCInt(rowAssris.Item("as_riga")).ToString & "| sono presenti righe di lavorazioni collegate a centri di lavoro (|" & NTSCInt(rowAssris.Item("as_codcent")).ToString & "|)" & vbCrLf & "il cui magazzino associato è diverso dal 'magazzino impegni' indicato in testata documento (|" & NTSCInt(dttET.Rows(0).Item("et_magimp")).ToString & "|)")))
                Return False
              End If
            End If
          End If
        Next

      Else

        ' For in-house work, each centre's warehouse record is looked up. A lookup failure stops
        ' validation with False.
        For Each rowAssris As DataRow In dttASSRIS.Rows
          ' controllo che il centro di lavoro non appartenga a un magazzino terzista anche se la lavorazione è interna
          If Not oCldGsor.GetTabmagaTerzFromTabcent(strDittaCorrente, NTSCInt(rowAssris.Item("as_codcent")), dttSide) Then Return False
          If dttSide.Rows.Count > 0 Then
            ' A warehouse flag tb_flclavo of blank or "C" is accepted. Any other value marks the
            ' warehouse as belonging to a subcontractor.
            If NTSCStr(dttSide.Rows(0).Item("tb_flclavo")) <> " " And NTSCStr(dttSide.Rows(0).Item("tb_flclavo")) <> "C" Then
              rows = dttEC.Select("ec_riga = " & NTSCInt(rowAssris.Item("as_riga")))
              Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128527500106640000, "Per la fase |" & NTSCInt(rowAssris.Item("as_fase")).ToString & "|, delle attività associata alla riga |" & NTSCInt(rowAssris.Item("as_riga")).ToString & "| (articolo |" & NTSCStr(rows(0).Item("ec_codart")) & "|) dell'ORDINE DI PRODUZIONE, il centro |" & NTSCInt(rowAssris.Item("as_codcent")).ToString & "| appartiene a un magazzino terzista anche se la lavorazione è interna.")))
              Return False
            End If
          End If
        Next

      End If


      Return True

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    Finally
      ' The shared side table is emptied on every exit path, including the early Return False and
      ' the exception path.
      dttSide.Clear()
    End Try
  End Function

  ''' <summary>
  ''' Checks the size and colour detail of commitments that have a size grid (xxo_codtagl &lt;&gt;
  ''' 0). First, each such row's quantity must equal the sum of its 24 detail columns. If any of
  ''' these rows has a zero quantity, the user is then asked whether to continue. Finally, every
  ''' commitment linked to a sized order row must carry a size in ec_tctaglia.
  ''' </summary>
  Public Overridable Function TestPreSalvaTestord_CheckMotraimptc() As Boolean
    Dim rows() As DataRow = Nothing
    Dim rowsExists() As DataRow = Nothing

    Dim rispConfermaSalva As NTSEventArgs = Nothing
    Dim i As Integer = 0
    Dim flgQtaNulla As Boolean = False

    Try
      ' Controllo che la quantità di riga negli impegni sia uguale alla somma delle quantità del dettaglio taglie e colori

      rows = dttECIMP.Select("xxo_codtagl <> 0")

      ' Zero-quantity rows are only recorded here. The confirmation question is asked after all
      ' rows have passed the sum check.
      For i = 0 To rows.Length - 1
        If NTSCDec(rows(i).Item("ec_quant")) = 0 Then flgQtaNulla = True

        ' Only the first detail row with the same ec_riga is compared. A row that has no detail is
        ' not checked at all.
        rowsExists = dttECIMPTC.Select("ec_riga = " & NTSCInt(rows(i).Item("ec_riga")).ToString)
        If rowsExists.Length > 0 Then
          ' The sum covers ec_quant01 to ec_quant24. For example, ec_quant=5 with quant01=2,
          ' quant02=3 and the rest 0 passes, while ec_quant=6 with the same detail fails. A zero
          ' row with all-zero detail passes.
          If NTSCDec(rows(i).Item("ec_quant")) <> (NTSCDec(rowsExists(0).Item("ec_quant01")) + _
              NTSCDec(rowsExists(0).Item("ec_quant02")) + _
              NTSCDec(rowsExists(0).Item("ec_quant03")) + _
              NTSCDec(rowsExists(0).Item("ec_quant04")) + _
              NTSCDec(rowsExists(0).Item("ec_quant05")) + _
              NTSCDec(rowsExists(0).Item("ec_quant06")) + _
              NTSCDec(rowsExists(0).Item("ec_quant07")) + _
              NTSCDec(rowsExists(0).Item("ec_quant08")) + _
              NTSCDec(rowsExists(0).Item("ec_quant09")) + _
              NTSCDec(rowsExists(0).Item("ec_quant10")) + _
              NTSCDec(rowsExists(0).Item("ec_quant11")) + _
              NTSCDec(rowsExists(0).Item("ec_quant12")) + _
              NTSCDec(rowsExists(0).Item("ec_quant13")) + _
              NTSCDec(rowsExists(0).Item("ec_quant14")) + _
              NTSCDec(rowsExists(0).Item("ec_quant15")) + _
              NTSCDec(rowsExists(0).Item("ec_quant16")) + _
              NTSCDec(rowsExists(0).Item("ec_quant17")) + _
              NTSCDec(rowsExists(0).Item("ec_quant18")) + _
              NTSCDec(rowsExists(0).Item("ec_quant19")) + _
              NTSCDec(rowsExists(0).Item("ec_quant20")) + _
              NTSCDec(rowsExists(0).Item("ec_quant21")) + _
              NTSCDec(rowsExists(0).Item("ec_quant22")) + _
              NTSCDec(rowsExists(0).Item("ec_quant23")) + _
              NTSCDec(rowsExists(0).Item("ec_quant24"))) Then
            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128528299762180000, "L'articolo |'" & rows(i).Item("ec_codart").ToString & "'|, riga |'" & rows(i).Item("ec_riga").ToString & "'| negli 'Impegni collegati', possiede una quantità di riga diversa dalla sommatoria presente nel Dettaglio quantità - Taglie e colori-." & vbCrLf & "Intervenire su tali valori prima di salvare l'ordine di produzione.")))
            Return False
          End If
        End If
      Next

      ' registro l'evento se almeno una riga ha quantita'=0
      If flgQtaNulla Then

        ' Chiedo se proseguire o meno
        rispConfermaSalva = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128528302186490000, "Esistono righe con quantità pari a zero negli Impegni collegati." & vbCrLf & "Proseguire ugualmente con il salvataggio dell'ordine di produzione?"))
        ' The answer is read back from RetValue after the event is raised. Only "NO" stops the
        ' save; any other value lets it continue.
        Me.ThrowRemoteEvent(rispConfermaSalva)
        If rispConfermaSalva.RetValue = "NO" Then Return False

      End If

      ' Controllo che negli impegni collegati ec_tctaglia sia diverso da ' '
      rows = dttEC.Select("xxo_codtagl <> 0")

      ' Order rows are matched to their commitments through ec_rigaor. A single commitment whose
      ' ec_tctaglia is blank is enough to reject the order row.
      For i = 0 To rows.Length - 1
        If dttECIMP.Select("ec_rigaor = " & NTSCInt(rows(i).Item("ec_riga")).ToString & " AND ec_tctaglia = ' '").Length <> 0 Then
          Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128528307575666000, "Attenzione!" & vbCrLf & "Negli 'Impegni collegati' relativi all'articolo |'" & NTSCStr(rows(i).Item("ec_codart")) & "'| (riga |'" & NTSCInt(rows(i).Item("ec_riga")).ToString & "'|)" & vbCrLf & "esistono righe nelle quali non è stata indicata una taglia valida.")))
          Return False
        End If
      Next

      Return True

    Catch ex As Exception
      ' Errors are handled the same way as in the other checks, so an exception here also makes
      ' the function return False.
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function


#End Region

#End Region

End Class
