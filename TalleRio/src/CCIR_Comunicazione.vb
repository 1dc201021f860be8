' Holds one CIR communication for a condominium as a persistent record: the constructor registers
' the table, its sequence and every field, and the typed properties below read and write those
' fields by name. Before saving, CheckDati runs the base checks and then VerificaElemento, which
' stops at the first missing value with a message box or asks the user to confirm. The
' IgnoraPersisti flag is shared by Persisti and DoChiudiMaschera so that a record can be edited
' and closed without being written. InviaModello wraps this record in a one-element model
' collection and takes it through presentation data, enabling check, choice of send type,
' processing and a modal editor for the telematic file. Detail rows are registered in
' DoLoadDetails and loaded lazily through Dettagli.
Imports TalleRio.FunzioniEStampeBralaTix

Public Class CCIR_Comunicazione
	Inherits CPerElement

	''' <summary>
	''' Cache for the detail rows; it stays Nothing until the Dettagli property is first read.
	''' </summary>
	Private mDettagli As CPerDetails
	''' <summary>
	''' When True, Persisti reports success without writing, and DoChiudiMaschera runs the base
	''' closing logic only for an uncancelled close with DialogResult OK.
	''' </summary>
	Private mIgnoraPersisti As Boolean

	Public Sub New()
		'*****************
		'DICHIARAZIONI
		DescrizioneTabella = "CLPC - Comunicazioni CIR"
		' The sequence name below is built from this value, giving "Seqcomunicazionicir", so
		' renaming the table also renames the sequence.
		NomeTabella = "comunicazionicir"
		NomeSingolo = "CLPC - Comunicazione CIR"
		'*****************
		'SEQUENZA TABELLA
		NomeSequence = "Seq" & NomeTabella
		'*****************
		'FINE SEQUENZA TABELLA
		VersioneUltimaModificaStruttura = New Version(2, 30)

		' Linker fields store an integer id and resolve it to the linked element; LinkCondominio
		' and LinkTipoIntervento read and write them through CPerLinkField.LinkedElement.
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio))
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Intervento", PerFieldType.ftInteger, GetType(CCatalogo))
		' Both dates default to Date.MinValue; Data is the date shown in CreaDescrizioneBreve.
		ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue, Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Data_Creazione_File", PerFieldType.ftDateTime, 0, False, True, Date.MinValue, Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Email_Contatto", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")

		' These two columns are sized 17 and 6, the same lengths VerificaElemento requires for the
		' first-SAL protocol and progressive, which are declared at the maximum string length, so
		' for those two the length is enforced only in code.
		ElencoCampi.CreaEAggiungiCampo("Protocollo_Telematico_Sost_Ann", PerFieldType.ftString, 17, False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Progressivo_Invio_Sost_Ann", PerFieldType.ftString, 6, False, True, "", Nothing, "", Nothing, "")

		' The send type catalog entry set here is passed to InizializzaModello when InviaModello
		' builds the telematic model.
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Invio", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, Nothing, "FiscaliTipologiaInvio", "")
		ElencoCampi.CreaEAggiungiCampo("Importo_Spesa_Sostenuta", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")

		ElencoCampi.CreaEAggiungiCampo("Protocollo_Telematico_Primo_SAL", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Progressivo_Invio_Primo_SAL", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")

		ElencoCampi.CreaEAggiungiCampo("Ricevuta_Risposta", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Ricevuta_Protocollo_Telematico", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Ricevuta_Progressivo_Invio", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")

		' ftStrBool fields hold one character defaulting to "N"; the matching properties expose
		' them as Boolean through GetControlValueBooleanoValido and AsBoolean.
		ElencoCampi.CreaEAggiungiCampo("Edilizia_Libera", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Superbonus", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Restrizioni_Edilizie", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Anno_Spesa", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")

		' 0 means no semester chosen; VerificaElemento rejects 0 when Anno_Spesa is 2020, and
		' IsCasellaSuperbonusDaImpostare looks for the value 2.
		ElencoCampi.CreaEAggiungiCampo("Periodo_2020", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")

		' 0 means no SAL given and triggers a confirmation in VerificaElemento; values above 1
		' require the first-SAL protocol, progressive and first year.
		ElencoCampi.CreaEAggiungiCampo("SAL", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Primo_Anno_Spesa", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")

		ElencoCampi.CreaEAggiungiCampo("Visto_CF_Responsabile", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Visto_CF_CAF", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Visto_CF_Professionista", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Visto_Firma", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")

		ElencoCampi.CreaEAggiungiCampo("AsseverazioneEE_Identificativo_ENEA", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("AsseverazioneEE_Polizza", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("AsseverazioneRS_Identificativo", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("AsseverazioneRS_CF_Professionista", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("AsseverazioneRS_Polizza", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")

	End Sub

	''' <summary>
	''' Returns True only when the intervention type code is in 4-16, 19-21 or 26-27 and the
	''' spending falls in 2021 or in semester 2 of 2020; for example code 10 with AnnoSpesa 2020 and
	''' Periodo2020 2 gives True, the same with Periodo2020 1 gives False, and code 17 gives False
	''' in any year.
	''' </summary>
	Public Function IsCasellaSuperbonusDaImpostare() As Boolean
		' Val turns the catalog Valore text into a number; text that does not start with digits
		' yields 0, which matches no range and ends in False.
		Select Case Val(LinkTipoIntervento.Valore)
			Case 4 To 16, 19 To 21, 26 To 27
				If AnnoSpesa = 2021 OrElse (AnnoSpesa = 2020 AndAlso Periodo2020 = 2) Then
					Return True
				End If
		End Select

		Return False
	End Function

	''' <summary>
	''' Adds the two procedures "StampaModello" and "FileTelematico" to the list passed as Sender,
	''' after the base procedures; both use the same enabling rule, and nothing is added when Sender
	''' is not assigned.
	''' </summary>
	Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)

		MyBase.DoLoadProcedure(Sender)
		Dim lPr As CPerProcedura
		Dim lDlgP As CPerProcedureList = Sender
		If Assigned(lDlgP) Then
			lPr = New CPerProcedura(Me)
			lPr.Nome = "StampaModello"
			lPr.EventManager.OnEnabled = AddressOf AbilitaSeNonInModifica
			lDlgP.Add(lPr)

			lPr = New CPerProcedura(Me)
			lPr.Nome = "FileTelematico"
			lPr.EventManager.OnEnabled = AddressOf AbilitaSeNonInModifica
			lDlgP.Add(lPr)

		End If
	End Sub

	''' <summary>
	''' A procedure is enabled only when the record is in one of the database's resting states and
	''' already has an id, so an unsaved or being-edited record cannot be printed or sent.
	''' </summary>
	Public Sub AbilitaSeNonInModifica(ByVal vSender As Object)
		DirectCast(vSender, CPerProcedura).Enabled = MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
	End Sub

	Public Overrides Function CreaDescrizioneBreve(Optional ByVal vFromEditor As Boolean = False) As String
		' Builds "Modello CIR <condominium short description> del <formatted Data>";
		' LinkCondominio must resolve to an element for SysDescrizioneBreve to be read.
		Return "Modello CIR " & LinkCondominio.SysDescrizioneBreve & " del " & FormattaData(Me.Data)
	End Function

	Public Overrides Function CreaDescrizioneLunga(Optional ByVal vFromEditor As Boolean = False) As String
		Return MyBase.CreaDescrizioneLunga(vFromEditor)
	End Function

	Public Property IgnoraPersisti() As Boolean
		Get
			Return mIgnoraPersisti
		End Get
		Set(ByVal Value As Boolean)
			mIgnoraPersisti = Value
		End Set
	End Property

	Public Overrides Function Persisti(ByVal vAncheFigli As Boolean, ByVal vLog As Boolean, Optional ByVal vNoTrans As Boolean = False, Optional ByVal vSender As Object = Nothing, Optional ByVal vOptimisticLock As Boolean = False, Optional ByVal vRefreshControls As Boolean = True, Optional ByVal pCaricaCache As Boolean = True) As SqlRisultato
		'***************************************************************
		'se gestisco un pagamento in acconto è necessario evitare il salvataggio del Modello sino ad'eventuale modifica
		'perchè l'archiviazione del pagamento intermedio di fatto non opera alcuna modifica sulla stampa del Modello
		'e quindi non è necessario l'aggiornamento del Modello
		'***************************************************************

		If Me.IgnoraPersisti Then
			' Returning srOk lets callers carry on as if the save succeeded while nothing is
			' written to the database.
			Persisti = SqlRisultato.srOk
		Else
			Persisti = MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)
		End If

	End Function

	''' <summary>
	''' With IgnoraPersisti off, closing is handled entirely by the base class; with it on, the base
	''' is reached only when the form closes with OK and no earlier handler has set e.Cancel,
	''' otherwise the close goes ahead without the base closing logic. The sender is cast to Form,
	''' so it must be the closing form.
	''' </summary>
	Public Overrides Sub DoChiudiMaschera(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
		'*****************************************************************
		'se gestisco un pagamento in acconto è necessario evitare il salvataggio del Modello sino ad'eventuale modifica
		'perchè l'archiviazione del pagamento intermedio di fatto non opera alcuna modifica sulla stampa del Modello
		'e quindi non è necessario l'aggiornamento del Modello
		'*********************************

		If Me.IgnoraPersisti Then
			If Not e.Cancel Then
				If DirectCast(sender, System.Windows.Forms.Form).DialogResult = System.Windows.Forms.DialogResult.OK Then
					MyBase.DoChiudiMaschera(sender, e)
				End If
			End If
		Else
			MyBase.DoChiudiMaschera(sender, e)
		End If

	End Sub

	''' <summary>
	''' The record-specific checks run only after the base checks pass, so their message boxes never
	''' appear on top of base errors; vFermaSuErrore is used only by the base check.
	''' </summary>
	Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
		CheckDati = MyBase.CheckDati(vFermaSuErrore, vSender)
		If CheckDati Then
			CheckDati = VerificaElemento(vSender)
		End If
	End Function


	''' <summary>
	''' Checks run in a fixed order and return False at the first failure after showing its message;
	''' the final questions are interactive, so answering anything but Yes also blocks the save.
	''' </summary>
	Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
		If MyBase.VerificaElemento(vSender) Then

			' An AnnoSpesa of 0 is treated as not entered; for 2020 the semester is also required,
			' while any other non-zero year passes this step.
			Select Case AnnoSpesa
				Case 0
					Dim lMessaggio As String = "indicare l'anno di sostenimento della spesa"
					MSMsgBox(lMessaggio, , MsgBoxStyle.Exclamation)
					Return False

				Case 2020
					If Periodo2020 = 0 Then
						Dim lMessaggio As String = "Indicare il semestre in cui è stata sostenuta la spesa"
						MSMsgBox(lMessaggio, , MsgBoxStyle.Exclamation)
						Return False
					End If
			End Select

			' Example: with SAL 2 the first-SAL protocol must be exactly 17 characters, the
			' progressive exactly 6 and the first spending year non-zero; SAL 1 and negative
			' values skip every SAL check.
			If SAL > 1 Then
				If ProtocolloTelematicoPrimoSAL.Length <> 17 Then
					Dim lMessaggio As String = "SAL: inserire il protocollo telematico di trasmissione della prima comunicazione (17 caratteri)"
					MSMsgBox(lMessaggio, , MsgBoxStyle.Exclamation)
					Return False
				End If
				If ProgressivoInvioPrimoSAL.Length <> 6 Then
					Dim lMessaggio As String = "SAL: inserire il progressivo invio della prima comunicazione (6 caratteri)"
					MSMsgBox(lMessaggio, , MsgBoxStyle.Exclamation)
					Return False
				End If
				If PrimoAnnoSpesa = 0 Then
					Dim lMessaggio As String = "SAL: indicare il primo anno di sostenimento della spesa"
					MSMsgBox(lMessaggio, , MsgBoxStyle.Exclamation)
					Return False
				End If
			ElseIf SAL = 0 Then
				' With no SAL the user must confirm that this payment settles the whole work; any
				' answer other than Yes stops the save.
				Dim lMessaggio As String = "In caso questo pagamento sia solo un acconto è necessario indicare il numero da associare al ""Saldo di avanzamento lavori (SAL)""" & vbCrLf
				lMessaggio &= vbCrLf
				lMessaggio &= "Non avendo indicato un ""SAL"", si conferma che con questo pagamento il lavoro è stato interamente saldato?"
				If MSMsgBox(lMessaggio, , MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
					Return False
				End If
			End If

			' Only for a record not yet saved (Id 0): shows the current Edilizia Libera value and
			' asks for confirmation, with No as the default button.
			If Me.Id = 0 Then
				'Creo un'utile informazione su come verra' popolato il campo Edilizia_Libera su DB
				Dim lMessaggio As String = "Il modello verrà creato con il campo" & vbCrLf & vbCrLf
				lMessaggio &= "EDILIZIA LIBERA uguale a"
				If EdiliziaLibera Then
					lMessaggio &= " SI"
				Else
					lMessaggio &= " NO"
				End If
				lMessaggio &= vbCrLf & vbCrLf & "Si conferma questa impostazione?"
				If MSMsgBox(lMessaggio, , MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then
					Return False
				End If
			End If

			Return True

		Else
			Return False
		End If
	End Function

	''' <summary>
	''' The certification argument may be Nothing; when given, its own check and log are merged into
	''' the send flow before processing.
	''' </summary>
	Public Sub InviaModello(ByRef pCertificazioneStraordinariaTelematicaCheStaCreandoIlModello As CCertificazioneSpeseStraordinarie_Telematica)

		' Outside a debugging session only fiscal years 2024 and 2025 are accepted; any other year
		' ends the procedure with a warning before anything is built.
		If Not MainController.IsDebugging Then
			If Not (AnnoFiscale = 2024 OrElse AnnoFiscale = 2025) Then
				MSMsgBox("Il programma può generare i file telematici CIR solamente per l'anno fiscale " & 2024 & " o " & 2025 & ", operazione annullata", , MsgBoxStyle.Exclamation)
				Exit Sub
			End If
		End If

		Dim lCf As New CFiscali_Invio_CIR
		Dim lCatalogo_TipiInvio As CCatalogo = MainGestoreFiscali.Catalogo_NuovoInvio()
		lCf.AnnoFiscale = AnnoFiscale

		' The model is built from a collection holding only this record, so each call produces a
		' file for one communication.
		Dim lModello As New CFiscali_Modello_CIR
		Dim lCollModelli As New CPerCollection(GetType(CCIR_Comunicazione))
		lCollModelli.AggiungiNuovo(Me)
		lModello.InizializzaModello(lCollModelli, LinkTipoInvio)
		lCf.Modelli.AggiungiNuovo(lModello)

		' The intermediary code taken from the models decides whether presentation data are
		' assigned by a dedicated routine or loaded for that code.
		Dim lCFIntermediario As String = lCf.GetCFIntermediarioDaModelli()

		If lCFIntermediario = CF_BAIO Then
			lCf.AssegnaDatiPresentazione_CAFGECO()
		Else
			lCf.CaricaDatiPresentazione(lCFIntermediario)
		End If

		' If the user does not confirm the presentation data, the procedure ends with no further
		' message.
		If lCf.ChiediDatiPresentazione() Then
			Dim lCheckTipiInvii As New List(Of CMessaggio)

			' On a failed enabling check, the messages gathered in lCheckTipiInvii are shown in a
			' tree view dialog below instead of continuing.
			If lCf.VerificaAbilitazioneFiscale(lCheckTipiInvii, lCf.GetGruppoLogInformazioni, False, True) = eFiscali_RisultatoVerificaDati.Ok Then
				' The available send types are first updated with the data of earlier sends and
				' only then offered to the user for a choice.
				Dim lPerCollection = lCf.GetTipologieInvii()
				lCf.AggiornaTipologieInvioConDatiInvioPrecedente(
					lPerCollection,
					lCf.GetDatiPrecedentiInvii(lPerCollection),
					True
				)
				If lCf.ChiediTipologiaInvio(lPerCollection, True) Then
					Dim lRitornaSubito As Boolean = False

					' A failed check on the certification forces the overall result to Errore, and
					' the certification log is appended to the send log either way, so its
					' messages appear with the processing results.
					If (pCertificazioneStraordinariaTelematicaCheStaCreandoIlModello IsNot Nothing) Then
						With pCertificazioneStraordinariaTelematicaCheStaCreandoIlModello
							If Not .VerificaInvioTelematico(Nothing) Then
								lCf.FISCALI_AggiornaRisultatoVerificaDati(lCf.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
							End If
							'Appendo la .LOG al LOG di lCf
							LOG_CopiaInAltroLog(.LOG, lCf.Log, False)
						End With
					End If
					' After processing, Errore stops the flow, any other non-Ok result asks the
					' user whether to continue, and Ok continues directly.
					lCf.ElaboraDati()
					If lCf.RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Errore Then
						lRitornaSubito = True
					ElseIf lCf.RisultatoVerificaDati <> eFiscali_RisultatoVerificaDati.Ok Then
						'Se è in errore chiedo se proseguire con l'invio del file telematico
						If Not lCf.ChiediConfermaInPresenzaDiErrori_FileTelematico(lCf.RisultatoVerificaDati) Then
							lRitornaSubito = True
						End If
					End If

					If Not lRitornaSubito Then
						' Sending is allowed only without errors and when a send service is
						' present; a Superbonus communication never allows sending, though the
						' file editor still opens.
						lCf.PermettiInvioFile = (lCf.RisultatoVerificaDati <> eFiscali_RisultatoVerificaDati.Errore) AndAlso lCf.IsPresenteServizioInvio()

						'------------------
						'Se il modello è il super bonus, non permetto l'invio
						lCf.PermettiInvioFile = lCf.PermettiInvioFile AndAlso Me.Superbonus = False

						' The log is cleared after the modal editor closes, so its messages are
						' not carried into a later run with the same object.
						lCf.RichiamaModificaModale(, Nothing)
						lCf.Log.Clear()

					End If
				End If
			Else
				' The dialog opens only when the check produced messages; with an empty list the
				' failure is silent.
				If lCheckTipiInvii.Count > 0 Then
					Dim lFrmChk As New frmMessaggio
					lFrmChk.Carica(eTipoFrmMessaggio.TreeView, lCheckTipiInvii, "FILE TELEMATICO CESSIONE CREDITO, SCONTO, SUPERBONUS", "", "Verifica dati",
									"Dettagli", , , , , , , Nothing, Nothing, , Nothing, Nothing)
				End If
			End If
		End If
	End Sub

	Public Function GetComunicazioniPrecedenti(pProtocolloTelematico As String, pProgressivoInvio As String) As CPerCollection
		GetComunicazioniPrecedenti = New CPerCollection(GetType(CCIR_Comunicazione))

		If pProtocolloTelematico <> "" Then
			If pProgressivoInvio <> "" Then

			End If
		End If

	End Function

	Public Function GetImportoInterventoGiàDichiarato() As Decimal
		Return 0
	End Function

	Public Function VerificaDatiDaElaborare(ByRef pDatiDaElaborare As CPerCollection, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As eFiscali_RisultatoVerificaDati
		Dim lVerifica As New List(Of String)

		Return eFiscali_RisultatoVerificaDati.Ok
	End Function

	''' <summary>
	''' Like the other field properties, the getter reads the validated control value of the named
	''' field and the setter writes the typed field value, so the field names here must match those
	''' registered in the constructor.
	''' </summary>
	Public Property AsseverazioneRS_Identificativo As String
		Get
			Return CType(getCampo("AsseverazioneRS_Identificativo").GetControlValueValido(), String)
		End Get
		Set(ByVal Value As String)
			getCampo("AsseverazioneRS_Identificativo").AsString = Value
		End Set
	End Property

	Public Property AsseverazioneRS_CF_Professionista As String
		Get
			Return CType(getCampo("AsseverazioneRS_CF_Professionista").GetControlValueValido(), String)
		End Get
		Set(ByVal Value As String)
			getCampo("AsseverazioneRS_CF_Professionista").AsString = Value
		End Set
	End Property

	''' <summary>
	''' The stored "S"/"N"-style character is turned into a Boolean by
	''' GetControlValueBooleanoValido.
	''' </summary>
	Public Property AsseverazioneRS_Polizza As Boolean
		Get
			AsseverazioneRS_Polizza = CType(getCampo("AsseverazioneRS_Polizza").GetControlValueBooleanoValido(), Boolean)
		End Get
		Set(ByVal Value As Boolean)
			getCampo("AsseverazioneRS_Polizza").AsBoolean = Value
		End Set
	End Property

	Public Property AsseverazioneEE_Identificativo_ENEA As String
		Get
			Return CType(getCampo("AsseverazioneEE_Identificativo_ENEA").GetControlValueValido(), String)
		End Get
		Set(ByVal Value As String)
			getCampo("AsseverazioneEE_Identificativo_ENEA").AsString = Value
		End Set
	End Property

	Public Property AsseverazioneEE_Polizza As Boolean
		Get
			AsseverazioneEE_Polizza = CType(getCampo("AsseverazioneEE_Polizza").GetControlValueBooleanoValido(), Boolean)
		End Get
		Set(ByVal Value As Boolean)
			getCampo("AsseverazioneEE_Polizza").AsBoolean = Value
		End Set
	End Property

	Public Property Visto_CF_Responsabile As String
		Get
			Return CType(getCampo("Visto_CF_Responsabile").GetControlValueValido(), String)
		End Get
		Set(ByVal Value As String)
			getCampo("Visto_CF_Responsabile").AsString = Value
		End Set
	End Property

	Public Property Visto_CF_CAF As String
		Get
			Return CType(getCampo("Visto_CF_CAF").GetControlValueValido(), String)
		End Get
		Set(ByVal Value As String)
			getCampo("Visto_CF_CAF").AsString = Value
		End Set
	End Property

	Public Property Visto_CF_Professionista As String
		Get
			Return CType(getCampo("Visto_CF_Professionista").GetControlValueValido(), String)
		End Get
		Set(ByVal Value As String)
			getCampo("Visto_CF_Professionista").AsString = Value
		End Set
	End Property

	Public Property Visto_Firma As String
		Get
			Return CType(getCampo("Visto_Firma").GetControlValueValido(), String)
		End Get
		Set(ByVal Value As String)
			getCampo("Visto_Firma").AsString = Value
		End Set
	End Property

	Public Property PrimoAnnoSpesa() As Integer
		Get
			Return CType(getCampo("Primo_Anno_Spesa").GetControlValueValido(), Integer)
		End Get
		Set(ByVal Value As Integer)
			getCampo("Primo_Anno_Spesa").AsInteger = Value
		End Set
	End Property

	''' <summary>
	''' VerificaElemento reads this as 0 meaning not entered and 2020 meaning a semester is also
	''' required.
	''' </summary>
	Public Property AnnoSpesa() As Integer
		Get
			Return CType(getCampo("Anno_Spesa").GetControlValueValido(), Integer)
		End Get
		Set(ByVal Value As Integer)
			getCampo("Anno_Spesa").AsInteger = Value
		End Set
	End Property

	Public Property ImportoSpesaSostenuta() As Decimal
		Get
			Return CType(getCampo("Importo_Spesa_Sostenuta").GetControlValueValido(), Decimal)
		End Get
		Set(ByVal Value As Decimal)
			getCampo("Importo_Spesa_Sostenuta").AsCurrency = Value
		End Set
	End Property

	Public Property Periodo2020() As Integer
		Get
			Return CType(getCampo("Periodo_2020").GetControlValueValido(), Integer)
		End Get
		Set(ByVal Value As Integer)
			getCampo("Periodo_2020").AsInteger = Value
		End Set
	End Property

	''' <summary>
	''' Read by VerificaElemento to decide between the first-SAL checks (above 1) and the
	''' full-payment confirmation (0).
	''' </summary>
	Public Property SAL() As Integer
		Get
			Return CType(getCampo("SAL").GetControlValueValido(), Integer)
		End Get
		Set(ByVal Value As Integer)
			getCampo("SAL").AsInteger = Value
		End Set
	End Property

	Public Property EdiliziaLibera As Boolean
		Get
			Return CType(getCampo("Edilizia_Libera").GetControlValueBooleanoValido(), Boolean)
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Edilizia_Libera").AsBoolean = Value
		End Set
	End Property

	Public Property Superbonus As Boolean
		Get
			Return CType(getCampo("Superbonus").GetControlValueBooleanoValido(), Boolean)
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Superbonus").AsBoolean = Value
		End Set
	End Property

	Public Property RestrizioniEdilizie As Boolean
		Get
			Return CType(getCampo("Restrizioni_Edilizie").GetControlValueBooleanoValido(), Boolean)
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Restrizioni_Edilizie").AsBoolean = Value
		End Set
	End Property

	''' <summary>
	''' Registers the detail rows of type CCIR_Comunicazione_Dettaglio under the name "Dettagli",
	''' joined by their Id_CIR column to this record's Id.
	''' </summary>
	Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
		MyBase.DoLoadDetails(vSender)
		Dim lColl As CPerCollDetails = vSender
		Dim lListaJoins As New CPerListaJoins
		lListaJoins.Add(New CPerJoin("Id_CIR", Me.getCampo("Id"), , , ))
		lColl.AggiungiDettagli(, , GetType(CCIR_Comunicazione_Dettaglio), lListaJoins, "Dettagli", )
	End Sub

	Public ReadOnly Property Dettagli() As CPerDetails
		Get
			' The details are loaded on the first read and the cached collection is returned
			' afterwards for as long as mDettagli stays set.
			If mDettagli Is Nothing Then
				ElencoDettagli.Carica(mDettagli, GetType(CCIR_Comunicazione_Dettaglio))
			End If
			Return mDettagli
		End Get
	End Property

	''' <summary>
	''' InviaModello copies this into the send object and, outside debugging, accepts only 2024 or
	''' 2025.
	''' </summary>
	Public Property AnnoFiscale() As Integer
		Get
			Return CType(getCampo("Anno_Fiscale").GetControlValueValido(), Integer)
		End Get
		Set(ByVal pValue As Integer)
			getCampo("Anno_Fiscale").AsInteger = pValue
		End Set
	End Property

	Public Property Ricevuta_Risposta As String
		Get
			Return CType(getCampo("Ricevuta_Risposta").GetControlValueValido(), String)
		End Get
		Set(ByVal value As String)
			getCampo("Ricevuta_Risposta").AsString = value
		End Set
	End Property

	Public Property Ricevuta_ProtocolloTelematico As String
		Get
			Return CType(getCampo("Ricevuta_Protocollo_Telematico").GetControlValueValido(), String)
		End Get
		Set(ByVal value As String)
			getCampo("Ricevuta_Protocollo_Telematico").AsString = value
		End Set
	End Property

	Public Property Ricevuta_ProgressivoInvio As String
		Get
			Return CType(getCampo("Ricevuta_Progressivo_Invio").GetControlValueValido(), String)
		End Get
		Set(ByVal value As String)
			getCampo("Ricevuta_Progressivo_Invio").AsString = value
		End Set
	End Property

	''' <summary>
	''' The getter goes through GetControlValueValido while the setter assigns LinkedElement
	''' directly, unlike LinkCondominio, which reads LinkedElement on both sides.
	''' </summary>
	Public Property LinkTipoInvio As CCatalogo
		Get
			Return CType(DirectCast(getCampo("Id_Tipo_Invio"), CPerLinkField).GetControlValueValido(), CCatalogo)
		End Get
		Set(ByVal pValue As CCatalogo)
			DirectCast(getCampo("Id_Tipo_Invio"), CPerLinkField).LinkedElement = pValue
		End Set
	End Property

	''' <summary>
	''' Must be exactly 17 characters when SAL is above 1, as checked in VerificaElemento.
	''' </summary>
	Public Property ProtocolloTelematicoPrimoSAL As String
		Get
			Return CType(getCampo("Protocollo_Telematico_Primo_SAL").GetControlValueValido(), String)
		End Get
		Set(ByVal pValue As String)
			getCampo("Protocollo_Telematico_Primo_SAL").AsString = pValue
		End Set
	End Property

	''' <summary>
	''' Must be exactly 6 characters when SAL is above 1.
	''' </summary>
	Public Property ProgressivoInvioPrimoSAL As String
		Get
			Return CType(getCampo("Progressivo_Invio_Primo_SAL").GetControlValueValido(), String)
		End Get
		Set(ByVal pValue As String)
			getCampo("Progressivo_Invio_Primo_SAL").AsString = pValue
		End Set
	End Property

	Public Property ProtocolloTelematicoSostAnn As String
		Get
			Return CType(getCampo("Protocollo_Telematico_Sost_Ann").GetControlValueValido(), String)
		End Get
		Set(ByVal pValue As String)
			getCampo("Protocollo_Telematico_Sost_Ann").AsString = pValue
		End Set
	End Property

	Public Property ProgressivoInvioSostAnn As String
		Get
			Return CType(getCampo("Progressivo_Invio_Sost_Ann").GetControlValueValido(), String)
		End Get
		Set(ByVal pValue As String)
			getCampo("Progressivo_Invio_Sost_Ann").AsString = pValue
		End Set
	End Property

	Public Property EmailContatto As String
		Get
			Return CType(getCampo("Email_Contatto").GetControlValueValido(), String)
		End Get
		Set(ByVal value As String)
			getCampo("Email_Contatto").AsString = value
		End Set
	End Property

	''' <summary>
	''' Read directly with AsDateTime rather than through the validated control value used by most
	''' other properties; an unset date stays Date.MinValue.
	''' </summary>
	Public Property Data() As Date
		Get
			Return getCampo("Data").AsDateTime
		End Get
		Set(ByVal Value As Date)
			getCampo("Data").AsDateTime = Value
		End Set
	End Property

	Public Property DataCreazioneFile() As Date
		Get
			Return getCampo("Data_Creazione_File").AsDateTime
		End Get
		Set(ByVal Value As Date)
			getCampo("Data_Creazione_File").AsDateTime = Value
		End Set
	End Property

	''' <summary>
	''' Must resolve to an element before CreaDescrizioneBreve can build the short description.
	''' </summary>
	Public Property LinkCondominio() As CCondominio
		Get
			Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
		End Get
		Set(ByVal Value As CCondominio)
			DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = Value
		End Set
	End Property

	''' <summary>
	''' The Valore of this catalog entry is the intervention code tested by
	''' IsCasellaSuperbonusDaImpostare.
	''' </summary>
	Public Property LinkTipoIntervento() As CCatalogo
		Get
			Return DirectCast(getCampo("Id_Tipo_Intervento"), CPerLinkField).LinkedElement
		End Get
		Set(ByVal Value As CCatalogo)
			DirectCast(getCampo("Id_Tipo_Intervento"), CPerLinkField).LinkedElement = Value
		End Set
	End Property

End Class
