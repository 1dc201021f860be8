' Drives the extraordinary-expense certification form: it loads a condominium's registrations for
' the fiscal year, builds the telematic communications from them, and keeps the registrations,
' allocation and Record1 lists with their titles and command states in step. mCertificazione is
' the shared model, taken from the controller in Load, and every list reads it.
' CaricaLvwRegistrazioni is the central reload, reached from the condominium code box, the
' fiscal-year field, F5 and the type assignment. It is gated by
' mAbilitaCaricaLvwElencoRegistrazioni, which stays false until Shown sets mFormPronto, so reloads
' only happen once the form is ready. Menu actions then change single Record1 details, persist
' them and refresh the Record1 list.
Imports MessaggiTrayGeco.frmMessaggio
Imports MSAPIControls

Partial Public Class frmCertificazioneSpeseStraordinarie
	Inherits System.Windows.Forms.Form

#Region "Caricamento elenchi (lettura)"

	''' <summary>
	''' Returns at once while loading is disabled. Otherwise the order matters: fetch the
	''' registrations, build the telematic certification from them, then refresh the allocation and
	''' Record1 lists that follow it.
	''' </summary>
	Public Sub CaricaLvwRegistrazioni()
		Dim mSelected As CPerCollection
		Dim mEsercizio As CEsercizio

		If mAbilitaCaricaLvwElencoRegistrazioni = False Then Exit Sub

		' The toolbar and the three panels stay disabled while the lists are rebuilt, so nothing
		' can act on Registrazioni, Riparto or Record1 halfway through.
		tbrMain.Enabled = False
		pnlSfondoRecord1.Enabled = False
		pnlSfondoRipartizione.Enabled = False
		pnlElencoRegistrazioni.Enabled = False

		mCertificazione.GetRegistrazioni(True, GetTipoOrdinamentoRegistrazioni)
		' Precarichiamo gli esercizi dalle registrazioni visualizzate
		mSelected = New CPerCollection(GetType(CEsercizio))
		' Each exercise is added once: three registrations spread over two exercises give a
		' collection of two, which is then passed to CACHE_PerRiparto_DaEsercizi.
		For Each mReg As CCertificazioneSpeseStraordinarie_Registrazione In mCertificazione.Registrazioni
			mEsercizio = mReg.LinkRegistrazioneContabile.LinkEsercizio
			If mSelected.Contains(mEsercizio) = False Then mSelected.AggiungiNuovo(mEsercizio)
		Next
		' Impostiamo il tipo di caricamento dei dettagli del riparto personale

		FunzioniEStampeBralaTix.MainGarbage.CACHE_PerRiparto_DaEsercizi(mSelected)
		' SecondiDiVita_Temporaneo is held at 9999 for the whole refresh and set back to 0 after
		' AggiornaStatoForm, so any step added between the two runs with the raised value.
		FunzioniEStampeBralaTix.MainGarbage.SecondiDiVita_Temporaneo = 9999

		RefreshLvwElencoRegistrazioni()
		
		' Built from the registrations just fetched, so it must come after GetRegistrazioni and
		' before the allocation and Record1 refreshes below.
		mCertificazione.CreaCertificazioneTelematica(mCertificazione.Registrazioni)
		ApplicaOrdinamentoLvwRiparto()
		RefreshLvwElencoRiparto()
		RefreshLvwRecord1()

		AggiornaStatoForm()

		FunzioniEStampeBralaTix.MainGarbage.SecondiDiVita_Temporaneo = 0

		tbrMain.Enabled = True
		pnlSfondoRecord1.Enabled = True
		pnlSfondoRipartizione.Enabled = True
		pnlElencoRegistrazioni.Enabled = True

		' Runs after the controls are enabled again, only when a condominium is assigned, the
		' fiscal year is 2022 and the parameter from GetParametroFixOpzioni2023 is false.
		If CBool(AssignedAndSet(mCertificazione.GetCondominio)) AndAlso mCertificazione.AnnoFiscale = 2022 AndAlso GetParametroFixOpzioni2023.ValoreBooleano = False Then
			RecuperaOpzioni2023(mCertificazione.Record1, True)
		End If
	End Sub

	''' <summary>
	''' F5 refreshes the view and reloads everything. Ctrl+M toggles three commands that Load shows
	''' only when debugging.
	''' </summary>
	Private Sub frmCertificazioneSpeseStraordinarie_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
		If e.KeyCode = Keys.F5 Then
			e.Handled = True
			FORM_Vista_Refresh()
			CaricaLvwRegistrazioni()
		ElseIf UCase(Chr(e.KeyCode)) = "M" And e.Control = True Then
			Me.cmdEsportaPerVisto.Visible = Not Me.cmdEsportaPerVisto.Visible
			Me.mnuRecuperaDatiDaCIR.Visible = Not Me.mnuRecuperaDatiDaCIR.Visible
			Me.mnuTentaRecuperoOpzioni2023.Visible = Not Me.mnuTentaRecuperoOpzioni2023.Visible
			e.Handled = True
		End If
	End Sub

	''' <summary>
	''' Colours the Record1 rows from their details. The red check comes second, so a row that
	''' matches both cases ends up red. Rows whose caller is not a detail keep their colour, and
	''' BeginUpdate/EndUpdate wrap the loop so the list is repainted once.
	''' </summary>
	Sub ApplicaIconelvwElenco()
		Dim mItem As ListViewItem

		lvwRecord1.BeginUpdate()
		For Each mItem In lvwRecord1.Items
			If TypeOf MainController().TrovaCaller(mItem) Is CCertificazioneSpeseStraordinarie_Telematica_Dettaglio Then
				Dim mDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = MainController().TrovaCaller(mItem)

				If mDettaglio.IsPersonaPresenteAFineAnnoFiscale = False Then
					' Se il dettaglio si trova in una ripartizione che contiene il caso di detenzioni parziali o discontinue 
					' ad inizio ripartizione, allora visualizzo il testo in grigio per indicare che nominativo non è presente al
					' termine del periodo di riferimento della ripartizione.
					' (notare che il proprietario iniziale se è presente un nuovo proprietario che ha una detenzione 
					' maggiore in una ripartizione successiva, allora l'importo ripartito verrà assegnato al nuovo nominativo)
					mItem.ForeColor = Color.BlueViolet
				End If

				If mDettaglio.IsCFValidoMaNonDichiarabile Then
					mItem.ForeColor = Color.Red
				End If
			End If
		Next
		lvwRecord1.EndUpdate()
	End Sub

	Private Sub frmCertificazioneSpeseStraordinarie_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		' The certification comes from the controller entry for this form, and every other method
		' in the class depends on it.
		mCertificazione = MainController().TrovaCaller(Me)
		' The list reloads once the typed year has reached the certification's field.
		mCertificazione.getCampo("Anno_Fiscale").EventManager.OnControlChange = Sub(ByRef pCampo As Object) txtAnnoFiscale_TextChanged(txtAnnoFiscale, EventArgs.Empty)

		' All three panels fill MsBottomPanel, so only the one brought to front by
		' VisualizzaPannello is visible.
		pnlSfondoImpostazioni.Parent = MsBottomPanel
		pnlSfondoImpostazioni.Dock = DockStyle.Fill

		pnlSfondoRipartizione.Parent = MsBottomPanel
		pnlSfondoRipartizione.Dock = DockStyle.Fill

		pnlSfondoRecord1.Parent = MsBottomPanel
		pnlSfondoRecord1.Dock = DockStyle.Fill

		' While this is false, AggiornaPnlElencoRiparto and AggiornaPnlRecord1 write nothing, and
		' AggiornaPnlElencoRegistrazioni writes only its fixed note.
		mAbilitaCaricaLvwElencoRegistrazioni = False
		AggiornaPnlElencoRegistrazioni()
		
		AggiornaPnlElencoRiparto()
		
		AggiornaPnlRecord1()

		cmdTipoIntervento18.Visible = False

		ImpostaGruppiLvwRiparto()
		ImpostaGruppiLvwRegistrazioni()

		lvwRecord1.Cursor = GetCursoreMouseMenuContestuale()

		' These debug-only commands can still be toggled at run time with Ctrl+M.
		cmdEsportaPerVisto.Visible = MainController.IsDebugging
		mnuRecuperaDatiDaCIR.Visible = MainController.IsDebugging
		cmdEsportaCoefficienti.Visible = MainController.IsDebugging

		mnuTentaRecuperoOpzioni2023.Visible = MainController.IsDebugging
	End Sub

	''' <summary>
	''' Sets the title and subtitle, then enables commands in three groups: registration commands
	''' need at least one registration, context-menu items need a selected Record1 detail, and
	''' check/print commands need Record1 entries.
	''' </summary>
	Overloads Sub AggiornaStatoForm()
		Dim mEnabilita As Boolean
		Dim mTmp As String = ""
		Dim mCondominio As CCondominio

		Me.Text = Txt_ConcatenaStringa("CERTIFICAZIONE SPESE STRAORDINARIE", Me.txtCodCond.Text, " - ")

		MsTopPanel.Titolo = Txt_ConcatenaStringa(Me.Text, lblCondominio.Text, " - ")

		' **************************
		mCondominio = mCertificazione.GetCondominio
		' Without an assigned condominium mTmp stays empty, so only the descriptive subtitle text
		' is passed on.
		If AssignedAndSet(mCondominio) Then mTmp = "C.F. " & mCondominio.CodiceFiscale
		' **************************

		MsTopPanel.SottoTitolo = Txt_ConcatenaStringa(mTmp, "Calcolo delle quote personali per la certificazione delle spese straordinarie", " - ")

		' **************************
		mEnabilita = mCertificazione.Registrazioni.Count > 0
		cmdAssegnaTipoIntervento.Enabled = mEnabilita
		cmdAssegnaProsecuzioneLavori.Enabled = mEnabilita
		cmdRipartizione.Enabled = mEnabilita
		cmdRecord1.Enabled = mEnabilita

		' Recovery of the options is offered only when there are registrations and the fiscal year
		' is 2023.
		mnuTentaRecuperoOpzioni2023.Enabled = mEnabilita AndAlso mCertificazione.AnnoFiscale = 2023

		' **************************
		Dim mDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = GetRecord1()

		' AndAlso short-circuits each test below, so members of mDettaglio are read only when a
		' detail is selected. For such a detail with an anagrafica, exactly one of the two
		' paid-state items is enabled: the opposite of its current PagatoCompletamente.
		mEnabilita = mDettaglio IsNot Nothing
		mnuVersatoTutto.Enabled = mEnabilita AndAlso mDettaglio.PagatoCompletamente = False AndAlso AssignedAndSet( mDettaglio.LinkAnagrafica )
		mnuVersatoNulloParziale.Enabled = mEnabilita AndAlso mDettaglio.PagatoCompletamente = True AndAlso AssignedAndSet( mDettaglio.LinkAnagrafica )

		' **************************
		mnuSchedaAnagraficaPersona.Enabled = mEnabilita AndAlso AssignedAndSet( mDettaglio.LinkAnagrafica )

		mnuPersonalizza.Enabled = mEnabilita

		' The pertinence menu is built from the detail's UI when one is linked; otherwise it is
		' set up with Nothing for both arguments.
		If mEnabilita AndAlso AssignedAndSet(mDettaglio.LinkCertificazioneUI.LinkUI) Then
			MNU_PERTINENZE_ImpostaMenuContestuale(mnuPertinenze, mDettaglio.LinkCertificazioneUI.Pertinenze, mDettaglio.LinkCertificazioneUI.LinkUI)
		Else
			MNU_PERTINENZE_ImpostaMenuContestuale(mnuPertinenze, Nothing, Nothing)
		End If

		' **************************
		mTmp = "Scheda nominativo"
		If mnuSchedaAnagraficaPersona.Enabled AndAlso AssignedAndSet( mDettaglio.LinkAnagrafica ) Then
			mTmp = "Scheda " & mDettaglio.LinkAnagrafica.RagioneSociale
		End If
		mnuSchedaAnagraficaPersona.Text = mTmp

		' **************************
		mTmp = "Modifica ""versato"" per"
		' The "versato" item is enabled only when the person's record item is, and its label then
		' carries the RagioneSociale.
		mEnabilita = False
		If mnuSchedaAnagraficaPersona.Enabled AndAlso AssignedAndSet( mDettaglio.LinkAnagrafica ) Then
			mTmp &= " " & mDettaglio.LinkAnagrafica.RagioneSociale
			mEnabilita = True
		End If

		mnuVersatoAnagrafica.Text = mTmp
		mnuVersatoAnagrafica.Enabled = mEnabilita

		' **************************
		mEnabilita = mCertificazione.Record1.Count > 0
		cmdVerifica.Enabled = mEnabilita
		cmdRichiediDati.Enabled = mEnabilita
		cmdContabilizza.Enabled = mEnabilita
		cmdAssegnaSN.Enabled = mEnabilita

		mnuModelliCIR.Enabled = mEnabilita
		mnuRecuperaDatiDaCIR.Enabled = mEnabilita

	End Sub

	Sub AggiornaLblCondominio()
		Dim mCondominio As CCondominio

		' The label falls back to the placeholder text when the certification has no assigned
		' condominium.
		mCondominio = (mCertificazione.GetCondominio)

		If AssignedAndSet(mCondominio) Then
			lblCondominio.Text = mCondominio.Nome
		Else
			lblCondominio.Text = "Nessun condominio selezionato..."
		End If
	End Sub

	''' <summary>
	''' Loading becomes possible only here. If setting txtCodCond changes the text, it raises
	''' txtCodCond_TextChanged while mFormPronto is still false, so that reload returns at once; the
	''' flags are set next and the explicit call loads once.
	''' </summary>
	Private Sub frmCertificazioneSpeseStraordinarie_Shown(sender As Object, e As EventArgs) Handles Me.Shown
		Dim mCondominio As CCondominio


		VisualizzaPannello(ePannello.ePnl_Dati)

		mCondominio = mCertificazione.GetCondominio
		If AssignedAndSet(mCondominio) Then
			Me.txtCodCond.Text = mCondominio.Codice
		Else
			' With no condominium on the certification, the global default is used when one is
			' assigned.
			If AssignedAndSet(gCondominioDefault) Then Me.txtCodCond.Text = gCondominioDefault.Codice
		End If

		mFormPronto = True
		mAbilitaCaricaLvwElencoRegistrazioni = True

		CaricaLvwRegistrazioni()
		VisualizzaPannello(ePannello.ePnl_Dati)
		txtCodCond.Focus()
	End Sub

	Private Sub cmdImpostazioni_Click(sender As Object, e As EventArgs) Handles cmdImpostazioni.Click
		VisualizzaPannello(ePannello.ePnl_Dati)
	End Sub

	''' <summary>
	''' Brings the requested panel to front and records it in mPannelloAttivo. A value outside the
	''' three cases is still recorded but changes no panel.
	''' </summary>
	Private Sub VisualizzaPannello(pPannello As ePannello)
		Select Case pPannello
			Case ePannello.ePnl_Dati : Me.pnlSfondoImpostazioni.BringToFront()
			Case ePannello.ePnl_Ripartizione : Me.pnlSfondoRipartizione.BringToFront()
			Case ePannello.ePnl_Record1 : Me.pnlSfondoRecord1.BringToFront()
		End Select
		mPannelloAttivo = pPannello
	End Sub

	Private Sub cmdRipartizione_Click(sender As Object, e As EventArgs) Handles cmdRipartizione.Click
		VisualizzaPannello(ePannello.ePnl_Ripartizione)
	End Sub

	''' <summary>
	''' Maps the first selected lvwSpese item back to its object. Returns Nothing when nothing is
	''' selected or when the item maps to another type.
	''' </summary>
	Public Function GetRegistrazione() As CCertificazioneSpeseStraordinarie_Registrazione
		Dim mReg As Object
		Dim mControllerObject As CCertificazioneSpeseStraordinarie_Registrazione

		If Me.lvwSpese.SelectedItems.Count > 0 Then
			mReg = MainController.TrovaCaller(Me.lvwSpese.SelectedItems(0))
			If TypeOf (mReg) Is CCertificazioneSpeseStraordinarie_Registrazione Then
				mControllerObject = mReg
			End If
		Else
			mControllerObject = Nothing
		End If

		Return mControllerObject
	End Function

	Public Sub VisualizzaRegistrazione()
		Dim mReg As CCertificazioneSpeseStraordinarie_Registrazione = GetRegistrazione()
		' Opens the linked accounting registration for editing.
		If Assigned(mReg) Then
			mReg.LinkRegistrazioneContabile.RichiamaModifica()
		End If
	End Sub

	''' <summary>
	''' Same lookup as GetRegistrazione, on lvwRecord1: Nothing when there is no selection or the
	''' item is not a telematic detail.
	''' </summary>
	Public Function GetRecord1() As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
		Dim mRecord1 As Object
		Dim mControllerObject As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio

		If Me.lvwRecord1.SelectedItems.Count > 0 Then
			mRecord1 = MainController.TrovaCaller(Me.lvwRecord1.SelectedItems(0))
			If TypeOf (mRecord1) Is CCertificazioneSpeseStraordinarie_Telematica_Dettaglio Then
				mControllerObject = mRecord1
			End If
		Else
			mControllerObject = Nothing
		End If

		Return mControllerObject
	End Function

	Public Sub VisualizzaUIDaRecord1()
		Dim mDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = GetRecord1()
		' ForzaPersistenza is set before RichiamaModifica. A detail without a single linked unit
		' only gets the message that it groups several units.
		If Assigned(mDettaglio) Then
			If AssignedAndSet(mDettaglio.LinkCertificazioneUI.LinkUI) Then
				mDettaglio.LinkCertificazioneUI.LinkUI.ForzaPersistenza = True
				mDettaglio.LinkCertificazioneUI.LinkUI.RichiamaModifica()
			Else
				MSMsgBox("Questa comunicazione raggruppa più unità immobiliari!", , vbInformation)
			End If
		End If
	End Sub

	Private Sub lvwSpese_DoubleClick(sender As Object, e As EventArgs) Handles lvwSpese.DoubleClick
		VisualizzaRegistrazione()
	End Sub

	Private Sub lvwSpese_ItemChecked(sender As Object, e As ItemCheckedEventArgs)

	End Sub

	''' <summary>
	''' Enter behaves like a double-click and opens the selected registration.
	''' </summary>
	Private Sub lvwSpese_KeyUp(sender As Object, e As KeyEventArgs) Handles lvwSpese.KeyUp
		If e.KeyCode = Keys.Enter Then
			VisualizzaRegistrazione()
		End If
	End Sub

	''' <summary>
	''' Selection changes re-evaluate which commands and menus are enabled.
	''' </summary>
	Private Sub lvwSpese_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwSpese.SelectedIndexChanged
		AggiornaStatoForm()
	End Sub

	Private Sub lvwRiparto_ItemChecked(sender As Object, e As ItemCheckedEventArgs)

	End Sub

	Private Sub lvwRiparto_DoubleClick(sender As Object, e As EventArgs)

	End Sub

	Private Sub lvwRiparto_KeyUp(sender As Object, e As KeyEventArgs)

	End Sub

	Private Sub dtpDal_Load(sender As Object, e As EventArgs)

	End Sub
