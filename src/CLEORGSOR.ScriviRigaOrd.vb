' Copies one source order line (dtrMo) into a new row of the document line table dttEC, along with
' its quantities, prices, discounts, commissions and origin references. It first decides whether
' the line is skipped or how much is moved, either the full remaining quantity or the partial
' amount in xx_quadaeva converted to packages. It then computes line values using the header row
' dttET.Rows(0) and the caller's discounts. While the row is added, the shared flag
' bInImportRigheOrd is True, and the Finally block always resets it. The new row is removed again
' if the customisation hook ScriviRigaOrd_Pers, the validation in RecordSalva or any later step
' fails.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLEORGSOR
	Inherits CLEMGDOCU
	
	
	'---------------------------------------------------------------------------------------
	' Procedure : ScriviRigaOrd
	' DateTime  : 27/02/2008 10:13
	' Purpose   : SCRIVO RIGA DI ORDINE CLIENTE CON RIFERIMENTO A OFFERTA CLIENTE
	'---------------------------------------------------------------------------------------
	Public Overridable Function ScriviRigaOrd(ByRef dtrMo As Data.DataRow, ByVal dSc1 As Decimal, ByVal dSc2 As Decimal, ByVal dScpag As Decimal) As Boolean
		' True when the quantity to move equals everything still open on the source line; this
		' decides between full and partial transfer.
		Dim bTrasferitoTuttoDaRiga As Boolean
		Dim bImportato As Boolean = False
		Dim bImportatoTCO As Boolean = False
		' Quantity moved into the new line; package count and values are derived from it.
		Dim dR_quanta_eva As Decimal
		Dim dR_Colli As Decimal
		Dim dR_Valore As Decimal
		Dim dR_ValoreV As Decimal
		' Value using the caller's discounts dSc1, dSc2 and dScpag instead of the header's; it is
		' stored as the value available from the origin.
		Dim dR_ValoreDis As Decimal
		Dim dR_Provv As Decimal
		Dim dR_Provv2 As Decimal
		Dim sMsg As String = ""
		' Balance flag for the new line: "S" on a full transfer, otherwise copied from
		' xx_flevasdaeva.
		Dim sSalvoConsegnato As String = ""
		'
		Dim i As Integer
		'
		bTrasferitoTuttoDaRiga = False
		dR_quanta_eva = Decimal.Zero                    'QUANTA EVASA RIGA
		dR_Colli = Decimal.Zero
		'----------------------------------------------------
		' Try generale
		'----------------------------------------------------
		Try
			'
			'SETTO PROPRIETA' SC RIGA
			'682263 
			'
			With dtrMo
				'
				'CONSEGNATO IMPORTATO TOTALMENTE
				'
				If (ArrDbl(NTSCDec(.Item("mo_quant")) - NTSCDec(.Item("mo_quaeva")), 3) = ArrDbl(NTSCDec(.Item("xx_quadaeva")), 3)) Then
					' Both sides are rounded to 3 decimals before comparing. Example: mo_quant 10,
					' mo_quaeva 4, xx_quadaeva 6 gives 6 = 6, so this is a full transfer.
					bTrasferitoTuttoDaRiga = True
				Else
					' A partial transfer; a later check can still end the method when xx_quadaeva
					' is not positive.
					bTrasferitoTuttoDaRiga = False
				End If
				'
				If (NTSCDec(.Item("xx_quadaeva")) <= 0 And bTrasferitoTuttoDaRiga = False) Then
					' se quantita a evadere della riga <= 0 allora posso uscire
					ScriviRigaOrd = True
					' Nothing to move, so the line counts as handled and True is returned. If the
					' open quantity and xx_quadaeva are both zero, the test above is True, this
					' branch is not taken, and a zero-quantity line is written unless mo_flevapre
					' is "S".
					Exit Function
					'
					' se la quantita dell'offerta e' completamente consegnata esco
					'
				ElseIf (NTSCStr(.Item("mo_flevapre")) = "S") Then
					' se quantita dell'offerta e' completamente consegnata allora posso uscire
					ScriviRigaOrd = True
					' A source line whose estimate is flagged "S" is always skipped with True,
					' whatever quantity was requested.
					Exit Function
				End If
				'
				'CONSEGNATO IMPORTATO TOTALMENTE
				'
				If bTrasferitoTuttoDaRiga Then
					' A full transfer takes the exact open quantity and open packages from the
					' source, not the rounded xx_quadaeva.
					dR_quanta_eva = NTSCDec(.Item("mo_quant")) - NTSCDec(.Item("mo_quaeva"))
					dR_Colli = NTSCDec(.Item("mo_colli")) - NTSCDec(.Item("mo_coleva"))
					' Marks the new line as balancing the source line.
					sSalvoConsegnato = "S"
				Else
					' A partial transfer moves only the requested quantity, and the package count
					' must be rebuilt from it through the units-of-measure conversion.
					dR_quanta_eva = NTSCDec(dtrMo.Item("xx_quadaeva"))
					' Conversion uses the article, units and the three measures of the source
					' line, with 3 decimals.
					If Not oCleComm.ConvQuantUM(strDittaCorrente, .Item("mo_codart").ToString, .Item("mo_ump").ToString, dR_quanta_eva, NTSCDec(.Item("mo_misura1")), NTSCDec(.Item("mo_misura2")), NTSCDec(.Item("mo_misura3")), .Item("mo_unmis").ToString, dR_Colli, sMsg, 3, ".", ".", -1D, ".", -1D, ".", ".") Then
						' On a failed conversion any message is raised as a remote event and False
						' is returned without adding a row.
						If sMsg <> "" Then ThrowRemoteEvent(New NTSEventArgs("", sMsg))
						ScriviRigaOrd = False
						Exit Function
					Else
						' On success a non-empty message is still shown, as a warning, and
						' processing continues.
						If sMsg <> "" Then ThrowRemoteEvent(New NTSEventArgs("", sMsg))
					End If
					' The balance flag comes from the request, so a partial transfer can still
					' close the source line.
					sSalvoConsegnato = .Item("xx_flevasdaeva").ToString
				End If
				'
				'Settato colli a 0
				'
				If NTSCDec(.Item("mo_colli")) = 0 Then dR_Colli = Decimal.Zero
				'
				'CONTROLLI PER IL TOTALE
				'
				If .Item("mo_umprz").ToString <> "S" Then
					' Line value: price times quantity over mo_perqta, times each (100 -
					' discount)/100 for mo_scont1..6 and mo_scontp, minus mo_scontv, rounded with
					' the decimals of currency 0; then the header discounts et_scont1, et_scont2
					' and et_scopag are applied and the result is rounded again. Example: price
					' 10, quantity 5, perqta 1, scont1 10, rest 0 gives 45; header et_scont1 5
					' gives 42.75.
					dR_Valore = ArrDbl(ArrDbl(NTSCDec(.Item("mo_prezzo")) * dR_quanta_eva / NTSCDec(.Item("mo_perqta")) * (100 - NTSCDec(.Item("mo_scont1"))) / 100 * (100 - NTSCDec(.Item("mo_scont2"))) / 100 * (100 - NTSCDec(.Item("mo_scont3"))) / 100 * (100 - NTSCDec(.Item("mo_scont4"))) / 100 * (100 - NTSCDec(.Item("mo_scont5"))) / 100 * (100 - NTSCDec(.Item("mo_scont6"))) / 100 * (100 - NTSCDec(.Item("mo_scontp"))) / 100 - NTSCDec(.Item("mo_scontv")), oCldGsor.TrovaNdec(0)) * (100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100 * (100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100 * (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100, oCldGsor.TrovaNdec(0))
					' The foreign-currency value stays zero unless the header has a currency code.
					dR_ValoreV = Decimal.Zero
					' Same formula on mo_prezvalc, rounded with the decimals returned for the
					' header currency.
					If NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 Then dR_ValoreV = ArrDbl(ArrDbl(NTSCDec(.Item("mo_prezvalc")) * dR_quanta_eva / NTSCDec(.Item("mo_perqta")) * (100 - NTSCDec(.Item("mo_scont1"))) / 100 * (100 - NTSCDec(.Item("mo_scont2"))) / 100 * (100 - NTSCDec(.Item("mo_scont3"))) / 100 * (100 - NTSCDec(.Item("mo_scont4"))) / 100 * (100 - NTSCDec(.Item("mo_scont5"))) / 100 * (100 - NTSCDec(.Item("mo_scont6"))) / 100 * (100 - NTSCDec(.Item("mo_scontp"))) / 100 - NTSCDec(.Item("mo_scontv")), oCldGsor.TrovaNdec(NTSCInt(dttET.Rows(0).Item("et_valuta")))) * (100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100 * (100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100 * (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100, oCldGsor.TrovaNdec(NTSCInt(dttET.Rows(0).Item("et_valuta"))))
					' Same line formula, but the caller's dSc1, dSc2 and dScpag replace the header
					' discounts.
					dR_ValoreDis = ArrDbl(ArrDbl(NTSCDec(.Item("mo_prezzo")) * dR_quanta_eva / NTSCDec(.Item("mo_perqta")) * (100 - NTSCDec(.Item("mo_scont1"))) / 100 * (100 - NTSCDec(.Item("mo_scont2"))) / 100 * (100 - NTSCDec(.Item("mo_scont3"))) / 100 * (100 - NTSCDec(.Item("mo_scont4"))) / 100 * (100 - NTSCDec(.Item("mo_scont5"))) / 100 * (100 - NTSCDec(.Item("mo_scont6"))) / 100 * (100 - NTSCDec(.Item("mo_scontp"))) / 100 - NTSCDec(.Item("mo_scontv")), oCldGsor.TrovaNdec(0)) * (100 - dSc1) / 100 * (100 - dSc2) / 100 * (100 - dScpag) / 100, oCldGsor.TrovaNdec(0))
				Else
					' When mo_umprz is "S" the price applies per package, so dR_Colli replaces the
					' quantity in the formulas.
					dR_Valore = ArrDbl(ArrDbl(NTSCDec(.Item("mo_prezzo")) * dR_Colli / NTSCDec(.Item("mo_perqta")) * (100 - NTSCDec(.Item("mo_scont1"))) / 100 * (100 - NTSCDec(.Item("mo_scont2"))) / 100 * (100 - NTSCDec(.Item("mo_scont3"))) / 100 * (100 - NTSCDec(.Item("mo_scont4"))) / 100 * (100 - NTSCDec(.Item("mo_scont5"))) / 100 * (100 - NTSCDec(.Item("mo_scont6"))) / 100 * (100 - NTSCDec(.Item("mo_scontp"))) / 100 - NTSCDec(.Item("mo_scontv")), oCldGsor.TrovaNdec(0)) * (100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100 * (100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100 * (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100, oCldGsor.TrovaNdec(0))
					dR_ValoreV = Decimal.Zero
					If NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 Then dR_ValoreV = ArrDbl(ArrDbl(NTSCDec(.Item("mo_prezvalc")) * dR_Colli / NTSCDec(.Item("mo_perqta")) * (100 - NTSCDec(.Item("mo_scont1"))) / 100 * (100 - NTSCDec(.Item("mo_scont2"))) / 100 * (100 - NTSCDec(.Item("mo_scont3"))) / 100 * (100 - NTSCDec(.Item("mo_scont4"))) / 100 * (100 - NTSCDec(.Item("mo_scont5"))) / 100 * (100 - NTSCDec(.Item("mo_scont6"))) / 100 * (100 - NTSCDec(.Item("mo_scontp"))) / 100 - NTSCDec(.Item("mo_scontv")), oCldGsor.TrovaNdec(NTSCInt(dttET.Rows(0).Item("et_valuta")))) * (100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100 * (100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100 * (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100, oCldGsor.TrovaNdec(NTSCInt(dttET.Rows(0).Item("et_valuta"))))
					dR_ValoreDis = ArrDbl(ArrDbl(NTSCDec(.Item("mo_prezzo")) * dR_Colli / NTSCDec(.Item("mo_perqta")) * (100 - NTSCDec(.Item("mo_scont1"))) / 100 * (100 - NTSCDec(.Item("mo_scont2"))) / 100 * (100 - NTSCDec(.Item("mo_scont3"))) / 100 * (100 - NTSCDec(.Item("mo_scont4"))) / 100 * (100 - NTSCDec(.Item("mo_scont5"))) / 100 * (100 - NTSCDec(.Item("mo_scont6"))) / 100 * (100 - NTSCDec(.Item("mo_scontp"))) / 100 - NTSCDec(.Item("mo_scontv")), oCldGsor.TrovaNdec(0)) * (100 - dSc1) / 100 * (100 - dSc2) / 100 * (100 - dScpag) / 100, oCldGsor.TrovaNdec(0))
				End If
				'
				dR_Provv = ArrDbl(dR_Valore * NTSCDec(.Item("mo_provv")) / 100 * 100 / (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))), oCldGsor.TrovaNdec(0))
				' Commission is taken on the value with the payment discount removed again.
				' Example: value 90, mo_provv 5, et_scopag 10 gives 90*5/100 = 4.5, then
				' 4.5*100/90 = 5. An et_scopag of 100 divides by zero and ends in the Catch block.
				dR_Provv2 = ArrDbl(dR_Valore * NTSCDec(.Item("mo_provv2")) / 100 * 100 / (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))), oCldGsor.TrovaNdec(0))
			End With
			'
			'SEGNO CHE STO IMPORTANDO LE RIGHE ALTRIMENTI DA PROBLEMI QUANDO INSERISCO SC 1 e 2
			'
			bInImportRigheOrd = True
			'
			'AGGIUNGO RIGA IN EC
			'
			dttEC.Rows.Add(dttEC.NewRow)
			' Set right after the row is added, so the Catch block knows to delete a half-filled
			' row.
			bImportato = True
			' The row just added is the last one; every later step addresses it through Rows.Count
			' - 1.
			With dttEC.Rows(dttEC.Rows.Count - 1)
				'
				'SETTO LE PROPRIETA
				'
				.Item("codditt") = "."                                                              'SEGNALIATORE IMPORTAZIONE SORG
				' Replaces the "." written just above with the current company code.
				.Item("codditt") = strDittaCorrente
				.Item("ec_codart") = dtrMo.Item("mo_codart").ToString
				.Item("ec_fase") = NTSCInt(dtrMo.Item("mo_fase"))
				.Item("ec_descr") = dtrMo.Item("mo_descr")
				.Item("ec_desint") = dtrMo.Item("mo_desint")
				.Item("ec_controp") = dtrMo.Item("mo_controp")
				.Item("ec_contocontr") = dtrMo.Item("mo_contocontr")
				.Item("ec_codiva") = dtrMo.Item("mo_codiva")
				.Item("ec_note") = dtrMo.Item("mo_note")
				.Item("ec_stasino") = dtrMo.Item("mo_stasino")
				.Item("ec_flkit") = dtrMo.Item("mo_flkit")
				' For kit lines (mo_flkit "A" or "S") the kit link is the source line's own
				' number; for others it is the source's mo_ktriga.
				.Item("ec_ktriga") = NTSCInt(IIf(dtrMo.Item("mo_flkit").ToString = "A" Or dtrMo.Item("mo_flkit").ToString = "S", dtrMo.Item("mo_riga"), dtrMo.Item("mo_ktriga")))
				.Item("ec_codtpro") = dtrMo.Item("mo_codtpro")
				.Item("ec_commen") = dtrMo.Item("mo_commen")
				.Item("ec_codcfam") = NTSCStr(dtrMo.Item("mo_codcfam"))
				.Item("ec_commeca") = dtrMo.Item("mo_commeca")
				.Item("ec_subcommeca") = dtrMo.Item("mo_subcommeca")
				'
				.Item("ec_codcena") = dtrMo.Item("mo_codcena")
				.Item("ec_confermato") = dtrMo.Item("mo_confermato")
				.Item("ec_lotto") = dtrMo.Item("mo_lotto")
				.Item("ec_rilasciato") = dtrMo.Item("mo_rilasciato")
				.Item("ec_aperto") = dtrMo.Item("mo_aperto")
				.Item("ec_datconsor") = dtrMo.Item("mo_datconsor")
				.Item("ec_codclie") = dtrMo.Item("mo_codclie")
				.Item("ec_flforf") = dtrMo.Item("mo_flforf")
				.Item("ec_matric") = dtrMo.Item("mo_matric")
				.Item("ec_verdb") = dtrMo.Item("mo_verdb")
				'
				'STESSE PROP DI TD
				'
				.Item("ec_qtap") = dtrMo.Item("mo_qtap")                            'PRENOTATI
				.Item("ec_qtapeva") = dtrMo.Item("mo_qtapeva")                      'PRENOTATI EVASI
				.Item("ec_qtappre") = dtrMo.Item("mo_qtappre")
				'
				'IMPORT PREZZI
				.Item("ec_przp") = dtrMo.Item("mo_przp")                            'PREZZO DI CARICO
				.Item("ec_przpval") = dtrMo.Item("mo_przpval")
				.Item("ec_przpiva") = dtrMo.Item("mo_przpiva")
				'
				.Item("ec_oaqtapdis") = dtrMo.Item("mo_oaqtapdis")                  'QTA PRENOTATA MAGAZZINO PER DISPONIBILITA' DA DOCU
				'
				'STESSE PROP 
				'
				.Item("ec_codlavo") = dtrMo.Item("mo_codlavo")
				.Item("ec_ubicaz") = dtrMo.Item("mo_ubicaz")
				.Item("ec_datini") = dtrMo.Item("mo_datini")                        'DATA INIZIO
				.Item("ec_datfin") = dtrMo.Item("mo_datfin")                        'DATA FINE CONSEGNA
				'
				'CAMPI ORDINE DI ORIGINE
				'
				.Item("ec_oatipo") = dtrMo.Item("mo_tipork")
				.Item("ec_oaanno") = dtrMo.Item("mo_anno")
				.Item("ec_oaserie") = dtrMo.Item("mo_serie")
				.Item("ec_oanum") = dtrMo.Item("mo_numord")
				.Item("ec_oariga") = dtrMo.Item("mo_riga")
				'-----------------------------------------
				.Item("ec_oaqtadis") = dR_quanta_eva
				.Item("ec_oacoldis") = dR_Colli
				.Item("ec_oavaldis") = dR_ValoreDis
				.Item("ec_oasalcon") = sSalvoConsegnato
				'
				'OBSOLETO
				'
				.Item("ec_misura1") = NTSCDec(dtrMo.Item("mo_misura1"))
				.Item("ec_misura2") = NTSCDec(dtrMo.Item("mo_misura2"))
				.Item("ec_misura3") = NTSCDec(dtrMo.Item("mo_misura3"))
				.Item("ec_unmis") = NTSCStr(dtrMo.Item("mo_unmis"))                           'UNITA MISURA
				'
				'MESSO DOPO IL SETTAGGIO COLLI E PRIMA DI QUANT PER SCRITURA MOVIMENTO
				'PER VISUALIZZARE AZZERATO IN GRID
				'
				.Item("ec_colli") = dR_Colli
				.Item("ec_quant") = dR_quanta_eva
				' Every line written here is flagged "C", whether the transfer was full or
				' partial.
				.Item("ec_flevas") = "C"                                            'SEGNALIATORE RIGA CONSEGNATA PER OFFERTE
				'------------------------------------------
				'
				'PREVENTIVO
				'
				.Item("ec_colpre") = dtrMo.Item("mo_colpre")                        'COLLI PREVENTIVO
				.Item("ec_quapre") = dtrMo.Item("mo_quapre")                        'QUANTITA' PREVENTIVO
				.Item("ec_flevapre") = dtrMo.Item("mo_flevapre")
				.Item("ec_unmis") = dtrMo.Item("mo_unmis")                          'UNITA DI MISURA
				'
				'PREZZI E SCONTI
				'
				'BUG 9752. SE NEL DOCUMENTO VINCOLANTE IL CAMPO PREZZO E IN PARTICOLARE IL CAMPO UMPRZ E' STATO MODIFICATO MANUALMENTE, ORA VERRA'
				'SUBITO CALCOLATO CIO' CHE SERVE PER IL CALCOLO DELLA PROVVIGIONE (CLIENTE, AGENTE 1, AGENTE 2), EVITANDO COSI' DI FARE TUTTO CIO' AL SALVATAGGIO,
				'COME AVVIENE PER TUTTI QUEI DOCUMENTI DOVE SI COPIA IL DOCUMENTO VINCOLANTE DA CUI SI PROVIENE, ANZICHE' RICALCOLARE.
				'SE TORNASSI ALLA SITUAZ. PRECEDENTE, LA PROBLEMATICA INDICATA AL BUG 9752 SI AVREBBE SEMPRE
				If Not fRicalcPrez Then
					.Item("ec_flprznet") = dtrMo.Item("mo_flprznet")
					.Item("ec_umprz") = dtrMo.Item("mo_umprz")
					.Item("ec_prezivav") = NTSCDec(dtrMo.Item("mo_prezivav"))
					.Item("ec_preziva") = NTSCDec(dtrMo.Item("mo_preziva"))
					.Item("ec_prezvalc") = NTSCDec(dtrMo.Item("mo_prezvalc"))
					.Item("ec_prezzo") = NTSCDec(dtrMo.Item("mo_prezzo"))
					.Item("ec_prelist") = NTSCDec(dtrMo.Item("mo_prelist"))
					'
					.Item("ec_valore") = dR_Valore
					.Item("ec_valorev") = dR_ValoreV
					'
					'OBSOLLETO MANTENGO PER OGGI
					'
					.Item("ec_valoremm") = dR_Valore
					'
					.Item("ec_umprz") = dtrMo.Item("mo_umprz")
				End If
				'
				'SCONTI
				'
				If Not fRicalcScon Then
					.Item("ec_scont1") = NTSCDec(dtrMo.Item("mo_scont1"))
					.Item("ec_scont2") = NTSCDec(dtrMo.Item("mo_scont2"))
					.Item("ec_scont3") = NTSCDec(dtrMo.Item("mo_scont3"))
					.Item("ec_scont4") = NTSCDec(dtrMo.Item("mo_scont4"))
					.Item("ec_scont5") = NTSCDec(dtrMo.Item("mo_scont5"))
					.Item("ec_scont6") = NTSCDec(dtrMo.Item("mo_scont6"))
					.Item("ec_scontp") = NTSCDec(dtrMo.Item("mo_scontp"))
					.Item("ec_scontv") = 0
				End If
				' Commission rates, the amounts from dR_Provv and dR_Provv2, and mo_ricimp are
				' copied unless commissions are to be recalculated.
				If Not fRicalcProv Then
					.Item("ec_provv") = dtrMo.Item("mo_provv")
					.Item("ec_provv2") = dtrMo.Item("mo_provv2")
					.Item("ec_vprovv") = dR_Provv
					.Item("ec_vprovv2") = dR_Provv2
					.Item("ec_ricimp") = dtrMo.Item("mo_ricimp")
				End If
				'
				'STESSE PROPRIETA' RIGA
				'
				.Item("ec_codrepr1") = dtrMo.Item("mo_codrepr1")
				.Item("ec_codrepr2") = dtrMo.Item("mo_codrepr2")
				.Item("ec_codrepr3") = dtrMo.Item("mo_codrepr3")
				.Item("ec_codrepr4") = dtrMo.Item("mo_codrepr4")
				.Item("ec_codrepr5") = dtrMo.Item("mo_codrepr5")
				.Item("ec_codrepr6") = dtrMo.Item("mo_codrepr6")
				.Item("ec_codrepr1out") = dtrMo.Item("mo_codrepr1out")
				.Item("ec_codrepr2out") = dtrMo.Item("mo_codrepr2out")
				.Item("ec_codrepr3out") = dtrMo.Item("mo_codrepr3out")
				.Item("ec_codrepr4out") = dtrMo.Item("mo_codrepr4out")
				.Item("ec_codrepr5out") = dtrMo.Item("mo_codrepr5out")
				.Item("ec_codrepr6out") = dtrMo.Item("mo_codrepr6out")
				.Item("ec_tiporiga") = dtrMo.Item("mo_tiporiga")
				'
				.Item("ec_flprzmod") = dtrMo.Item("mo_flprzmod")
				' The "modified" flags travel with the line, so manual edits on the source are
				' still known on the new line.
				.Item("ec_flsc1mod") = dtrMo.Item("mo_flsc1mod")
				.Item("ec_flsc2mod") = dtrMo.Item("mo_flsc2mod")
				.Item("ec_flsc3mod") = dtrMo.Item("mo_flsc3mod")
				.Item("ec_flsc4mod") = dtrMo.Item("mo_flsc4mod")
				.Item("ec_flsc5mod") = dtrMo.Item("mo_flsc5mod")
				.Item("ec_flsc6mod") = dtrMo.Item("mo_flsc6mod")
				.Item("ec_flprov1mod") = dtrMo.Item("mo_flprov1mod")
				.Item("ec_flprov2mod") = dtrMo.Item("mo_flprov2mod")
				.Item("ec_scpercdiff") = dtrMo.Item("mo_scpercdiff")
				.Item("ec_prov1percdiff") = dtrMo.Item("mo_prov1percdiff")
				.Item("ec_prov2percdiff") = dtrMo.Item("mo_prov2percdiff")
				'
			End With
			'
			'SE IMPORTO ANCHE TUTTO TCO
			'
			If bModTCO Then
				'
				If Not dtrMo("mo_quant01").Equals(DBNull.Value) Then
					' Set before writing so the Catch block also removes the dttECTC row on an
					' error.
					bImportatoTCO = True
					With dttECTC.Rows(dttECTC.Rows.Count - 1)
						'
						For i = 1 To 24
							' Each of the 24 slots gets xx_quadaevaNN rounded to 3 decimals, as
							' both quantity and available quantity, in the last row currently in
							' dttECTC. This only happens when the module is active and mo_quant01
							' is not null.
							dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_quant" & i.ToString("00")) = ArrDbl(NTSCDec(dtrMo.Item("xx_quadaeva" & i.ToString("00"))), 3)
							dttECTC.Rows(dttECTC.Rows.Count - 1)("ec_qtadis" & i.ToString("00")) = ArrDbl(NTSCDec(dtrMo.Item("xx_quadaeva" & i.ToString("00"))), 3)
						Next i
						'
					End With
				End If
			End If
			'
			'SETTO PROP RIGA_PERS
			'
			If Not ScriviRigaOrd_Pers(dttEC.Rows(dttEC.Rows.Count - 1), dtrMo) Then
				' If the customisation hook rejects the line, the new row is deleted and False is
				' returned, so dttEC keeps no partial line.
				dttEC.Rows(dttEC.Rows.Count - 1).Delete()
				Return False
			End If
			'
			'AGGIUNGI RIGA PER FAR SI CHE SI CONTROLLA IL TUTTO OK DI QUANTOCHE SALVO SEMPRE
			'
			If Not RecordSalva(dttEC.Rows.Count - 1, False, Nothing) Then
				' RecordSalva checks the new row by index; on failure the row is deleted and False
				' is returned.
				dttEC.Rows(dttEC.Rows.Count - 1).Delete()
				Return False
			End If
			'
			Return True
			'
			'----------------------------------------------------
			' errore
			'----------------------------------------------------
		Catch ex As Exception
			' Removes the row added in this call, and the dttECTC row if the slot loop started,
			' before the error is reported.
			If bImportato Then dttEC.Rows(dttEC.Rows.Count - 1).Delete()
			If bImportatoTCO Then dttECTC.Rows(dttECTC.Rows.Count - 1).Delete()
			' GestErrorCallThrow decides whether the error is rethrown as NTSException or only
			' raised as a remote event.
			If GestErrorCallThrow() Then
				'
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
				'
			Else
				'
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
				' Leaves without setting a result, so the function returns False. The Finally
				' block still clears bInImportRigheOrd, as it does on every return, including the
				' early exits.
				Exit Function
				'
			End If
			'----------------------------------------------------
			' Finally per resettare bInImportRigheOrd
			'----------------------------------------------------
		Finally
			'RESETTO IMPORT RIGHE ORD
			bInImportRigheOrd = False
		End Try
	End Function
End Class
