' Builds the data rows for printed instalment payment slips that each carry a barcode.
' CR_InizializzaBollettini reads the print options and asks BARCODE_GeneraCollBarcodeDaRate for
' the barcode records. It lets BARCODE_AssegnaRigheAggiuntive attach user-entered extra rows and
' adds collection fee rows. It then splits each barcode's details across as many slips as the
' per-slip limit requires, filling the caller's two output lists. The barcode collection is saved
' last, and if saving fails the barcode strings are blanked on the slips already built.
' BARCODE_GeneraStringaBarcode picks the barcode format from an origin catalog entry, while the
' other helpers build detail descriptions and split a previous-balance amount out of a rate.
Imports TalleRio.GEZION
Imports TalleRio.FunzioniGlobali
Imports TalleRio.CustomQueries
Imports Microsoft.VisualBasic.FileIO
Imports System.Linq
Partial Public Module FunzioniEStampeBralaTix

	''' <summary>
	''' Fills pCR_BollettiniRestituiti with one header record per printed slip and
	''' pCR_RateRestituite with detail lines linked to each header through its Id1.
	''' pBarCodeRestituiti may be passed as Nothing and is then created here. Both output lists must
	''' already exist, since items are added to them directly. A date is asked for interactively
	''' only when a single slip is requested and pDataBollettini was left at its default.
	''' </summary>
	Public Sub CR_InizializzaBollettini(pOpzioniStampa As COpzioniStampa, ByRef pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef pCondominio As CCondominio, pAmministratore As CAmministratore, ByRef pQuotePersone As CPerCollection, ByRef pContoCorrente As CContoCorrente, _
									   ByRef pScadenze As CPerCollection, ByRef pCR_BollettiniRestituiti As List(Of CCR_Anagrafica), ByRef pCR_RateRestituite As List(Of CCR_Item1), _
									   ByRef pBarCodeRestituiti As CPerCollection, ByVal pTipoBollettino As eTipoDescrizioneInterniBollettiniRate, _
									   Optional ByVal pMassimoNumeroDettagliPerBollettino As Integer = 9999, Optional ByVal pDataBollettini As Date = Nothing, Optional pNumeroRighePerOgniDettaglio As Integer = 1)

		' Running slip number across all barcodes, passed to CR_InizializzaBollettinoRata so that
		' each slip gets its own counter even when one barcode spans several pages.
		Dim aContBollettini As Integer = 0
		Dim aUnitàIntestazione As String = ""
		Dim aOrigineSuggerita As CCatalogo
		Dim aIndice As Integer, aBarcode As CBarCodeRata
		Dim aDettaglio As CBarCodeRata_Dettaglio
		' Each option comes back as a string and is converted with CBool or CDbl, so a stored
		' value that cannot be converted makes these lines throw.
		Dim aRaggruppaInterni As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("RaggruppaInterni", True, True, True).ValoreStringa)
		Dim aOrdinaPerInterno As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_OrdinaPerInterno", True, True, True).ValoreStringa)
		Dim aMostraInterni As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("MostraInterni", True, True, True).ValoreStringa)
		Dim aBollettinoUnico As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("UnicoBollettino", True, False, True).ValoreStringa)
		' Inverted: true means zero-amount instalments are kept; it is negated again when passed
		' to the barcode generator.
		Dim aRateNulleYN As Boolean = Not (CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("NoRateNulle", True, False, True).ValoreStringa))
		Dim aDisabilitaPostalizzazione As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_DisabilitaPostalizzazione", True, False, True).ValoreStringa)
		Dim aMostraPiano As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraPiano", True, False, True).ValoreStringa)
		Dim aMostraDataRata As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraDataRata", True, False, True).ValoreStringa)
		Dim aMostraImportoRata As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_Descrizione_MostraImportoRata", True, False, True).ValoreStringa)
		Dim aUsaNomeUI As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_UsaNomeUI", True, False, True).ValoreStringa)
		Dim aEvidenziaSaldoIniziale As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_EvidenziaSaldoIniziale", True, False, True).ValoreStringa)
		Dim aAggiungiRigheAggiuntive As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("RigheAggiuntive", True, False, True).ValoreStringa)
		' Fixed collection fee: when non-zero it adds a fee row, and for non-triple slips it is
		' also added to each slip's Importo1.
		Dim aSpesaIncassoDaImpostare As Double = CDbl(pOpzioniStampa.TrovaParametroPerNomeProprietà("SpesaIncasso", True, 0, True).ValoreStringa)
		Dim aUsaBarCode As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_Barcode", True, True, True).ValoreStringa)

		Dim aDicituraSaldoIniziale As String = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_DicituraSaldoIniziale", True, "Saldo precedente", True).ValoreStringa
		' These two stay strings here and are converted with CBool only when passed to
		' BARCODE_GeneraCollBarcodeDaRate.
		Dim aDescrizioneNoEsercizioInSaldoPrecedente As String = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_NoEsercizioInSaldoPrecedente", True, False, True).ValoreStringa
		Dim aDescrizioneUsaSaldoRata As String = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_UsaSaldoRata", True, False, True).ValoreStringa

		' The "BOL" origin entry is one that BARCODE_GeneraStringaBarcode routes to the MAV
		' generator.
		aOrigineSuggerita = MainDB().TrovaCollezioneGlobale("OrigineBarcode").TrovaIlPrimoDalValoreDelCampo("Valore", "BOL", False, "", False, "")
		Dim aBarAttuale As String
		Dim anUI As CUnitàImmobiliare, aDataTemp As Date
		If (pBarCodeRestituiti Is Nothing) Then pBarCodeRestituiti = New CPerCollection(GetType(CBarCodeRata), Nothing, Nothing)
		'ATTENZIONE ALLORCHE SI CAMBIA IL FORMATO DI STAMPA DEL BARCODE PER COMPATTIBILITà CON IL RID

		Dim aAnagrafica As CCR_Anagrafica
		' One time-based string is shared by every barcode generated in this call.
		Dim aTitoloBarcode As String = BARCODE_GeneraStringaTemporaleMAV()
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		If aBollettinoUnico AndAlso (pDataBollettini = Date.MinValue) Then

			' With a single slip and no date given, the user is asked for the due date; under the
			' debugger the dialog is prefilled with today's date.
			Dim aFormSceltaData As New frmChiediData()

			aDataTemp = Date.MinValue
			If MainController.IsDebugging Then
				aDataTemp = Today.Date
			End If

			pDataBollettini = aFormSceltaData.Mostra("EMISSIONE BOLLETTINO RATA", _
													"Creazione bollettino", _
													"Data scadenza da inserire nel bollettino", aDataTemp, True, False)
			' A Date.MinValue answer is replaced by 31/12/9998, which serves as a no-date marker:
			' extra rows then receive Date.MinValue, and detail lines carrying that date print no
			' date.
			If pDataBollettini = Date.MinValue Then pDataBollettini = #12/31/9998#

		End If

		'RICAVO IL BARCODE VALIDO PER MAV E RID , INOLTRE GENERO PER CIASCUNA RATA IL BARCODE RELATIVO
		pBarCodeRestituiti.AggiungiSottoCollezione(BARCODE_GeneraCollBarcodeDaRate(aOrigineSuggerita, pCondominio, pContoCorrente, aRaggruppaInterni, pQuotePersone, pScadenze, aTitoloBarcode, False, CBool(aDescrizioneUsaSaldoRata), aBollettinoUnico, pDataBollettini, False, Not aRateNulleYN, Not (aRateNulleYN), "<UI>", aEvidenziaSaldoIniziale, aDicituraSaldoIniziale, CBool(aDescrizioneNoEsercizioInSaldoPrecedente)), True, False, False, True)

		' Runs the extra-rows dialog, passing the chosen slip date, or Date.MinValue when the
		' no-date marker is in force.
		If aAggiungiRigheAggiuntive Then
			BARCODE_AssegnaRigheAggiuntive(pBarCodeRestituiti, aUsaNomeUI, IIf(pDataBollettini <> #12/31/9998#, pDataBollettini, Date.MinValue))
		End If

		Dim aRigaSpesaIncasso As CBarCodeRata_Dettaglio

		' Triple slips get the configured fee as a row on every barcode, dated with the no-date
		' marker. Other slips get a row only on barcodes whose own SpesaDiIncasso is non-zero,
		' using that amount, and still only when the configured fee is non-zero.
		If pTipoBollettino = eTipoDescrizioneInterniBollettiniRate.BollettinoTriplo Then
			If aSpesaIncassoDaImpostare <> 0 Then
				For Each aBarcode In pBarCodeRestituiti
					aRigaSpesaIncasso = aBarcode.RigheAggiuntive.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
					aRigaSpesaIncasso.Inizializza(Nothing, Nothing, aSpesaIncassoDaImpostare, "", #12/31/9998#, "Spesa di incasso", Nothing)
				Next
			End If
		Else
			If aSpesaIncassoDaImpostare <> 0 Then
				For Each aBarcode In pBarCodeRestituiti
					If aBarcode.SpesaDiIncasso <> 0 Then
						aRigaSpesaIncasso = aBarcode.RigheAggiuntive.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
						aRigaSpesaIncasso.Inizializza(Nothing, Nothing, aBarcode.SpesaDiIncasso, "", Date.MinValue, "Spesa di incasso", Nothing)
					End If
				Next
			End If
		End If

		' Passed to GetDettagliDaElaborare. It is true only when units are grouped on one slip but
		' not listed per line, which is the case in which the loop below adds no unit codes
		' itself.
		Dim aIncludiUnitàNelDettaglio As Boolean = ((aRaggruppaInterni AndAlso (Not aMostraInterni)))
		Dim aNettoPrecedente As Boolean
		Dim aNettoSuccessivo As Boolean
		Dim aNumDettagliRata As Integer
		Dim aDettagliMultipli As Integer
		Dim cont As Integer, anUnità As CUnitàImmobiliare
		Dim aContDetMax As Integer
		Dim aNumDettagliStimatiPerBollettino As Integer
		Dim aNumeroTotalePagine As Integer
		Dim aContRigheDetBollettinoTelematico As Integer
		Dim aCollDettagliDiQuestoBarcode As CPerCollection
		Dim aStringa As String = ""
		Dim aTestoDettaglio As String
		For Each aBarcode In pBarCodeRestituiti

			' Source for every detail line printed below; the slices taken from it run from index
			' 0 to Count - 1.
			aCollDettagliDiQuestoBarcode = aBarcode.GetDettagliDaElaborare(True, True, aIncludiUnitàNelDettaglio)
			aNumDettagliRata = aCollDettagliDiQuestoBarcode.Count
			If pNumeroRighePerOgniDettaglio > 2 AndAlso MainController.IsDebugging Then
				Stop
			End If
			' The fee row counts only toward the page estimate; the per-page slice size below
			' still uses the raw detail count.
			If aSpesaIncassoDaImpostare <> 0 Then
				aNumDettagliRata = aNumDettagliRata + 1
			End If

			aBarAttuale = aBarcode.MasterGuid
			aNumeroTotalePagine = 1

			aNumDettagliStimatiPerBollettino = aCollDettagliDiQuestoBarcode.Count

			' Each page after the first loses 2 \ pNumeroRighePerOgniDettaglio rows to
			' continuation markers. Example with a limit of 10, one row per detail and 25 details:
			' cont goes 10, 18, 26, so 2 × 2 marker rows are added, giving 29 rows and (28 \ 10) +
			' 1 = 3 pages. With more than two rows per detail the integer division gives 0, so no
			' space is reserved.
			If pMassimoNumeroDettagliPerBollettino <> 999 Then
				If aNumDettagliRata > pMassimoNumeroDettagliPerBollettino Then
					aContDetMax = 0
					cont = pMassimoNumeroDettagliPerBollettino
					Do While cont < aNumDettagliRata
						cont += (pMassimoNumeroDettagliPerBollettino - (2 \ pNumeroRighePerOgniDettaglio))
						aContDetMax += 1
					Loop

					aNumDettagliRata += (aContDetMax * (2 \ pNumeroRighePerOgniDettaglio))
				End If
				aNumeroTotalePagine = ((aNumDettagliRata - 1) \ pMassimoNumeroDettagliPerBollettino) + 1
			End If

			' Slice size per page before marker rows are subtracted.
			If aNumDettagliStimatiPerBollettino > pMassimoNumeroDettagliPerBollettino Then aNumDettagliStimatiPerBollettino = pMassimoNumeroDettagliPerBollettino

			aNettoPrecedente = False
			aNettoSuccessivo = False

			aDettagliMultipli = 0
			' Index of the last detail printed so far; it starts at -1 so that the first slice
			' starts at 0.
			aContRigheDetBollettinoTelematico = -1
			' One iteration per slip page of the current barcode. A header is created on every
			' pass, so a barcode with no details still yields one slip.
			Do
				aNettoPrecedente = False
				aNettoSuccessivo = False
				aContBollettini += 1
				aAnagrafica = CR_InizializzaBollettinoRata(aContBollettini, aBarcode, aUsaBarCode, pAmministratore, aDisabilitaPostalizzazione, pTipoBollettino, aBarAttuale)
				If pTipoBollettino <> eTipoDescrizioneInterniBollettiniRate.BollettinoTriplo Then
					' For non-triple slips the configured fee is added to the slip total, on top
					' of any fee row.
					aAnagrafica.Importo1 += aSpesaIncassoDaImpostare
				End If

				anUI = aBarcode.GetUnitàImmobiliare
				' The unit position string is put in front of PosizioneC4. When the barcode has no
				' single unit, the payer's first unit in the building is used, and nothing is
				' prefixed if none is found.
				If aOrdinaPerInterno Then
					If anUI Is Nothing Then
						anUnità = aBarcode.LinkAnagrafica.GetPrimaUI(pCondominio, True, Nothing, True)
						If AssignedAndSet(anUnità) Then
							aAnagrafica.PosizioneC4 = anUnità.StringaPosizione(True, True, True, True, True) & "-" & aAnagrafica.PosizioneC4
						End If
					Else
						aAnagrafica.PosizioneC4 = anUI.StringaPosizione(True, True, True, True, True) & "-" & aAnagrafica.PosizioneC4
					End If
				End If
				If aUsaNomeUI Then
					aAnagrafica.Testo2 = aBarcode.GetNomeUI
				End If

				pCR_BollettiniRestituiti.Add(aAnagrafica)

				' The slice starts right after the previous one and is sized at the full per-page
				' count, then shortened for marker rows. In the example of 10 per page and 25
				' details, page 1 prints indices 0-8 plus a next marker, page 2 prints 9-16
				' between two markers, and page 3 prints 17-24 after a previous marker.
				aIndice = aContRigheDetBollettinoTelematico + 1
				aContRigheDetBollettinoTelematico = aIndice + aNumDettagliStimatiPerBollettino - 1

				' The "<<page/" prefix is rebuilt only when there are several pages, which are the
				' only pages that print markers.
				If aNumeroTotalePagine > 1 Then
					aStringa = "<<" & ((aDettagliMultipli + 1)) & "/"
				End If

				' Every page after the first opens with a zero-amount marker row pointing back to
				' the previous slip.
				If aDettagliMultipli <> 0 Then

					pCR_RateRestituite.Add(CR_InizializzaDettaglioBollettinoRata(
																aAnagrafica.Id1,
																0,
																0,
																Date.MinValue,
																0,
																aStringa & aNumeroTotalePagine & " - ... vedi precedente>>", ""))
					aNettoPrecedente = True
				End If
				aDettagliMultipli += 1

				' A next marker is needed only while more pages follow.
				If aDettagliMultipli < aNumeroTotalePagine Then
					aNettoSuccessivo = True
				End If

				' With one row per detail, each marker costs one detail slot; with more rows per
				' detail, a single slot covers both markers.
				If pNumeroRighePerOgniDettaglio = 1 Then
					If aNettoPrecedente Then
						aContRigheDetBollettinoTelematico -= 1
					End If
					If aNettoSuccessivo Then
						aContRigheDetBollettinoTelematico -= 1
					End If
				Else
					If aNettoPrecedente Or aNettoSuccessivo Then
						aContRigheDetBollettinoTelematico -= 1
					End If
				End If

				' If the estimate fell short and details remain after the last planned page, one
				' more page is added, so the loop runs until every detail is printed.
				If aDettagliMultipli = aNumeroTotalePagine AndAlso aContRigheDetBollettinoTelematico < (aCollDettagliDiQuestoBarcode.Count - 1) Then
					aNumeroTotalePagine += 1
				End If


				' Clamps the last slice to the end of the collection.
				If aContRigheDetBollettinoTelematico > (aCollDettagliDiQuestoBarcode.Count - 1) Then
					aContRigheDetBollettinoTelematico = (aCollDettagliDiQuestoBarcode.Count - 1)
				End If

				For cont = aIndice To aContRigheDetBollettinoTelematico
					aDettaglio = aCollDettagliDiQuestoBarcode(cont)
					aDataTemp = aDettaglio.Data
					aTestoDettaglio = ""
					' Lines dated with the no-date marker print no date.
					If (aMostraDataRata) AndAlso (aDettaglio.Data <> #12/31/9998#) Then

						aTestoDettaglio = Txt_ConcatenaStringa(aTestoDettaglio, FormattaData(aDettaglio.Data, eTipoFormatoData.eFTD_ItalianoCorto), " ", False)

					End If
					If aMostraImportoRata Then
						aTestoDettaglio = Txt_ConcatenaStringa(aTestoDettaglio, FormattaValuta(aDettaglio.Importo, True, 0, " "), " ", False)
					End If

					' Unit codes, and the floor if requested, are added per line only when the
					' line is tied to a person's share.
					If aMostraInterni = True AndAlso AssignedAndSet(aDettaglio.LinkQuotaPersona) Then
						Call aDettaglio.LinkQuotaPersona.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(aUnitàIntestazione)
						aTestoDettaglio = Txt_ConcatenaStringa(aTestoDettaglio, aUnitàIntestazione, " - ", False)

						If aMostraPiano Then
							aTestoDettaglio = Txt_ConcatenaStringa(aTestoDettaglio, aDettaglio.LinkQuotaPersona.LinkUI.Piano, " piano ", False)
						End If

					End If

					' A detail without a description keeps only its date, amount and unit parts.
					If aDettaglio.Descrizione = "" Then
						If MainController.IsDebugging Then
							Stop
						End If
					Else
						aTestoDettaglio = Txt_ConcatenaStringa(aTestoDettaglio, aDettaglio.Descrizione, " - ", False)
					End If

					' Detail rows are linked to the slip through aAnagrafica.Id1 and to the payer
					' through LinkAnagrafica.Id. Detail rows pass 30 as the third argument, while
					' the marker rows pass 0 for the payer and use 0 or 500 there.
					pCR_RateRestituite.Add(CR_InizializzaDettaglioBollettinoRata(
																aAnagrafica.Id1,
																aBarcode.LinkAnagrafica.Id,
																30,
																aDataTemp,
																aDettaglio.Importo,
																aTestoDettaglio, ""))

				Next cont
				' 1-based page number of this slip within its barcode.
				aAnagrafica.Intero4 = aDettagliMultipli

				' Every page but the last closes with a marker row pointing to the next slip.
				If aDettagliMultipli < aNumeroTotalePagine Then
					pCR_RateRestituite.Add(CR_InizializzaDettaglioBollettinoRata(
																aAnagrafica.Id1,
																0,
																500,
																Date.MinValue,
																0,
																aStringa & aNumeroTotalePagine & " - vedi successivo...>>", ""))
				End If

			Loop Until aDettagliMultipli = aNumeroTotalePagine
		Next

		' Barcodes are saved only after all slips are built, and a non-zero result from Persisti
		' is treated as failure. The user is then warned, and every slip in the output list loses
		' its barcode strings, including slips the caller had already put in the list.
		If pBarCodeRestituiti.Count > 0 Then
			If pBarCodeRestituiti.Persisti(False, True, True, False, "") <> 0 Then
				MSMsgBox("Errore nel salvataggio dei barcode, i bollettini verranno stampati senza codice a barre e codice numerico", Nothing, MsgBoxStyle.Exclamation, Nothing)
				For Each aAnagrafica In pCR_BollettiniRestituiti
					aAnagrafica.Barcode = ""
					aAnagrafica.BarCodeSpaziato = ""
				Next
			End If
		End If

	End Sub

	''' <summary>
	''' Asks the user, barcode by barcode, for up to three extra rows to print on each slip. The
	''' same template object is reused for every barcode, so rows entered for one barcode appear
	''' prefilled in the dialog for the next. Cancelling the dialog, which leaves
	''' ContinuaUsoRigheAggiuntive false, returns at once: later barcodes get no extra rows and
	''' earlier ones keep theirs.
	''' </summary>
	Public Sub BARCODE_AssegnaRigheAggiuntive(ByRef pCollBarCode As CPerCollection, pUsaNomeUI As Boolean, pData As Date)
		' Becomes true once the user chooses to apply the rows to all barcodes. From then on the
		' dialog is skipped and the same rows are copied to every remaining barcode.
		Dim Findex As Boolean
		Dim aRateRighe As New CCR_ModelloRata
		Dim aFrmRigheAggiuntive As New frmRate_RigheAggiuntive()
		Dim aRigaAggiuntiva As CCR_ModelloRata_RigaAggiuntiva

		' Three blank rows, each dated with pData, make up the template shown in the dialog.
		aRigaAggiuntiva = New CCR_ModelloRata_RigaAggiuntiva
		aRigaAggiuntiva.Data = pData
		aRateRighe.RigheAggiuntive.AggiungiNuovo(aRigaAggiuntiva, -1, Nothing, True, Nothing, True)

		aRigaAggiuntiva = New CCR_ModelloRata_RigaAggiuntiva
		aRigaAggiuntiva.Data = pData
		aRateRighe.RigheAggiuntive.AggiungiNuovo(aRigaAggiuntiva, -1, Nothing, True, Nothing, True)

		aRigaAggiuntiva = New CCR_ModelloRata_RigaAggiuntiva
		aRigaAggiuntiva.Data = pData
		aRateRighe.RigheAggiuntive.AggiungiNuovo(aRigaAggiuntiva, -1, Nothing, True, Nothing, True)

		Dim aBarcode As CBarCodeRata
		Dim aUnità As CUnitàImmobiliare
		Dim aUnitàIntestazione As String = ""
		Dim aDettaglio As CBarCodeRata_Dettaglio

		For Each aBarcode In pCollBarCode


			aRateRighe.Titolo = ""
			If pUsaNomeUI Then
				aRateRighe.Titolo = aBarcode.GetNomeUI
			End If

			' The title falls back to the payer's company name when the unit name is not used or
			' is empty.
			If aRateRighe.Titolo = "" Then aRateRighe.Titolo = aBarcode.LinkAnagrafica.RagioneSociale

			' The subtitle shows the slip total, preceded by the unit codes or by a note about
			' several units, then a warning that extra-row amounts are not collected through the
			' barcode.
			aRateRighe.Sottotitolo = "Totale bollettino: " & FormattaValuta(aBarcode.GetImporto(True, True, False), True, 0, " ")

			aUnità = aBarcode.GetUnitàImmobiliare
			If AssignedAndSet(aUnità) Then
				aUnità.CalcolaCodiceEdificioCodiceScalaInterno(aUnitàIntestazione)
				aRateRighe.Sottotitolo = Txt_ConcatenaStringa(aUnitàIntestazione, aRateRighe.Sottotitolo, ": ", False)
			Else
				aRateRighe.Sottotitolo = Txt_ConcatenaStringa("Bollettino relativo a varie unità immobiliari", aRateRighe.Sottotitolo, ": ", False)
			End If
			aRateRighe.Sottotitolo = aRateRighe.Sottotitolo & vbCrLf & vbCrLf
			aRateRighe.Sottotitolo = aRateRighe.Sottotitolo & "N.B. Ricordiamo che gli unici importi incassabili utilizzando il ""codice a barre"" sono quelli collegati"
			aRateRighe.Sottotitolo = aRateRighe.Sottotitolo & " a rate reali: gli importi inseriti tramite le ""righe aggiuntive"" non saranno perciò conteggiati in caso di incasso tramite ""codice a barre"""
			If Findex = False Then
				aFrmRigheAggiuntive.Mostra(aRateRighe)
				If aRateRighe.ContinuaUsoRigheAggiuntive = False Then
					Return
				End If
			End If

			If Findex OrElse aRateRighe.ApplicaRigheAggiuntiveATutti OrElse aRateRighe.ContinuaUsoRigheAggiuntive Then
				For Each aRigaAggiuntiva In aRateRighe.RigheAggiuntive


					' Only rows with an amount or a text are copied. A row with no date gets the
					' 31/12/9998 no-date marker, so its date is not printed.
					If aRigaAggiuntiva.Importo <> 0 Or aRigaAggiuntiva.Testo <> "" Then
						aDettaglio = aBarcode.RigheAggiuntive.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)

						aDettaglio.Inizializza(Nothing, Nothing, aRigaAggiuntiva.Importo, "", IIf(aRigaAggiuntiva.Data <> Date.MinValue, aRigaAggiuntiva.Data, #12/31/9998#), aRigaAggiuntiva.Testo, Nothing)
					End If
				Next
			Else
				aRateRighe.RigheAggiuntive.Clear()
				aRateRighe.RigheAggiuntive.AggiungiNuovo(New CCR_ModelloRata_RigaAggiuntiva, -1, Nothing, True, Nothing, True)
				aRateRighe.RigheAggiuntive.AggiungiNuovo(New CCR_ModelloRata_RigaAggiuntiva, -1, Nothing, True, Nothing, True)
				aRateRighe.RigheAggiuntive.AggiungiNuovo(New CCR_ModelloRata_RigaAggiuntiva, -1, Nothing, True, Nothing, True)
			End If
			' Once set, Findex stays true for the rest of the loop.
			Findex = If(aRateRighe.ApplicaRigheAggiuntiveATutti, True, Findex)

		Next
	End Sub

	''' <summary>
	''' "MAV" and "BOL" use the MAV generator, and any other origin value is delegated to the
	''' telematic flow created for that origin. The result is an empty string when no flow exists
	''' for the origin.
	''' </summary>
	Public Function BARCODE_GeneraStringaBarcode(ByRef pOrigine As CCatalogo, ByRef pStringaTemporale As String, ByRef pIncremento As Integer) As String
		Dim aRisultato As String
		Select Case pOrigine.Valore
			Case "MAV", "BOL"
				aRisultato = BARCODE_GeneraStringaBarcodeMAV(pStringaTemporale, pIncremento)
			Case Else
				Dim aFlusso As CFlussoTelematico_Rate = MainGestoreFlussiTelematici().IstanziaFlussoRateDaOrigine(pOrigine)
				If aFlusso IsNot Nothing Then
					aRisultato = aFlusso.GeneraStringaBarcode(pStringaTemporale, pIncremento)
				Else
					aRisultato = ""
				End If
		End Select
		Return aRisultato
	End Function

	''' <summary>
	''' Splits the previous-balance part out of a rate detail, and returns Nothing when the person's
	''' initial balance is zero. When the rate type is exactly the credit or debit previous-balance
	''' value, it only appends "(unità a credito)" or "(unità a debito)" to the existing description
	''' and returns Nothing. The note is added once, using a case-insensitive check.
	''' </summary>
	Private Function BARCODE_CreaDettaglioSaldoPrecedente(ByRef pDettaglioConRataDaModificare As CBarCodeRata_Dettaglio, ByRef pRata As CRata, pUsaSaldoRata As Boolean, pDicituraSaldoIniziale As String, pIncludiNomeEsercizioQuandoRichiesto As Boolean) As CBarCodeRata_Dettaglio
		Dim aImporto As Decimal
		Dim aDescrizione As String
		Dim aDettaglio As CBarCodeRata_Dettaglio = Nothing
		If pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.SaldoIniziale <> 0 Then
			Dim aNota As String
			If pRata.Tipo = eTipoScadenzaRata.eTSR_SaldoPrecCredito Then
				aNota = "(unità a credito)"
				If Not pDettaglioConRataDaModificare.Descrizione.ToLower().Contains(aNota.ToLower()) Then
					pDettaglioConRataDaModificare.Descrizione = Txt_ConcatenaStringa(pDettaglioConRataDaModificare.Descrizione, aNota, " ", False)
				End If
				Return Nothing
			End If
			If pRata.Tipo = eTipoScadenzaRata.eTSR_SaldoPrecDebito Then
				aNota = "(unità a debito)"
				If Not pDettaglioConRataDaModificare.Descrizione.ToLower().Contains(aNota.ToLower()) Then
					pDettaglioConRataDaModificare.Descrizione = Txt_ConcatenaStringa(pDettaglioConRataDaModificare.Descrizione, aNota, " ", False)
				End If
				Return Nothing
			End If
			' Otherwise the type is tested as flags, and a new detail is created only when the
			' sign matches: a negative balance with the credit flag or a positive one with the
			' debit flag. Any other mix returns Nothing.
			If (pRata.Tipo And eTipoScadenzaRata.eTSR_SaldoPrecCredito) <> 0 AndAlso pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.SaldoIniziale < 0 Then
				aDescrizione = pDicituraSaldoIniziale
				If pIncludiNomeEsercizioQuandoRichiesto Then
					aDescrizione = aDescrizione & " " & pRata.LinkGruppoRate_Scadenza.LinkGruppoRate.LinkEsercizio.Nome
				End If
				aImporto = CDec(pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.SaldoIniziale)
			ElseIf (pRata.Tipo And eTipoScadenzaRata.eTSR_SaldoPrecDebito) <> 0 AndAlso pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.SaldoIniziale > 0 Then
				aDescrizione = pDicituraSaldoIniziale
				If pIncludiNomeEsercizioQuandoRichiesto Then
					aDescrizione = aDescrizione & " " & pRata.LinkGruppoRate_Scadenza.LinkGruppoRate.LinkEsercizio.Nome
				End If
				aImporto = CDec(pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.SaldoIniziale)
			Else
				Return Nothing
			End If
			' The new detail carries the balance amount, and the original detail is reduced by the
			' same amount, so the two still add up to the rate. Example: a 150.00 detail with a
			' 40.00 debit balance becomes 110.00 plus a new 40.00 line. With a credit balance of
			' -40.00, the original becomes 190.00 and the new line is -40.00.
			aDettaglio = New CBarCodeRata_Dettaglio
			aDettaglio.Inizializza(pRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate, pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona, CDbl(aImporto), pRata.Codice, pRata.Data, aDescrizione, pRata)
			pDettaglioConRataDaModificare.Importo = pDettaglioConRataDaModificare.Importo - CDbl(aImporto)
		End If
		Return aDettaglio
	End Function

	''' <summary>
	''' Joins the due-date causale and the rate group description with " - ", causale first unless
	''' pInvertiCausaleNomeRata is set. A Nothing rate gives an empty string.
	''' </summary>
	Public Function BARCODE_GetDescrizioneDaRata(ByRef pRata As CRata, pInvertiCausaleNomeRata As Boolean) As String
		Dim aDescrizione As String = ""
		If pRata IsNot Nothing Then
			If pInvertiCausaleNomeRata Then
				aDescrizione = Txt_ConcatenaStringa(aDescrizione, pRata.LinkGruppoRate_Scadenza.LinkGruppoRate.Descrizione, " - ", False)
				aDescrizione = Txt_ConcatenaStringa(aDescrizione, pRata.LinkGruppoRate_Scadenza.Causale, " - ", False)
			Else
				aDescrizione = Txt_ConcatenaStringa(aDescrizione, pRata.LinkGruppoRate_Scadenza.Causale, " - ", False)
				aDescrizione = Txt_ConcatenaStringa(aDescrizione, pRata.LinkGruppoRate_Scadenza.LinkGruppoRate.Descrizione, " - ", False)
			End If
		End If
		Return aDescrizione
	End Function
End Module
