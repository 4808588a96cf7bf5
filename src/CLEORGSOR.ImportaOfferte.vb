' Imports offers into the order being edited. Each row of the passed table is an offer header: its
' fields are merged into the order header in dttET row 0, then its lines are read through
' oCldGsor.GetMovoff and passed one by one to ScriviRigaOff. Before anything is merged, every
' offer is checked against document locks, and with nControllaConcorrenzaOggetti set to 1 a lock
' cancels the whole import. After all offers, kit reference columns in dttEC are realigned, a
' warning is raised for newly added size-managed rows, and locks on the offers are registered. The
' Finally block calls AcceptChanges on dttET and dttEC on every exit path.
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLE__CLDS
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__LANG


Partial Public Class CLEORGSOR
  Inherits CLEMGDOCU

#Region "Definizioni"

#End Region

#Region "Metodi"

  ''' <summary>
  ''' Routine di importazione dei dati testata dell'Offerta
  ''' </summary>
  ''' <param name="dttOfferte">Tabella contenente le offerte da importare nel documento in gestione</param>
  Public Overridable Function ImportaOfferte(ByRef dttOfferte As DataTable) As Boolean

    Dim drwMovOf As DataRow
    Dim drwMovOf2() As DataRow
    Dim dttCHIAM As New DataTable
    Dim dttMovOf As New DataTable
    Dim nI As Integer
    Dim oEvent As NTSEventArgs = Nothing
    Dim drwOff As DataRow
    Dim strMsgConf As String
    Dim strMsgConfDett As String = ""
    Dim strLockInfo As String
    Dim nRigaSave As Integer
    Dim drwEC() As DataRow

    strMsgConf = ""
    nI = 0
    drwEC = Nothing
    drwMovOf2 = Nothing
    strLockInfo = ""
    nRigaSave = 0

    Try

      'CONTROLLO CONCORRENZA BLOCCO DOCUMENTO
      For Each drwOff In dttOfferte.Rows
        ' A non-blank strLockInfo after this call means the offer is locked elsewhere. What
        ' happens then depends on nControllaConcorrenzaOggetti: -1 only shows a warning and
        ' carries on, while 1 cancels the import.
        DocumentLockCheck( _
                    drwOff("td_tipork").ToString(), _
                    CLN__STD.NTSCInt(drwOff("td_anno")), _
                    drwOff("td_serie").ToString(), _
                    CLN__STD.NTSCInt(drwOff("td_numord")), _
                    CLN__STD.NTSCInt(drwOff("td_vers")), _
                    strLockInfo)
        If strLockInfo.Trim <> "" Then
          If nControllaConcorrenzaOggetti = -1 Then
            ThrowRemoteEvent(New NTSEventArgs("", strLockInfo & vbNewLine & oApp.Tr(Me, 129179716077109375, "Potrebbe non essere possibile salvare il documento in apertura se il primo operatore apporterà delle modifiche." & vbNewLine & "Diversamente se modifichiamo il documento sarà il primo operatore a perdere il lavoro svolto.")))
          End If
          If nControllaConcorrenzaOggetti = 1 Then
            bDocumentLockNoSave = True
            ThrowRemoteEvent(New NTSEventArgs("", strLockInfo & vbNewLine & oApp.Tr(Me, 129179716096162109, "Importazione offerte annullata.")))
            ' Returning here leaves the order header and lines unmodified, because this check loop
            ' runs before any offer is merged. bDocumentLockNoSave is raised first, and the
            ' Finally block still runs.
            Return False
          End If
        End If
      Next

      'Proseguo con l'importazione delle offerte se non ci sono problemi di concorrenza sul documento in modifica
      nRigaSave = 0
      ' Keeps the ec_riga of the last existing line, so rows with a higher ec_riga count as
      ' imported in the size check near the end. With no lines it stays 0 and every row qualifies.
      If dttEC.Rows.Count > 0 Then
        nRigaSave = CLN__STD.NTSCInt(dttEC.Rows(dttEC.Rows.Count - 1)("ec_riga"))
      End If
      For Each drwOff In dttOfferte.Rows

        ' The branch is chosen per offer from the current row count of dttEC. With no lines yet,
        ' the offer header overwrites most order header fields; otherwise the order header is kept
        ' and differences are only reported.
        If dttEC.Rows.Count = 0 Then
          strMsgConf = oApp.Tr(Me, 128763308479820000, "Attenzione! I seguenti campi dell'OFFERTA serie '|" & _
                                          drwOff("td_serie").ToString() & "|' numero |" & drwOff("td_numord").ToString() & _
                                          "| versione |" & drwOff("td_vers").ToString() & _
                                          "|, differiscono dal documento corrente:" & vbNewLine & vbNewLine)
          strMsgConfDett = ""
          ' In this branch only the exemption code is compared. Refusing the prompt skips the
          ' offer before any header field is copied.
          If CLN__STD.NTSCInt(drwOff("td_codese")) <> CLN__STD.NTSCInt(dttET.Rows(0)("et_codese")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128581071120781250, "- Codice esenzione |" & CLN__STD.NTSCInt(drwOff("td_codese")).ToString & "|" & vbNewLine)
          End If
          If strMsgConfDett <> "" Then
            strMsgConf = strMsgConf & strMsgConfDett & vbNewLine & oApp.Tr(Me, 128581071598593750, "Forzare l'inserimento dell'OFFERTA?")
            oEvent = New NTSEventArgs("MSG_YESNO", strMsgConf)
            ThrowRemoteEvent(oEvent)
            ' Any RetValue other than "NO" goes on with the import.
            If oEvent.RetValue = "NO" Then
              strMsgConfDett = ""
              GoTo SaltaMovOff
            End If
          End If

          strMsgConfDett = ""
          dttET.Rows(0)("et_tipobf") = drwOff("td_tipobf")
          dttET.Rows(0)("et_codchia") = drwOff("td_codchia")
          dttET.Rows(0)("et_codattp") = drwOff("td_codattp")
          dttET.Rows(0)("et_scorpo") = drwOff("td_scorpo")
          dttET.Rows(0)("et_flspinc") = drwOff("td_flspinc")
          ' The payment code is taken only when the offer has one and belongs to the same account
          ' as the order. The payment date is then reset to the document date.
          If CLN__STD.NTSCInt(drwOff("td_codpaga")) > 0 And CLN__STD.NTSCInt(drwOff("td_conto")) = CLN__STD.NTSCInt(dttET.Rows(0)("et_conto")) Then
            dttET.Rows(0)("et_codpaga") = drwOff("td_codpaga")
            dttET.Rows(0)("et_datapag") = CLN__STD.NTSCDate(dttET.Rows(0)("et_datdoc"))
          End If
          ' The agent is copied only for a new document, so an existing order keeps its own.
          If bNew Then
            dttET.Rows(0)("et_codagen") = drwOff("td_codagen")
          End If
          dttET.Rows(0)("et_listino") = drwOff("td_listino")
          ' A non-zero td_consggconf sets delivery to the document date plus that many days, so 10
          ' gives the document date + 10. Otherwise the offer's td_datcons is used, and when that
          ' is blank the order's own date is written back through NTSCDate.
          If CLN__STD.NTSCInt(drwOff("td_consggconf")) <> 0 Then
            dttET.Rows(0)("et_datcons") = DateAdd("d", CLN__STD.NTSCInt(drwOff("td_consggconf")), CLN__STD.NTSCDate(dttET.Rows(0)("et_datdoc")))
          Else
            If CLN__STD.NTSCStr(drwOff("td_datcons")) <> "" Then
              dttET.Rows(0)("et_datcons") = CLN__STD.NTSCDate(drwOff("td_datcons"))
            Else
              dttET.Rows(0)("et_datcons") = CLN__STD.NTSCDate(dttET.Rows(0)("et_datcons"))
            End If
          End If
          dttET.Rows(0)("et_scont1") = drwOff("td_scont1")
          dttET.Rows(0)("et_scont2") = drwOff("td_scont2")
          dttET.Rows(0)("et_scopag") = drwOff("td_scopag")
          ' The nine fields below are copied only when the offer's td_conto equals the order's
          ' et_conto, so an offer for another account leaves them as they are.
          If CLN__STD.NTSCInt(drwOff("td_conto")) = CLN__STD.NTSCInt(dttET.Rows(0)("et_conto")) Then
            dttET.Rows(0)("et_codese") = drwOff("td_codese")
            dttET.Rows(0)("et_porto") = CLN__STD.NTSCStr(drwOff("td_porto"))
            dttET.Rows(0)("et_coddest") = drwOff("td_coddest")
            dttET.Rows(0)("et_coddest2") = drwOff("td_coddest2")
            dttET.Rows(0)("et_codagen2") = drwOff("td_codagen2")
            dttET.Rows(0)("et_abi") = drwOff("td_abi")
            dttET.Rows(0)("et_cab") = drwOff("td_cab")
            dttET.Rows(0)("et_banc1") = CLN__STD.NTSCStr(drwOff("td_banc1"))
            dttET.Rows(0)("et_banc2") = CLN__STD.NTSCStr(drwOff("td_banc2"))
          End If
          dttET.Rows(0)("et_contfatt") = drwOff("td_contfatt")
          dttET.Rows(0)("et_speacc") = drwOff("td_speacc")
          dttET.Rows(0)("et_speaccv") = drwOff("td_speaccv")
          dttET.Rows(0)("et_speimb") = drwOff("td_speimb")
          dttET.Rows(0)("et_speimbv") = drwOff("td_speimbv")
          dttET.Rows(0)("et_cambio") = drwOff("td_cambio")
          dttET.Rows(0)("et_organig") = drwOff("td_organig")
          'salvo il riferimento dell'offerta nella testata dell'ordine
          If CLN__STD.NTSCStr(dttET.Rows(0)("et_riferim")).Trim = "" Then
            dttET.Rows(0)("et_riferim") = CLN__STD.NTSCStr(drwOff("td_riferim"))
          End If
          If CLN__STD.NTSCStr(dttET.Rows(0)("et_note")).Trim = "" Then
            dttET.Rows(0)("et_note") = CLN__STD.NTSCStr(drwOff("td_note"))
          End If
          If CLN__STD.NTSCInt(drwOff("td_codchia")) <> 0 Then
            ' GetNnchiam fills dttCHIAM for the offer's td_codchia and only its first row is used.
            ' A false return or an empty result leaves the three fields unchanged.
            If oCldGsor.GetNnchiam(strDittaCorrente, CLN__STD.NTSCInt(drwOff("td_codchia")), dttCHIAM) Then
              If dttCHIAM.Rows.Count > 0 Then
                dttET.Rows(0)("et_commeca") = dttCHIAM.Rows(0)("op_commeca")
                dttET.Rows(0)("et_codcena") = dttCHIAM.Rows(0)("op_codcena")
                dttET.Rows(0)("et_codcfam") = CLN__STD.NTSCStr(dttCHIAM.Rows(0)("op_codcfam"))
              End If
            End If

          End If
          ' Falls back to the offer's td_codcfam when the lookup above left et_codcfam blank.
          If CLN__STD.NTSCStr(dttET.Rows(0)("et_codcfam")).Trim = "" And CLN__STD.NTSCStr(drwOff("td_codcfam")).Trim <> "" Then
            dttET.Rows(0)("et_codcfam") = CLN__STD.NTSCStr(drwOff("td_codcfam"))
          End If

          bTerzista = False

        Else
          ' The order already has lines, so the header is kept and each differing offer field adds
          ' a line to the confirmation text.
          strMsgConf = oApp.Tr(Me, 128581069784687500, "Attenzione! I seguenti campi dell'OFFERTA serie '|" & _
                                          drwOff("td_serie").ToString() & "|' numero |" & drwOff("td_numord").ToString() & _
                                          "| versione |" & drwOff("td_vers").ToString() & _
                                          "|, differiscono dal documento corrente:" & vbNewLine & vbNewLine)

          strMsgConfDett = ""

          'Gestione predefiniti in testata
          If CLN__STD.NTSCDec(drwOff("td_scont1")) <> CLN__STD.NTSCDec(dttET.Rows(0)("et_scont1")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128763308649548000, "- Sconto 1 di testata |" & CLN__STD.NTSCDec(drwOff("td_scont1")).ToString(oApp.FormatSconti) & "%|" & vbNewLine)
          End If
          If CLN__STD.NTSCDec(drwOff("td_scont2")) <> CLN__STD.NTSCDec(dttET.Rows(0)("et_scont2")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128763308705708000, "- Sconto 2 di testata |" & CLN__STD.NTSCDec(drwOff("td_scont2")).ToString(oApp.FormatSconti) & "%|" & vbNewLine)
          End If
          ' The payment code is the one field filled silently. With et_codpaga 0 and td_codpaga 5
          ' the order takes 5 and nothing is reported. With et_codpaga 3 and td_codpaga 5 a
          ' "Codice pagamento |5|" line is added. A td_codpaga of 0 is never reported.
          If CLN__STD.NTSCInt(drwOff("td_codpaga")) <> CLN__STD.NTSCInt(dttET.Rows(0)("et_codpaga")) Then
            If CLN__STD.NTSCInt(dttET.Rows(0)("et_codpaga")) = 0 And CLN__STD.NTSCInt(drwOff("td_codpaga")) <> 0 Then
              dttET.Rows(0)("et_codpaga") = CLN__STD.NTSCInt(drwOff("td_codpaga"))
            Else
              If CLN__STD.NTSCInt(drwOff("td_codpaga")) <> 0 Then
                strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128763308770760000, "- Codice pagamento |" & CLN__STD.NTSCInt(drwOff("td_codpaga")).ToString & "|" & vbNewLine)
              End If
            End If
          End If
          If CLN__STD.NTSCInt(drwOff("td_tipobf")) <> CLN__STD.NTSCInt(dttET.Rows(0)("et_tipobf")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128763308821772000, "- Codice tipo Bolla/Fattura |" & CLN__STD.NTSCInt(drwOff("td_tipobf")).ToString & "|" & vbNewLine)
          End If
          If CLN__STD.NTSCDec(drwOff("td_scopag")) <> CLN__STD.NTSCDec(dttET.Rows(0)("et_scopag")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128763308880272000, "- Sconto pagamento |" & CLN__STD.NTSCDec(drwOff("td_scopag")).ToString(oApp.FormatSconti) & "|" & vbNewLine)
          End If
          If CLN__STD.NTSCInt(drwOff("td_codagen")) <> CLN__STD.NTSCInt(dttET.Rows(0)("et_codagen")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128581682617187500, "- Codice agente |" & CLN__STD.NTSCInt(drwOff("td_codagen")).ToString & "|" & vbNewLine)
          End If
          If CLN__STD.NTSCInt(drwOff("td_codagen2")) <> CLN__STD.NTSCInt(dttET.Rows(0)("et_codagen2")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128763308990252000, "- Codice subagente |" & CLN__STD.NTSCInt(drwOff("td_codagen2")).ToString & "|" & vbNewLine)
          End If
          If CLN__STD.NTSCInt(drwOff("td_coddest")) <> CLN__STD.NTSCInt(dttET.Rows(0)("et_coddest")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128763309046412000, "- Codice 1° destinazione |" & CLN__STD.NTSCInt(drwOff("td_coddest")).ToString & "|" & vbNewLine)
          End If
          If CLN__STD.NTSCInt(drwOff("td_coddest2")) <> CLN__STD.NTSCInt(dttET.Rows(0)("et_coddest2")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128763309067940000, "- Codice 2° destinazione |" & CLN__STD.NTSCInt(drwOff("td_coddest2")).ToString & "|" & vbNewLine)
          End If
          If CLN__STD.NTSCInt(drwOff("td_codese")) <> CLN__STD.NTSCInt(dttET.Rows(0)("et_codese")) Then
            strMsgConfDett = strMsgConfDett & oApp.Tr(Me, 128763309172454000, "- Codice esenzione |" & CLN__STD.NTSCInt(drwOff("td_codese")).ToString & "|" & vbNewLine)
          End If

          If strMsgConfDett <> "" Then
            ' Answering yes imports the lines while keeping the order's header values, and "NO"
            ' skips this offer's lines.
            strMsgConf = strMsgConf & strMsgConfDett & vbNewLine & oApp.Tr(Me, 128763308592608000, "Forzare l'inserimento dell'OFFERTA mantenendo i dati di testata presenti nell'ordine?")
            oEvent = New NTSEventArgs("MSG_YESNO", strMsgConf)
            ThrowRemoteEvent(oEvent)
            If oEvent.RetValue = "NO" Then
              strMsgConfDett = ""
              GoTo SaltaMovOff
            End If
          End If


          strMsgConfDett = ""

        End If

        'Leggo il contenuto dell'offerta
        If Not oCldGsor.GetMovoff(strDittaCorrente, drwOff("td_tipork").ToString(), CLN__STD.NTSCInt(drwOff("td_anno")), drwOff("td_serie").ToString(), CLN__STD.NTSCInt(drwOff("td_numord")), CLN__STD.NTSCInt(drwOff("td_vers")), strSoloConfermate, dttMovOf) Then
          ' A failed read, or an offer with no lines as filtered by strSoloConfermate, jumps to
          ' the next offer without writing rows.
          GoTo SaltaMovOff
        End If

        If dttMovOf.Rows.Count = 0 Then
          GoTo SaltaMovOff
        End If

        'Importo le righe dell'offerta
        For Each drwMovOf In dttMovOf.Rows

          'Scrive le righe nella documentzione in funzione
          ScriviRigaOff(drwMovOf)

        Next
        ' Empties the lines table before the next offer is read into it.
        dttMovOf.Clear()