#End Region


	''' <summary>
	''' Shows the registration count and the sum of Importo_Pagato, and refreshes the command
	''' states, only when loading is enabled. The note about value-date selection is appended in
	''' every case.
	''' </summary>
	Sub AggiornaPnlElencoRegistrazioni()
		Dim mTmp As String = ""

		If mAbilitaCaricaLvwElencoRegistrazioni Then
			Dim mSelected As CPerCollection = mCertificazione.Registrazioni

			mTmp = mCertificazione.Registrazioni.Count & " registrazioni, "
			mTmp &= " " & FormattaValuta(mSelected.SommaDiCampo("Importo_Pagato", False), True)
			
			AggiornaStatoForm()
		End If
		mTmp = Txt_ConcatenaStringa(mTmp, " (N.B. I pagamenti sono stati selezionati in base a ""data valuta"")")
		pnlElencoRegistrazioni.Titolo = mTmp
	End Sub

	''' <summary>
	''' Totals are summed from FormattaNumero results. For example, details with 1000 and 500
	''' assigned and credits of 300 and 0 show 1500 allocated and 1200 net of transferred credit.
	''' </summary>
	Sub AggiornaPnlRecord1()
		Dim mTmp As String
		Dim mDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
		Dim mTot, mTotDetr, mTotCol, mPerRiportare As Decimal
		
		If mAbilitaCaricaLvwElencoRegistrazioni Then
			mTmp = ""
			mTmp &= " " & mCertificazione.Record1.Count & " comunicazioni (stima) - "

			mTot = 0
			mTotDetr = 0
			mTotCol = 0	' Totale al netto del credito ceduto
			For Each mDettaglio In mCertificazione.Record1
				mTot += FormattaNumero(mDettaglio.ImportoAssegnato)
				mTotDetr += FormattaNumero(mDettaglio.GetDetrazione(mDettaglio.ImportoAssegnato))

				mPerRiportare = FormattaNumero(mDettaglio.GetTotaleCredito)
				If mPerRiportare <> 0 Then mTotCol += mPerRiportare
			Next

			mTmp &= " Importo ripartito: " & FormattaValuta(mTot, True)
			mTmp &= " - Importo al netto del credito ceduto / scontato: " & FormattaValuta(mTot - mTotCol, True)
			
			pnlRecord1.Titolo = mTmp
		End If
	End Sub

	''' <summary>
	''' Shows the allocation count and the sum of its Spesa field, only once loading is enabled.
	''' </summary>
	Sub AggiornaPnlElencoRiparto()
		Dim mSelected As CPerCollection
		Dim mTmp As String

		If mAbilitaCaricaLvwElencoRegistrazioni Then
			mSelected = mCertificazione.Riparto
			mTmp = mCertificazione.Riparto.Count & " ripartizioni"
			mTmp &= " " & FormattaValuta(mSelected.SommaDiCampo("Spesa", False), True)

			pnlElencoRiparto.Titolo = mTmp
		End If
	End Sub

	Private Sub txtCodCond_TextChanged(sender As Object, e As EventArgs) Handles txtCodCond.TextChanged
		Dim mCondominio As CCondominio

		' Loading stays off while Condomini is rebuilt, so the collection is never read
		' half-filled.
		mAbilitaCaricaLvwElencoRegistrazioni = False

		mCertificazione.Condomini.Clear()
		' An empty code leaves Condomini empty. An unknown code stores a new CCondominio instead
		' of the loaded one.
		If Me.txtCodCond.Text <> "" Then
			mCondominio = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", Me.txtCodCond.Text)
			If AssignedAndSet(mCondominio) Then
				mCertificazione.Condomini.AggiungiNuovo(mCondominio, , , , , True)
			Else
				mCertificazione.Condomini.AggiungiNuovo(New CCondominio, , , , , True)
			End If
		End If

		' Restored to mFormPronto, not to True, so before Shown the reload below does nothing.
		mAbilitaCaricaLvwElencoRegistrazioni = mFormPronto
		AggiornaLblCondominio()
		CaricaLvwRegistrazioni()
		txtCodCond.Focus()
	End Sub

	''' <summary>
	''' Sorts Record1 before RefreshControl so the rows come out in that order. It then restores the
	''' previous selection by position (not by object), and reapplies colours and the title to the
	''' items now in the list.
	''' </summary>
	Public Sub RefreshLvwRecord1()
		Dim mLastItemIndex As Integer = -1
		Dim mLastComparer As CPerElementItemComparer
		Dim mShowItemDebug As Boolean = MainController.IsDebugging

		' Ripristina l'ordinamento dalla elencolista delle registrazioni
		mLastComparer = New CPerElementItemComparer("Calc_OrdinamentoInterventoUINominativo")
		mCertificazione.Record1.Sort(mLastComparer)

		' Only a single selection is remembered; with none or several, nothing is reselected.
		If lvwRecord1.SelectedIndices.Count = 1 Then mLastItemIndex = lvwRecord1.SelectedIndices(0)

		MainController().RefreshControl(lvwRecord1)

		If mLastItemIndex >= 0 AndAlso mLastItemIndex < lvwRecord1.Items.Count Then
			lvwRecord1.FocusedItem = lvwRecord1.Items(mLastItemIndex)
			lvwRecord1.FocusedItem.Selected = True
			lvwRecord1.FocusedItem.EnsureVisible()
		End If

		Me.ApplicaIconelvwElenco()
		AggiornaPnlRecord1()
	End Sub

	''' <summary>
	''' Lets the user pick registrations grouped by their current type, then one non-obsolete
	''' catalog entry. Cancelling either step exits before anything changes.
	''' </summary>
	Private Sub cmdAssegnaTipoIntervento_Click(sender As Object, e As EventArgs) Handles cmdAssegnaTipoIntervento.Click
		Dim mSelected As CPerCollection
		Dim mElencoScelte As New CPerCollection(GetType(CScelta))
		Dim mScelta As CScelta
		Dim mReg As CRegistrazioneContabile

		For Each mReg In mCertificazione.GetRegistrazioniContabili
			mScelta = mElencoScelte.AggiungiNuovo
			mScelta.Gruppo = mReg.LinkTipoCertificazioneStraordinaria.DescrizioneBreve & " - " & mReg.LinkTipoCertificazioneStraordinaria.Descrizione
			mScelta.Testo = mReg.LinkEsercizio.Nome & " - " & mReg.CreaDescrizioneBreve
			mScelta.LinkOggetto = mReg
		Next

		mElencoScelte.StatoDiRicerca = True
		mElencoScelte.MultiSelezione = True
		mSelected = mElencoScelte.SceglineMolti(Me, cmdAssegnaTipoIntervento, frmMain, , Me, Me)
		If Assigned(mSelected) = False Then Exit Sub


		Dim mCatalogo As CCatalogo
		Dim mfrmObject As New frmChiediConCombo
		Dim mElencoCatalogo As New CPerCollection(GetType(CCatalogo))


		For Each mCatalogo In MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria")
			If mCatalogo.IsObsoleto = False Then mElencoCatalogo.AggiungiNuovo(mCatalogo)
		Next


		mCatalogo = mfrmObject.Mostra("TIPOLOGIA INTERVENTO", "Certificazione spese straordinarie", _
										 "Selezionare la tipologia da assegnare agli interventi", mElencoCatalogo, , _
										 "Calc_CodiceDescrizione", , True)
		If AssignedAndSet(mCatalogo) = False Then Exit Sub

		Dim mElencoMessaggi As New List(Of CMessaggio)
		Dim mMsg As CMessaggio

		For Each mScelta In mSelected
			mReg = mScelta.LinkOggetto

			mReg.LinkTipoCertificazioneStraordinaria = mCatalogo

			' Any chosen catalog value other than "18" clears LinkTipoIntervento18.
			If mCatalogo.Valore <> "18" Then mReg.LinkTipoIntervento18 = Nothing		' Reset del tipo intervento 18, se non è più (se ero 18)

			' AndAlso means only modified registrations are persisted. A failed save adds an error
			' message and the loop goes on with the rest.
			If (mReg.State <> PerState.psNoModificato) AndAlso (mReg.Persisti(False) <> ePerErrore.ERRORE_NO) Then
				mMsg = New CMessaggio(My.Resources.Lvw_Errore16, mReg.SysDescrizioneLunga, "Errori")
				mElencoMessaggi.Add(mMsg)
			End If

		Next

		' The failures are shown together in one summary after all the saves.
		If mElencoMessaggi.Count > 0 Then
			Dim mfrmMessaggio As New frmMessaggio
			mfrmMessaggio.Carica(eTipoFrmMessaggio.RiepilogoOggetti, mElencoMessaggi)
		End If

		' The reload always runs, even when some saves failed.
		CaricaLvwRegistrazioni()

	End Sub

	Private Sub cmdRecord1_Click(sender As Object, e As EventArgs) Handles cmdRecord1.Click
		VisualizzaPannello(ePannello.ePnl_Record1)
	End Sub

	''' <summary>
	''' Does nothing for a detail without an anagrafica. The flag is written on both the detail and
	''' its personal record, but only the personal record is persisted, and only if modified. With
	''' pRefreshLvw False the list is left as it is, so a caller can refresh once after several
	''' changes.
	''' </summary>
	Sub ImpostaStatoVersato(ByRef pDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio, _
							pPagatoCompletamente As Boolean, Optional pRefreshLvw As Boolean = True)
		If AssignedAndSet(pDettaglio.LinkAnagrafica) Then
			pDettaglio.PagatoCompletamente = pPagatoCompletamente
			pDettaglio.LinkCLPDettaglioPersonale.VersatoCompletamente = pPagatoCompletamente
			If (pDettaglio.LinkCLPDettaglioPersonale.State <> PerState.psNoModificato) AndAlso (pDettaglio.LinkCLPDettaglioPersonale.Persisti <> ePerErrore.ERRORE_NO) Then
				MSMsgBox("Errore nella memorizzazione della scelta relativa al pagamento delle quote...", , vbExclamation)
			End If

			If pRefreshLvw Then
				RefreshLvwRecord1()
			End If
		End If
	End Sub

	''' <summary>
	''' Same pattern as ImpostaStatoVersato, applied to the transferred-credit/discount flag.
	''' </summary>
	Sub ImpostaFlagCessioneSconto(ByRef pDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio, _
							  pValore As eCLPC_FlagCessioneSconto, Optional pRefreshLvw As Boolean = True)
		If AssignedAndSet(pDettaglio.LinkAnagrafica) Then
			pDettaglio.FlagCessioneSconto = pValore
			pDettaglio.LinkCLPDettaglioPersonale.FlagCessioneSconto = pValore
			If (pDettaglio.LinkCLPDettaglioPersonale.State <> PerState.psNoModificato) AndAlso (pDettaglio.LinkCLPDettaglioPersonale.Persisti <> ePerErrore.ERRORE_NO) Then
				MSMsgBox("Errore nella memorizzazione del flag credito ceduto...", , vbExclamation)
			End If

			If pRefreshLvw Then
				RefreshLvwRecord1()
			End If
		End If
	End Sub

	Private Sub txtAnnoFiscale_TextChanged(sender As Object, e As EventArgs)
		' Val reads the leading digits, so a reload happens only once the year exceeds 1900. While
		' typing 2023, "202" gives 202 and does nothing; the fourth digit triggers the reload.
		If CDbl(Val(Me.txtAnnoFiscale.Text)) > 1900 Then CaricaLvwRegistrazioni()
	End Sub

	Private Sub cmdStampeRecord1_Click(sender As Object, e As EventArgs) Handles cmdStampeRecord1.Click
		ApriStampe()
	End Sub

	''' <summary>
	''' When the check fails, the log is shown and the user is asked whether to go on, with No as
	''' the default. Only Yes opens the print form. Record1 is refreshed either way.
	''' </summary>
	Public Sub ApriStampe()
		Dim mAnnulla As Boolean = False


		' Verifica errori
		'***********************************************************************
		Dim mTelematica As CCertificazioneSpeseStraordinarie_Telematica = mCertificazione.CertificazioneTelematica
		Dim mElencoOggetti As List(Of Object) = Nothing

		If mTelematica.VerificaInvioTelematico(mElencoOggetti) = False Then
			mCertificazione.CertificazioneTelematica.MostraLog_VerificaDatiInvio(True)
			If MSMsgBox("Sono presenti errori, si desidera proseguire ugualmente con le stampe?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then mAnnulla = True
		End If

		If mAnnulla = False Then
			Dim mfrmSpeseStraordinarie As New frmStampeCertificazioneStraordinaria
			mfrmSpeseStraordinarie.Mostra(mCertificazione)
		End If

		RefreshLvwRecord1()
	End Sub

	Private Sub cmdVerifica_Click(sender As Object, e As EventArgs) Handles cmdVerifica.Click
		Dim mTelematica As CCertificazioneSpeseStraordinarie_Telematica = mCertificazione.CertificazioneTelematica
		Dim mElencoOggetti As List(Of Object) = Nothing

		' The check runs with its two extra flags set. Its result is not tested here; the log is
		' shown regardless.
		mTelematica.VerificaInvioTelematico(mElencoOggetti, True, True)

		' Verifica errori
		'***********************************************************************
		mCertificazione.CertificazioneTelematica.MostraLog_VerificaDatiInvio(False)

		'***********************************************************************
	End Sub

	''' <summary>
	''' The menu item is enabled only when the selected detail has an anagrafica and is currently
	''' marked fully paid.
	''' </summary>
	Private Sub mnuVersatoNulloParziale_Click(sender As Object, e As EventArgs) Handles mnuVersatoNulloParziale.Click
		Dim mDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = GetRecord1()

		ImpostaStatoVersato(mDettaglio, False)
	End Sub

	Private Sub mnuVersatoTutto_Click(sender As Object, e As EventArgs) Handles mnuVersatoTutto.Click
		Dim mDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = GetRecord1()

		ImpostaStatoVersato(mDettaglio, True)
	End Sub

	Private Sub cmdRichiediDati_Click(sender As Object, e As EventArgs) Handles cmdRichiediDati.Click

		' The check runs first, so the missing-data request covers the units that the telematic
		' certification returns.
		mCertificazione.CertificazioneTelematica.VerificaInvioTelematico(, , , False)

		mCertificazione.StampaRichiestaDatiMancanti(Me, mCertificazione.CertificazioneTelematica.GetUnitàImmobiliari)
	End Sub

	Private Sub lvwRecord1_DoubleClick(sender As Object, e As EventArgs) Handles lvwRecord1.DoubleClick
		' Opens the property unit of the selected Record1 detail.
		VisualizzaUIDaRecord1()
	End Sub
End Class
