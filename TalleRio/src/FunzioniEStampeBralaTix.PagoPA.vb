' Talks to the PagoPA service through a launcher command channel and ties its answers to the
' accounting data held in MainDB. Bulletin states returned by the service are written onto PagoPA
' flow dispositions, and dispositions or whole flows can be cancelled in one grouped request.
' Accounting registrations are looked up by bulletin barcode or by transfer code, either with a
' database query or by scanning a collection the caller already holds, and the list-view icon uses
' these lookups. Transfer codes are normalised the same way when stored and when searched.
Imports TalleRio.FunzioniEStampeBralaTix
Imports MessaggiTrayGeco
Imports TMaxCommon
Imports TMaxCommon.GestoreOLE
Imports System.IO
Imports System.Drawing
Imports System.Math
Imports System.Windows.Forms
Imports TMaxDocuments
Imports System.Threading.Tasks
Imports System.Web
Imports iTextSharp
Imports System.Net.Http
Imports Newtonsoft.Json
Imports zxing
Imports System.Runtime.CompilerServices
Imports TMaxLabCommon


Partial Public Module FunzioniEStampeBralaTix



#Region "PagoPA"

	''' <summary>
	''' With no cache, the code is lowercased and every "rivid" and "end" is removed, so
	''' "RIVID123End" becomes "123". The registrations whose lowercased sysutils text contains
	''' "ppacodiceriversamento=123" are then loaded. With a cache, the raw argument is compared as
	''' is against each registration's CodiceRiversamentoPagoPA.
	''' </summary>
	Public Function PagoPA_GetRegistrazioniDaCodiceRiversamento(pCodiceRiversamento As String, Optional pCacheRegistrazioni As CPerCollection = Nothing) As CPerCollection
		Dim retCollection As CPerCollection = pCacheRegistrazioni
		Dim oReg As CRegistrazioneContabile

		If retCollection Is Nothing Then
			Dim sQuery As String
			Dim s As String = pCodiceRiversamento.ToLower
			s = s.Replace("RIVID".ToLower, "")
			s = s.Replace("End".ToLower, "")
			Dim sValore As String = "PPACodiceRiversamento=" + s

			retCollection = New CPerCollection(GetType(CRegistrazioneContabile))
			sQuery = "Select Id from registrazionicontabili"
			' The pattern is lowercased after SqlString quotes it, and the column is lowered
			' through SqlLower, so the Like match ignores case on both sides.
			sQuery &= " where (" & MainDB.SqlLower & "(sysutils) Like " & MainDB.SqlString("%" & sValore & "%").ToLower & ")"

			retCollection.ListaCondizioni.AggiungiFiltro("", "Id", " In ", "(" & sQuery & ")")

			retCollection.Carica()

		Else
			' The cache is filtered into a new collection, so the caller's collection is not
			' changed.
			retCollection = New CPerCollection(GetType(CRegistrazioneContabile))
			For Each oReg In pCacheRegistrazioni
				If oReg.CodiceRiversamentoPagoPA = pCodiceRiversamento Then
					retCollection.AggiungiNuovo(oReg)
				End If
			Next
		End If

		Return retCollection
	End Function

	''' <summary>
	''' Without a cache, the filters join Barcoderate on the registration's barcode and require the
	''' PagoPA origin, so only barcodes issued through PagoPA count. The cache branch checks only
	''' that the barcode is equal.
	''' </summary>
	Public Function PagoPA_GetRegistrazioniDaBarcode(pBarcode As String, Optional pCacheRegistrazioni As CPerCollection = Nothing) As CPerCollection
		Dim retCollection As New CPerCollection(GetType(CRegistrazioneContabile))

		If pCacheRegistrazioni Is Nothing Then
			retCollection.ListaCondizioni.AggiungiFiltro("", "Barcode", " = ", MainDB.SqlString(pBarcode))
			retCollection.ListaCondizioni.AggiungiFiltro("Barcoderate", "Barcode", " = ", "registrazionicontabili.barcode")
			retCollection.ListaCondizioni.AggiungiFiltro("Barcoderate", "Id_origine", " = ", MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.PagoPA).Id)
			retCollection.Carica()
		Else
			Dim oReg As CRegistrazioneContabile
			For Each oReg In pCacheRegistrazioni
				If oReg.Barcode = pBarcode Then
					retCollection.AggiungiNuovo(oReg)
				End If
			Next
		End If

		Return retCollection
	End Function

	''' <summary>
	''' Sets the tooltip and image key of a list row from the disposition's PagoPA state. A state
	''' that is still an emission attempt gets no icon. Any other state uses "k" plus its integer
	''' value, so a value of 5 gives "k5".
	''' </summary>
	Public Sub PagoPA_AggiornaIconaLvwItem(pItem As ListViewItem, ByRef pDisposizione As CFlussoTelematicoPagoPA_Disposizione, Optional pCacheRegistrazioni As CPerCollection = Nothing)

		Dim sImageKey, sToolTip As String


		If pDisposizione.StatoPagoPA = eFlussoTelematicoStatoDisposizionePagoPA.TENTATIVO_EMISSIONE Then
			sImageKey = ""
			sToolTip = "Bollettino non ancora emesso"
		Else
			sImageKey = "k" & CInt(pDisposizione.StatoPagoPA)
			sToolTip = PagoPA_GetTestoStato(pDisposizione.StatoPagoPA, True)
			sToolTip = Txt_ConcatenaStringa(sToolTip, pDisposizione.DescrizioneStatoPagoPA, " - ")

			' For paid states, the icon is replaced when a registration with the bulletin's
			' barcode exists. RIVERSATO gives "kElaborata", and any other paid state gives
			' "kElaborataParzialmente". A RIVERSATO bulletin with no registration keeps its state
			' icon, and only the tooltip warns that it is not yet booked.
			If MainGestoreFlussiTelematici.PagoPA_GetStatiPagati.Contains(pDisposizione.StatoPagoPA) Then
				If PagoPA_GetRegistrazioniDaBarcode(pDisposizione.CodiceBollettino, pCacheRegistrazioni).Count > 0 Then
					If pDisposizione.StatoPagoPA <> eFlussoTelematicoStatoDisposizionePagoPA.RIVERSATO Then
						sToolTip = Txt_ConcatenaStringa(sToolTip, "ma registrato ugualmente a bilancio")
						sImageKey = "kElaborataParzialmente"
					Else
						sToolTip = Txt_ConcatenaStringa(sToolTip, "e registrato a bilancio")
						sImageKey = "kElaborata"
					End If
				Else
					If pDisposizione.StatoPagoPA = eFlussoTelematicoStatoDisposizionePagoPA.RIVERSATO Then
						sToolTip = Txt_ConcatenaStringa(sToolTip, "ma non ancora registrato nel bilancio")
					End If
				End If
			End If
		End If

		pItem.ToolTipText = sToolTip
		pItem.ImageKey = sImageKey
	End Sub

	Public Function PagoPA_AggiornaStatoDisposizioni_DaFlussi(ByRef pFlussi As CPerCollection, pSalvaSubito As Boolean) As Boolean
		Dim retOk As Boolean

		If MainController.IsDebugging Then
			Stop
		End If

		Return retOk

	End Function

	' ritorna true se tutto ok. Se false si è verificato un errore nel salvataggio di almeno una disposizione
	Private Function PagoPA_AggiornaStatoDisposizioni(pRichiesta As CMessaggioRichiestaStatoPagoPA, pSalvaSubito As Boolean, ByRef pCacheDisposizioniCoinvolte As CPerCollection) As Boolean
		Dim retOk As Boolean

		If MainController.IsDebugging Then
			Stop
		End If

		Return retOk

	End Function

	''' <summary>
	''' Loads every disposition in every group of the given flows with a single join query. The
	''' query is skipped when there are no flows, which also avoids an empty "in ()" list.
	''' </summary>
	Public Function PagoPA_GetDisposizioniDaFlussi(ByRef pFlussi As CPerCollection) As CPerCollection
		Dim retTmp As New CPerCollection(GetType(CFlussoTelematicoPagoPA_Disposizione))
		Dim sql As String

		If pFlussi.Count > 0 Then
			sql = "Select flussitelematicidisposizioni.*"
			sql &= " From flussitelematicidisposizioni,"
			sql &= " flussitelematicigruppi"
			sql &= " Where (flussitelematicidisposizioni.id_gruppo = flussitelematicigruppi.id)"
			sql &= " and (flussitelematicigruppi.id_flusso in (" & pFlussi.ListaValoriSeparati("Id") & "))"

			retTmp.CaricaDaQuery(sql, False, MainDB, GetType(CFlussoTelematicoPagoPA_Disposizione), "")

			' The bulletin codes are passed to Cache_GetOggettiDaCampoStringa together with a
			' CBarCodeRata prototype and the Barcode field. Its result is not kept here, so the
			' call matters only for its side effects.
			Dim lista As New List(Of String)
			Dim oDisp As CFlussoTelematico_Disposizione
			For Each oDisp In retTmp
				lista.Add(oDisp.CodiceBollettino)
			Next

			Cache_GetOggettiDaCampoStringa(New CBarCodeRata, lista, "Barcode")
		End If

		Return retTmp
	End Function