' Target of every skip: jumping here moves on to the next offer without undoing header values
' already written for this one, such as a payment code filled before the prompt.
SaltaMovOff:

      Next

      ' Because AND binds tighter than OR, this selects every 'T' row plus the 'B' rows whose
      ' ec_oqnum is above zero.
      drwEC = dttEC.Select("ec_flkit = 'T' OR ec_flkit = 'B' AND ec_oqnum > 0")

      'Risistemo i riferimenti ai documenti principali per i KIT all'interno documento, nel caso in cui
      'abbia importato un'offerta con un documento principale
      For nI = 0 To drwEC.Length - 1
        ' Looks for an 'A' or 'S' row with the same ec_ktriga and the same source document
        ' (ec_oqtipo, ec_oqanno, ec_oqserie, ec_oqnum). Text values go through CStrSQL while
        ' numbers are concatenated as they are. When a row is found, its ec_riga becomes the kit
        ' row's ec_ktriga.
        drwMovOf2 = dttEC.Select("(ec_flkit = 'A' OR ec_flkit = 'S')  AND ec_ktriga = " & drwEC(nI)("ec_ktriga").ToString() & " AND ec_oqtipo = " & _
                                CStrSQL(drwEC(nI)("ec_oqtipo").ToString()) & " AND ec_oqanno = " & drwEC(nI)("ec_oqanno").ToString() & " AND ec_oqserie = " & _
                                CStrSQL(drwEC(nI)("ec_oqserie").ToString()) & " AND ec_oqnum = " & drwEC(nI)("ec_oqnum").ToString())
        If drwMovOf2.Length > 0 Then
          drwEC(nI)("ec_ktriga") = drwMovOf2(0)("ec_riga")
        End If
      Next

      drwEC = dttEC.Select("ec_flkit = 'S' OR ec_flkit = 'A'")

      'Risistemo i riferimenti ai documenti principali per i KIT all'interno documento, nel caso in cui
      'NON ho importato un'offerta con un documento principale perchè sto ordinando tutti articoli semplici
      For nI = 0 To drwEC.Length - 1
        ' Every 'S' and 'A' row ends with ec_ktriga 0, whether or not it matched in the loop
        ' above.
        drwEC(nI)("ec_ktriga") = 0
      Next

      'Controllo se doveva essere generata in base alle configurazioni dell'art. una rigaec con impegno di taglia
      If dttEC.Select("ec_riga > " & nRigaSave & " AND xxo_codtagl > 0").Length > 0 Then
        ' Raised once, however many imported rows have xxo_codtagl above zero.
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128581866131406251, "Attenzione: tra le righe importate sono presenti articoli gestiti a taglie e colori. Per questi articoli la quantità è stata inserita tutta sulla prima taglia!")))
      End If


      'AGGIUNGO IN MODALITà CONCORRENZA BLOCCHI DOCUMENTO
      If nControllaConcorrenzaOggetti <> 0 Then
        ' Locks on the imported offers are registered only after the whole import has run, and
        ' only when concurrency control has any non-zero setting.
        For Each drwOff In dttOfferte.Rows
          DocumentLockAdd( _
                      drwOff("td_tipork").ToString(), _
                      CLN__STD.NTSCInt(drwOff("td_anno")), _
                      drwOff("td_serie").ToString(), _
                      CLN__STD.NTSCInt(drwOff("td_numord")), _
                      CLN__STD.NTSCInt(drwOff("td_vers")), _
                      False)
        Next
      End If


      ' Reached only when no lock cancelled the import and no exception occurred; otherwise the
      ' function returns its default False.
      ImportaOfferte = True

    Catch ex As Exception

      ' GestErrorCallThrow chooses between rethrowing as NTSException and reporting through a
      ' remote event. In the latter case the function returns False.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If

    Finally

      ' Runs on every exit, including the lock cancellation and errors, and marks all pending
      ' header and line changes as unchanged.
      dttET.AcceptChanges()
      dttEC.AcceptChanges()

      ' The temporary tables are emptied here as well, since a skip or an exception can leave rows
      ' in them.
      dttCHIAM.Clear()

      dttMovOf.Clear()

    End Try

  End Function

#End Region

End Class