#End Region

	''' <summary>
	''' When pVerificaCambiabentoStato is True, nothing changes unless the reported state differs
	''' from the stored one. The error description is copied only when the outcome is an error, and
	''' it is cleared otherwise. The payment date is always overwritten.
	''' </summary>
	Private Sub PagoPA_AggiornaStatoDisposizione(pRisposta As CRispostaInfoDisposizionePagoPA, pDisposizione As CFlussoTelematicoPagoPA_Disposizione, Optional pVerificaCambiabentoStato As Boolean = True)

		If Not pVerificaCambiabentoStato OrElse Not pDisposizione.StatoPagoPA = pRisposta.stato Then
			pDisposizione.StatoPagoPA = pRisposta.stato

			If pRisposta.Esito.IsErrore Then
				pDisposizione.DescrizioneStatoPagoPA = pRisposta.Esito.descrizione
			Else
				pDisposizione.DescrizioneStatoPagoPA = ""
			End If

			pDisposizione.DataPagamentoBollettinoPagoPA = pRisposta.data_pagamento
			' The transfer code and date are written only when a code is present, so an empty
			' answer keeps earlier values. The code is stored after the same "rivid"/"end"
			' stripping used by the registration query.
			If pRisposta.codice_riversamento <> "" Then
				Dim s As String = pRisposta.codice_riversamento.ToLower
				s = s.Replace("RIVID".ToLower, "")
				s = s.Replace("End".ToLower, "")
				pDisposizione.CodiceRiversamento = s
				pDisposizione.DataRiversamento = pRisposta.data_riversamento
			End If
		End If
	End Sub

	''' <summary>
	''' Returns gMostraPagoPA. The warning naming the launcher appears only when the flag is False
	''' and pMostraAvviso is True.
	''' </summary>
	Function PagoPA_IsUsabile(Optional pMostraAvviso As Boolean = True) As Boolean

		If Not gMostraPagoPA Then
			If pMostraAvviso Then
				MSMsgBox("Per utilizzare questa funzione è necessario installare """ & gConfigurazioneVersione.File.NomeLauncher & """",, MsgBoxStyle.Exclamation)
			End If
		End If

		Return gMostraPagoPA

	End Function

	''' <summary>
	''' Asks the service for the states that changed since pDataOra and applies them to the matching
	''' dispositions. It returns False if the command fails or any save fails.
	''' </summary>
	Function PagoPA_AggiornaStatoDisposizioni(pDataOra As Date, pSalvaSubito As Boolean) As Boolean
		Dim retOk As Boolean = False

		Dim richiesta As CMessaggioRichiestaStatoPagoPAUpdate = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaStatoPagoPAUpdate)()
		richiesta.data_ultima_richiesta = pDataOra
		Dim lista As New List(Of CMessaggio)
		Dim sTitolo As String = "Aggiornamento stato bollettini PagoPA"
		Dim msg As CMessaggio
		Dim titolo As String
		titolo = "Riepilogo"

		' The time is taken before the request is sent, so the timestamp saved on success is no
		' later than the moment the service was asked.
		Dim dataOraVerifica As Date = Now

		Dim frmAtt As New frmAttesa
		frmAtt.Mostra(sTitolo, "")

		' Task.Run moves the command to a pool thread, and Result blocks the calling thread until
		' the answer arrives. The wait form stays open during that time.
		Dim risp As CEsitoOperazione(Of CMessaggioRispostaStatoPagoPAUpdate) = Task.Run(Function() EsegueComando(Of CMessaggioRichiestaStatoPagoPAUpdate, CMessaggioRispostaStatoPagoPAUpdate)(richiesta)).Result

		Launcher_GestisciEsiti(risp, lista, sTitolo)

		frmAtt.Close()

		If risp.IsOk Then
			retOk = True
			Dim oProgressOperazione As CProgressoOperazione = Nothing
			Dim listaFlussi As New CPerCollection(GetType(CFlussoTelematico))
			Dim oRisp As CMessaggioRispostaStatoPagoPAUpdate
			oRisp = risp.GetdatoAggiuntivoTipizzato
			Dim oDisp As CRispostaInfoDisposizionePagoPA
			Dim oCollectionDisposizioni As CPerCollection
			Dim oDispDB As CFlussoTelematicoPagoPA_Disposizione = Nothing
			Dim origine As CCatalogo = MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.PagoPA)
			Dim ix As Integer

			' A progress window is created only for more than 50 updated states. Smaller batches
			' run without one.
			If oRisp.stati_aggiornati.Count > 50 Then
				oProgressOperazione = New CProgressoOperazione
				oProgressOperazione.Inizializza(True, 0, oRisp.stati_aggiornati.Count)
			End If

			ix = 0
			For Each oDisp In oRisp.stati_aggiornati
				ix += 1
				If oProgressOperazione IsNot Nothing Then
					oProgressOperazione.Aggiorna(ix, "Verifica stato", "Bollettino n. " & ix)
				End If
				oCollectionDisposizioni = New CPerCollection(GetType(CFlussoTelematicoPagoPA_Disposizione))
				' Each returned clientDebtPositionId is matched to codice_bollettino through the
				' group and flow joins, restricted to flows with the PagoPA origin.
				oCollectionDisposizioni.ListaCondizioni.AggiungiFiltro("", "codice_bollettino", " = ", MainDB.SqlString(oDisp.clientDebtPositionId), "", False)
				oCollectionDisposizioni.ListaCondizioni.AggiungiFiltro("FlussiTelematiciGruppi", "id", " = ", "FlussiTelematiciDisposizioni.id_gruppo", "", False)
				oCollectionDisposizioni.ListaCondizioni.AggiungiFiltro("FlussiTelematici", "id", " = ", "FlussiTelematiciGruppi.id_flusso", "", False)
				oCollectionDisposizioni.ListaCondizioni.AggiungiFiltro("FlussiTelematici", "id_origine", " = ", origine.Id, "", False)
				oCollectionDisposizioni.Carica()
				If oCollectionDisposizioni.Count >= 1 Then
					oDispDB = oCollectionDisposizioni(0)
					' False forces the update even if the state looks unchanged, so the payment
					' and transfer fields are refreshed anyway.
					PagoPA_AggiornaStatoDisposizione(oDisp, oDispDB, False)
					' Only dispositions the update actually modified are saved. A failed save adds
					' an error line naming the disposition and marks the whole run as failed, but
					' the loop goes on.
					If pSalvaSubito AndAlso oDispDB.State <> PerState.psNoModificato Then
						If oDispDB.Persisti <> esito.Ok Then
							msg = New CMessaggio(My.Resources.Lvw_Errore16, oDispDB.CreaDescrizioneLunga(), "Errore aggiornamento stato bollettino")
							LOG_AggiungiMessaggio(lista, msg, 999)
							retOk = False
						End If
					End If
					If MainController.IsDebugging AndAlso oCollectionDisposizioni.Count > 1 Then
						Stop
					End If
				ElseIf oCollectionDisposizioni.Count = 0 Then
				End If
			Next
			If oProgressOperazione IsNot Nothing Then
				oProgressOperazione.Termina()
				oProgressOperazione = Nothing
			End If
		End If

		' On failure, a summary line is added and the collected messages are shown in a list form.
		' On success, the verification time is stored as the PagoPA last-check parameter.
		If Not retOk Then
			msg = New CMessaggio(My.Resources.Lvw_Errore16, "Risultato operazione", titolo)
			LOG_AggiungiMessaggio(lista, msg, 100, StringSplitOptions.RemoveEmptyEntries, 0)

			Dim frmMsg As New frmMessaggio
			frmMsg.Carica(eTipoFrmMessaggio.MsgConLista, lista, "PAGOPA", "", sTitolo, "Dettagli", Nothing, "")
		Else

			MainGestoreServizi.AggiornaParametroPagoPA_UltimaVerificaStato(dataOraVerifica)
		End If

		Return retOk

	End Function

	Public Function PagoPA_AggiornaStatoDisposizioni(ByRef pDisposizioni As CPerCollection, pSalvaSubito As Boolean) As Boolean
		Dim retOk As Boolean = True

		If MainController.IsDebugging Then
			Stop
		End If

		Return retOk
	End Function

	''' <summary>
	''' Builds one cancellation entry for a flow: its submission id, the condominium's tax code, and
	''' the flow object itself. PagoPA_DoAnnullaDisposizioni later uses that flow object to name the
	''' condominium and flow in error messages.
	''' </summary>
	Public Function CreaCAPI_PagoPA_RichiestaAnnullaFlusso(pFlusso As CFlussoTelematicoPagoPA) As CAPI_PagoPA_RichiestaAnnullaFlusso
		Dim retObj As New CAPI_PagoPA_RichiestaAnnullaFlusso

		retObj.submission_id = pFlusso.SubmissionId
		retObj.codice_fiscale_condominio = pFlusso.GetCondominio.CodiceFiscale
		retObj.Flusso = pFlusso

		Return retObj

	End Function

	''' <summary>
	''' Adds only flows that have a SubmissionId. If none qualify, the request is empty and
	''' PagoPA_DoAnnullaDisposizioni returns True without contacting the service. An empty input
	''' also returns True.
	''' </summary>
	Public Function PagoPA_AnnullaFlussi(pFlussi As CPerCollection) As Boolean
		Dim retOk As Boolean
		Dim richiesta As CMessaggioRichiestaAnnullaPagoPA = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaAnnullaPagoPA)()
		Dim oFlusso As CFlussoTelematicoPagoPA

		If pFlussi.Count > 0 Then
			For Each oFlusso In pFlussi
				If oFlusso.SubmissionId <> "" Then
					richiesta.flussi.Add(CreaCAPI_PagoPA_RichiestaAnnullaFlusso(oFlusso))
				End If
			Next
			retOk = PagoPA_DoAnnullaDisposizioni(richiesta)
		Else
			retOk = True
		End If

		Return retOk
	End Function

	''' <summary>
	''' Keeps the dispositions whose state has an integer value of at most 30, in input order, in a
	''' new collection.
	''' </summary>
	Public Function PagoPA_FiltraDisposizioniAnnullabili(pDisposizioni As CPerCollection) As CPerCollection
		Dim retTmp As New CPerCollection(GetType(CFlussoTelematicoPagoPA_Disposizione))
		Dim oDisp As CFlussoTelematicoPagoPA_Disposizione

		For Each oDisp In pDisposizioni
			If CInt(oDisp.StatoPagoPA) <= 30 Then
				retTmp.AggiungiNuovo(oDisp)
			End If
		Next
		Return retTmp
	End Function

	''' <summary>
	''' With no dispositions, it warns and returns No without asking. Otherwise the Yes/No prompt
	''' shows the count and the non-refund notice.
	''' </summary>
	Function PagoPA_ChiediAnnullaDisposizioni(pDisposizioni As CPerCollection) As MsgBoxResult
		Dim ris As MsgBoxResult

		If pDisposizioni.Count > 0 Then
			ris = MSMsgBox("Questa operazione annullerà l'emissione dei bollettini selezionati (" & pDisposizioni.Count & ") : il condomino non potrà più pagare queste rate tramite PagoPA." & vbCrLf & vbCrLf &
						   PagoPA_GetTestoNoRimborso() & vbCrLf & vbCrLf & "Si desidera procedere con l'operazione?",,
						   MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
		Else
			MSMsgBox("Nessun bollettino è in uno stato disponibile per l'annullamento",, MsgBoxStyle.Exclamation)
			ris = MsgBoxResult.No
		End If

		Return ris
	End Function

	''' <summary>
	''' Skips dispositions that cannot change state and groups the rest by their flow's submission
	''' id, with one request entry per flow. For example, two bulletins of flow A and one of flow B
	''' give two entries, where A lists two barcodes and B lists one.
	''' </summary>
	Public Function PagoPA_AnnullaDisposizioni(pDisposizioni As CPerCollection) As Boolean
		Dim retOk As Boolean
		Dim richiesta As CMessaggioRichiestaAnnullaPagoPA = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaAnnullaPagoPA)()
		Dim oRichiestaFlussoPagoPa As CAPI_PagoPA_RichiestaAnnullaFlusso = Nothing
		Dim oDisp As CFlussoTelematicoPagoPA_Disposizione

		If pDisposizioni.Count > 0 Then
			For Each oDisp In pDisposizioni
				If oDisp.PuòCambiareStato Then
					Dim submissionID As String = oDisp.LinkGruppo.LinkFlusso.SubmissionId
					Dim trovato As Boolean = False

					' The existing entries are searched linearly. When a match is found,
					' oRichiestaFlussoPagoPa is left pointing at it, and the barcode is appended
					' to that entry.
					For Each oricheFlusso In richiesta.flussi
						oRichiestaFlussoPagoPa = oricheFlusso
						If oRichiestaFlussoPagoPa.submission_id = submissionID Then
							trovato = True
							Exit For
						End If
					Next
					If Not trovato Then
						oRichiestaFlussoPagoPa = CreaCAPI_PagoPA_RichiestaAnnullaFlusso(oDisp.LinkGruppo.LinkFlusso)
						richiesta.flussi.Add(oRichiestaFlussoPagoPa)
					End If
					oRichiestaFlussoPagoPa.lista_clientDebtPositionId.Add(oDisp.LinkBarcode.BarCode)

				End If
			Next
			retOk = PagoPA_DoAnnullaDisposizioni(richiesta)
		Else
			retOk = True
		End If

		Return retOk
	End Function

	''' <summary>
	''' The same notice is used in the cancellation confirmation prompt.
	''' </summary>
	Function PagoPA_GetTestoNoRimborso() As String
		Return "N.B. - anche in caso di eliminazione/annullamento il costo di emissione dei bollettini, se già generati, non potrà più essere rimborsato"
	End Function

	' true se tutto OK
	Private Function PagoPA_DoAnnullaDisposizioni(pRichiesta As CMessaggioRichiestaAnnullaPagoPA) As Boolean
		Dim retOk As Boolean = True
		Dim oFlussoPagoPa As CAPI_PagoPA_RichiestaAnnullaFlusso
		Dim lista As List(Of CMessaggio)
		Dim msg As CMessaggio
		Dim sTitolo As String

		If pRichiesta.flussi.Count > 0 Then
			oFlussoPagoPa = Nothing
			lista = New List(Of CMessaggio)
			sTitolo = "Annullamento bollettini"
			Dim frmAtt As New frmAttesa
			frmAtt.Mostra(sTitolo, "")

			Dim risp As CEsitoOperazione(Of CMessaggioRispostaAnnullaPagoPA) = Task.Run(Function() EsegueComando(Of CMessaggioRichiestaAnnullaPagoPA, CMessaggioRispostaAnnullaPagoPA)(pRichiesta)).Result

			Launcher_GestisciEsiti(risp, lista, sTitolo)

			frmAtt.Close()

			If risp.IsOk Then
				Dim oRispAnnRisp As CMessaggioRispostaAnnullaPagoPA
				oRispAnnRisp = risp.GetdatoAggiuntivoTipizzato
				' A flow whose outcome is not OK adds a line naming its condominium and flow,
				' found by matching the submission id back to the request, and makes the result
				' False. For flows that succeed, only the per-disposition outcomes are logged, and
				' they do not change the result.
				For Each oRispAnn In risp.GetdatoAggiuntivoTipizzato.flussi
					If Not oRispAnn.Esito.IsOk Then
						For Each oricheFlusso In pRichiesta.flussi
							oFlussoPagoPa = oricheFlusso
							If oFlussoPagoPa.submission_id = oRispAnn.submission_id Then
								msg = New CMessaggio(Launcher_GetIconaDaEsito(oRispAnn.Esito), oFlussoPagoPa.Flusso.GetCondominio.Nome & " - " & oFlussoPagoPa.Flusso.Descrizione, sTitolo)
								LOG_AggiungiMessaggio(lista, msg)
							End If
						Next
					End If
					Launcher_GestisciEsiti(oRispAnn.Esito, lista, sTitolo)
					If oRispAnn.Esito.IsOk Then
						For Each oDispRisp In oRispAnn.disposizioni
							Launcher_GestisciEsiti(oDispRisp.Esito, lista, sTitolo)
						Next
					Else
						retOk = False
					End If
				Next
			Else
				retOk = False
			End If

			' The message form opens only if something was logged, so a silent success shows
			' nothing.
			If lista.Count > 0 Then
				Dim frmMsg As New frmMessaggio
				frmMsg.Carica(eTipoFrmMessaggio.MsgConLista, lista, "PAGOPA", "", sTitolo, "Dettagli", Nothing, "")
			End If
		End If

		Return retOk
	End Function

End Module
