''' <summary>
''' Shows the property units of one condominium in a grouped list view, optionally narrowed to one
''' staircase and to one person, and runs single and bulk edits on those units. The shared object
''' taken from MainController on Load (mUnitàImmobiliari) holds the current filters in its
''' Condomini, Scale and Nominativi collections. Each filter handler clears and refills one of these
''' collections, then calls CaricaLvw, which reloads the details and redraws through RefreshLvw;
''' RefreshLvw then calls AggiornaStatoForm to set the captions, buttons and context menus for the
''' selected row. The flag mAbilitaCaricaLvwElenco stays False from Load until Shown, and while the
''' condominium is being changed, so handlers fired while controls are filled do not reload the
''' list. Most bulk commands follow one pattern: wrap units in CScelta items, let the user pick
''' several, change and persist each one, collect CMessaggio results and show them in frmMessaggio,
''' then reload.
''' </summary>
Public Class frmUnitàImmobiliari
  ''' <summary>
  ''' Gate for CaricaLvw, RefreshLvw and AggiornaPnlElenco, which do nothing while it is False. It
  ''' is set False in Load and at the start of txtCodCond_TextChanged, and set True in Shown and at
  ''' the end of that handler.
  ''' </summary>
  Private mAbilitaCaricaLvwElenco As Boolean
  ''' <summary>
  ''' Object obtained from MainController.TrovaCaller(Me) on Load. Its Condomini, Scale and
  ''' Nominativi collections are the active filters, and its Dettagli are the rows shown in
  ''' lvwElenco.
  ''' </summary>
  Private mUnitàImmobiliari As CUnitàImmobiliari

  ''' <summary>
  ''' Last non-empty pick made in SelezionaUI. It is passed to the selection dialog on the next call
  ''' and handed to STAMPA_UI for printing.
  ''' </summary>
  Private mUltimeUISelezionate As CPerCollection

  ''' <summary>
  ''' Redraws the list and keeps the same unit selected. The Id of the selected detail's unit is
  ''' saved, the control is refreshed, then the first detail with that Id_UI is selected again. An
  ''' Id of 0 means no row was selected, so no reselection is tried.
  ''' </summary>
  Public Sub RefreshLvw()
    Dim pIdUI As Integer
    Dim pDettaglio As CUnitàImmobiliari_Dettaglio

    If mAbilitaCaricaLvwElenco Then
      pIdUI = 0
      pDettaglio = GetDettaglio()
      If Assigned(pDettaglio) Then
        pIdUI = pDettaglio.LinkUI.Id
      End If

      ' The refresh runs between saving the Id and reselecting, so the selection is restored from
      ' the saved Id and not from the old row.
      MainController.RefreshControl(lvwElenco)

      If pIdUI <> 0 Then
        ' The detail is searched again in Dettagli by Id_UI rather than reusing pDettaglio. If the
        ' unit is no longer listed, for example after it was deleted, nothing is selected.
        pDettaglio = mUnitàImmobiliari.Dettagli.TrovaIlPrimoDalValoreDelCampo("Id_UI", pIdUI)
        If Assigned(pDettaglio) Then
          MainController.SelezionaInControllo(pDettaglio, lvwElenco, -1)
        End If
      End If
      ' Button and menu state depend on the new rows and the new selection, so they are updated
      ' last.
      AggiornaStatoForm()
    End If

  End Sub


  ''' <summary>
  ''' Reloads the details from the data source and redraws. When neither a person filter nor a
  ''' condominium filter is set, an empty CCondominio is added first, so the Condomini filter is
  ''' never empty when there is no person filter. GetDettagli(True, position order) then reloads,
  ''' and RefreshLvw redraws.
  ''' </summary>
  Public Sub CaricaLvw()
    If mAbilitaCaricaLvwElenco Then
      If mUnitàImmobiliari.Nominativi.Count = 0 AndAlso _
         mUnitàImmobiliari.Condomini.Count = 0 Then
        mUnitàImmobiliari.Condomini.AggiungiNuovo(New CCondominio)
      End If
      mUnitàImmobiliari.GetDettagli(True, eTipoOrdinamento.eTO_Posizione)
      RefreshLvw()
    End If
  End Sub

  ''' <summary>
  ''' F4 creates a unit through NuovaUI, which itself checks that the New button is enabled. F5
  ''' refreshes the view through FORM_Vista_Refresh and then reloads the list.
  ''' </summary>
  Private Sub frmUnitàImmobiliari_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
    If e.KeyCode = Keys.F4 Then
      e.Handled = True
      NuovaUI()
    ElseIf e.KeyCode = Keys.F5 Then
      e.Handled = True
      FORM_Vista_Refresh()
      CaricaLvw()
    End If
  End Sub

  ''' <summary>
  ''' Brings the caption, subtitle, panel title, button enablement and context menus into line with
  ''' the current filters and selection. It runs after every redraw and on every selection change.
  ''' </summary>
  Public Sub AggiornaStatoForm()
    Dim pCondominio As CCondominio
    Dim pNuovoTitolo As String
    Dim pEsistonoDettagli As Boolean
    Dim pUI As CUnitàImmobiliare

    mUnitàImmobiliari.GetNominativo()

    pNuovoTitolo = "UNITA' IMMOBILIARI"
    pCondominio = mUnitàImmobiliari.GetCondominio
    ' The caption gains the condominium code. For example, a condominium with Codice 012 gives
    ' "UNITA' IMMOBILIARI - 012".
    If AssignedAndSet(pCondominio) Then
      MsTopPanel1.SottoTitolo = mUnitàImmobiliari.GetCondominio.CreaDescrizioneBreve
      pNuovoTitolo &= " - " & pCondominio.Codice
    Else
      MsTopPanel1.SottoTitolo = "Nessun condominio selezionato"
    End If
    Me.Text = pNuovoTitolo

    cmdAnnullaCodCond.Enabled = txtCodCond.Text <> ""

    ' Creating a unit needs a condominium, because NuovaUI reads its Id and its Edifici without
    ' checking. Keeping this button disabled otherwise is what protects that code.
    cmdNuovaUnità.Enabled = AssignedAndSet(pCondominio)

    ' Commands that work on the whole list are enabled only when the current detail list has at
    ' least one row.
    pEsistonoDettagli = mUnitàImmobiliari.GetDettagli(False).Count > 0
    cmdStampa2.Enabled = pEsistonoDettagli
    cmdAssociaPertinenze.Enabled = pEsistonoDettagli
    mnuModificaAbitativa.Enabled = pEsistonoDettagli
    cmdOrdina.Enabled = pEsistonoDettagli
    mnuModificaTipoUI.Enabled = pEsistonoDettagli
    mnuAzzeraPercentualiBilancio.Enabled = pEsistonoDettagli
    mnuAnnullaIncludiInComunicazioni.Enabled = pEsistonoDettagli

    pnlElenco.Titolo = mUnitàImmobiliari.GetDettagli(False).Count & " unità immobiliari"


    pUI = GetUnitàSelezionata()
    ' pEsistonoDettagli is reused from here on to mean that a unit is selected. Duplicate and
    ' delete both act on that unit.
    pEsistonoDettagli = AssignedAndSet(pUI)
    cmdDuplica.Enabled = pEsistonoDettagli
    cmdEliminaUI.Enabled = pEsistonoDettagli

    ' This overrides the cmdOrdina value set above: sorting needs a staircase selected in the
    ' combo, whether or not rows exist.
    cmdOrdina.Enabled = cmbScale.SelectedIndex <> -1

    If Not pUI Is Nothing Then
      Dim pColl As CPerCollection
      Dim pQuota As CPonteQuotaUI

      MNU_ALLEGATI_ImpostaMenuContestuale(mnuAllegati, pUI.Allegati, pUI)
      MNU_SCHEDALAVORO_ImpostaMenuContestuale(mnuSchedeLavoro, pUI)
      MNU_PERTINENZE_ImpostaMenuContestuale(mnuPertinenze, pUI.Pertinenze, pUI)

      ' Only quotas whose DataFine equals Date.MinValue, that is quotas with no end date, feed the
      ' quota context menu.
      pColl = New CPerCollection(GetType(CPonteQuotaUI))
      For Each pQuota In pUI.QuotePonte
        If pQuota.DataFine = Date.MinValue Then
          pColl.AggiungiNuovo(pQuota)
        End If
      Next
      MNU_PonteQuoteUI_ImpostaMenuContestuale(mnuPonteQuoteUI, pColl)
    Else
      ' With no selected unit, every menu is set up with Nothing.
      MNU_ALLEGATI_ImpostaMenuContestuale(mnuAllegati, Nothing, Nothing)
      MNU_SCHEDALAVORO_ImpostaMenuContestuale(mnuSchedeLavoro, Nothing)
      MNU_PERTINENZE_ImpostaMenuContestuale(mnuPertinenze, Nothing, Nothing)

      MNU_PonteQuoteUI_ImpostaMenuContestuale(mnuPonteQuoteUI, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' Returns the detail object behind the first selected row, found by passing the ListViewItem to
  ''' MainController.TrovaCaller. It returns Nothing when no row is selected or when that item maps
  ''' to an object of another type.
  ''' </summary>
  Public Function GetDettaglio() As CUnitàImmobiliari_Dettaglio
    Dim pObj As Object

    If lvwElenco.SelectedItems.Count > 0 Then
      pObj = MainController.TrovaCaller(lvwElenco.SelectedItems(0))
      If TypeOf pObj Is CUnitàImmobiliari_Dettaglio Then
        Return CType(pObj, CUnitàImmobiliari_Dettaglio)
      End If
    End If

    Return Nothing
  End Function
  ''' <summary>
  ''' Updates only the panel title with the Dettagli count, without reloading. It does nothing while
  ''' loading is disabled.
  ''' </summary>
  Public Sub AggiornaPnlElenco()
    If mAbilitaCaricaLvwElenco Then
      pnlElenco.Titolo = mUnitàImmobiliari.Dettagli.Count & " unità immobiliari"
    End If
  End Sub

  Private Sub cmdNuovaUnità_Click(sender As Object, e As EventArgs) Handles cmdNuovaUnità.Click
    NuovaUI()
  End Sub

  ''' <summary>
  ''' Builds a new unit with default values and opens its editor. It does nothing when cmdNuovaUnità
  ''' is disabled; AggiornaStatoForm enables that button only when a condominium is set, so
  ''' pCondominio is not Nothing below. The defaults are the condominium Id, the TipiUI entry with
  ''' Valore "APP", the cadastral entry "F" and the dwelling entry "A" from the global catalogues.
  ''' </summary>
  Public Sub NuovaUI()
    Dim pUnità As CUnitàImmobiliare
    Dim pCatalogo As CCatalogo
    Dim pCondominio As CCondominio
    If cmdNuovaUnità.Enabled Then
      pUnità = New CUnitàImmobiliare
      pCatalogo = MainDB.TrovaCollezioneGlobale("TipiUI").TrovaIlPrimoDalValoreDelCampo("Valore", "APP")
      pCondominio = mUnitàImmobiliari.GetCondominio
      DefaultToField(pCondominio.Id, pUnità.getCampo("Id_Condominio"))
      ' The staircase is the one chosen in the combo. Failing that, it is the only staircase when
      ' the condominium has exactly one building that has exactly one staircase. Otherwise it is
      ' left unset for the user to fill in.
      If cmbScale.SelectedIndex <> -1 Then
        pUnità.LinkScala = MainController.TrovaCaller(cmbScale.SelectedItem)
      ElseIf pCondominio.Edifici.Count = 1 Then
        Dim pEdificio As CEdificio = pCondominio.Edifici(0)
        If pEdificio.Scale.Count = 1 Then
          pUnità.LinkScala = pEdificio.Scale(0)
        End If
      End If
      DefaultToField(pCatalogo.Id, pUnità.getCampo("Id_Tipo_UI"))
      DefaultToField(MainDB.TrovaCollezioneGlobale("TipologiaImmobileCatastale").TrovaIlPrimoDalValoreDelCampo("Valore", "F").Id, pUnità.getCampo("Id_Tipo_Catastale"))
      DefaultToField(MainDB.TrovaCollezioneGlobale("TipologiaImmobiliareAbitativa").TrovaIlPrimoDalValoreDelCampo("Valore", "A").Id, pUnità.getCampo("Id_Tipologia_Abitativa"))

      ' When the editor raises its refresh event, the list reloads so the new unit appears.
      pUnità.EventManager.OnRefreshEvent = AddressOf CaricaLvw
      pUnità.RichiamaModifica()
    End If
  End Sub

  ''' <summary>
  ''' Opens the editor for the unit behind a detail row. The refresh event is wired to CaricaLvw and
  ''' ForzaPersistenza is set first. A Nothing detail, meaning no row is selected, does nothing.
  ''' </summary>
  Public Sub VisualizzaUnità(ByRef pDettaglio As CUnitàImmobiliari_Dettaglio)
    Dim pUnità As CUnitàImmobiliare

    If Not pDettaglio Is Nothing Then
      pUnità = pDettaglio.LinkUI
      pUnità.EventManager.OnRefreshEvent = AddressOf CaricaLvw
      pUnità.ForzaPersistenza = True
      pUnità.RichiamaModifica()
    End If
  End Sub

  ''' <summary>
  ''' Deletes the unit of the currently selected row, and only when the delete button is enabled,
  ''' that is when a unit is selected. The list reloads only if Cancella returns True.
  ''' </summary>
  Public Sub EliminaUI(ByRef pDettaglio As CUnitàImmobiliari_Dettaglio)
    Dim pUnità As CUnitàImmobiliare
    Dim pCaller As CUnitàImmobiliari_Dettaglio

    If cmdEliminaUI.Enabled Then
      pCaller = GetDettaglio()
      If Assigned(pCaller) Then
        pUnità = pCaller.LinkUI
        pUnità.ForzaPersistenza = True
        If pUnità.Cancella() Then
          CaricaLvw()
        End If
      End If
    End If
  End Sub

  Private Sub cmdEliminaUI_Click(sender As Object, e As EventArgs) Handles cmdEliminaUI.Click
    EliminaUI(GetDettaglio)
  End Sub

  Private Sub lvwElenco_DoubleClick(sender As Object, e As EventArgs) Handles lvwElenco.DoubleClick
    VisualizzaUnità(GetDettaglio)
  End Sub

  ''' <summary>
  ''' Enter opens the selected unit and Delete removes it, the same as double-click and the delete
  ''' button.
  ''' </summary>
  Private Sub lvwElenco_KeyUp(sender As Object, e As KeyEventArgs) Handles lvwElenco.KeyUp
    If e.KeyCode = Keys.Enter Then
      VisualizzaUnità(GetDettaglio)
    ElseIf e.KeyCode = Keys.Delete Then
      EliminaUI(GetDettaglio)
    End If
  End Sub

  ''' <summary>
  ''' Any change of selection refreshes the buttons and the per-unit context menus.
  ''' </summary>
  Private Sub lvwElenco_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwElenco.SelectedIndexChanged
    AggiornaStatoForm()
  End Sub


  ''' <summary>
  ''' Picking a condominium only writes its code into txtCodCond. The TextChanged handler does the
  ''' actual filtering and loading.
  ''' </summary>
  Private Sub cmdCondominio_Click(sender As Object, e As EventArgs) Handles cmdCondominio.Click
    Dim pCondominio As CCondominio

    pCondominio = SelezionaCondominio(Me, cmdCondominio)

    If Not pCondominio Is Nothing Then
      txtCodCond.Text = pCondominio.Codice
    End If
  End Sub
  ''' <summary>
  ''' The single place where the condominium filter changes. Loading is turned off first, so the
  ''' staircase combo refill below, whose SelectedIndexChanged handler calls CaricaLvw, does not
  ''' reload early. The filter becomes the condominium with that code, an empty CCondominio when no
  ''' condominium matches, or nothing when the box is blank. Then the staircases are refilled, the
  ''' flag is restored and the list is loaded once.
  ''' </summary>
  Private Sub txtCodCond_TextChanged(sender As Object, e As EventArgs) Handles txtCodCond.TextChanged
    Dim pCondominio As CCondominio

    mAbilitaCaricaLvwElenco = False
    mUnitàImmobiliari.Condomini.Clear()
    If txtCodCond.Text <> "" Then
      pCondominio = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", txtCodCond.Text)
      If AssignedAndSet(pCondominio) Then
        mUnitàImmobiliari.Condomini.AggiungiNuovo(pCondominio)
      Else
        ' An unknown code still puts an entry in the filter, an empty condominium, unlike a blank
        ' box, which leaves the filter empty.
        mUnitàImmobiliari.Condomini.AggiungiNuovo(New CCondominio)
      End If
    End If
    cmdAnnullaCodCond.Enabled = txtCodCond.Text <> ""

    CaricaScaleInCombo()
    mAbilitaCaricaLvwElenco = True
    CaricaLvw()

    txtCodCond.Focus()
  End Sub

  ''' <summary>
  ''' Refills the staircase combo for the current condominium and clears the staircase filter. If
  ''' the refill leaves exactly one staircase and nothing selected, that staircase is selected, and
  ''' its change handler sets the filter and reloads. If a staircase was selected before and none is
  ''' selected now, the list is reloaded here, because the filter was just cleared.
  ''' </summary>
  Public Sub CaricaScaleInCombo()
    Dim pColl As CPerCollection
    Dim i As Integer

    mUnitàImmobiliari.Scale.Clear()
    cmdAnnullaScala.Enabled = False

    ' Index before the refill, used only to tell whether a previous selection has been lost.
    i = cmbScale.SelectedIndex
    pColl = GetScale()
    MainController.CaricaComboConColl(cmbScale, pColl)

    If cmbScale.Items.Count = 1 And cmbScale.SelectedIndex = -1 Then
      cmbScale.SelectedIndex = 0
    ElseIf cmbScale.SelectedIndex = -1 And i <> -1 Then
      CaricaLvw()
    End If
  End Sub
  ''' <summary>
  ''' Loads the staircases of the current condominium, sorted by building position and then by
  ''' staircase position. The first condition compares Edifici.Id with Scale.Id_Edificio, linking
  ''' each staircase to its building; the second restricts to the condominium Id.
  ''' </summary>
  Public Function GetScale() As CPerCollection
    Dim pIdCondominio As Integer
    Dim pColl As CPerCollection
    Dim pCondominio As CCondominio

    pColl = New CPerCollection(GetType(CScala))
    pCondominio = mUnitàImmobiliari.GetCondominio
    ' With no condominium, pIdCondominio keeps its default of 0, and that value is used in the
    ' filter.
    If Assigned(pCondominio) Then
      pIdCondominio = pCondominio.Id
    End If

    pColl.ListaCondizioni.AggiungiFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio", "", True, " AND ", "", "", Nothing, Nothing)
    pColl.ListaCondizioni.AggiungiFiltro("Edifici", "Id_Condominio", " = ", CStr(pIdCondominio), "", True, " AND ", "", "", Nothing, Nothing)

    pColl.ListaOrdinamenti.Add("Edifici.Posizione")
    pColl.ListaOrdinamenti.Add("Scale.Posizione")

    pColl.Carica(True, TipoCaricamentoFigli.Delegato)

    Return pColl
  End Function

  ''' <summary>
  ''' Clearing the text fires TextChanged, which empties the condominium filter and reloads.
  ''' </summary>
  Private Sub cmdAnnullaCodCond_Click(sender As Object, e As EventArgs) Handles cmdAnnullaCodCond.Click
    txtCodCond.Text = ""
  End Sub

  ''' <summary>
  ''' Lets the user choose units to print from mUnitàImmobiliari.UnitàImmobiliari. The choices are
  ''' grouped by the list's second group field and labelled by
  ''' Calc_CodiceEdificioCodiceScalaInternoNome. It returns True and stores the pick only when
  ''' something was chosen; a cancelled or empty pick keeps the previous one.
  ''' </summary>
  Public Function SelezionaUI() As Boolean
    Dim pListaSelezionati As CPerCollection

    pListaSelezionati = SelezionaGenericoDaCollection(Me, mUnitàImmobiliari.UnitàImmobiliari, mUltimeUISelezionate, _
                                                      eTipoSceltaCollection.UI_SelezionaPerStampa, _
                                                      Me.lvwElenco.ListaModelliGruppi(1).NomeCampo, _
                                                      "Calc_CodiceEdificioCodiceScalaInternoNome", GetType(CUnitàImmobiliare))

    If COLL_IsNotEmpty(pListaSelezionati) Then
      mUltimeUISelezionate = pListaSelezionati
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' The staircase filter holds at most one staircase: the selected one, or none when the combo is
  ''' cleared. The list then reloads, which does nothing while loading is disabled during a
  ''' condominium change.
  ''' </summary>
  Private Sub cmbScale_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbScale.SelectedIndexChanged
    cmdAnnullaScala.Enabled = cmbScale.SelectedIndex <> -1
    mUnitàImmobiliari.Scale.Clear()
    If cmbScale.SelectedIndex <> -1 Then
      mUnitàImmobiliari.Scale.AggiungiNuovo(MainController.TrovaCaller(cmbScale.SelectedItem))
    End If
    CaricaLvw()
  End Sub


  ''' <summary>
  ''' Clearing the combo selection fires SelectedIndexChanged, which empties the filter and reloads.
  ''' </summary>
  Private Sub cmdAnnullaScala_Click(sender As Object, e As EventArgs) Handles cmdAnnullaScala.Click
    cmbScale.SelectedIndex = -1
  End Sub

  ''' <summary>
  ''' Sets the person filter, or clears it when given Nothing. It shows the person's ragione sociale
  ''' followed by the Id in parentheses, enables the clear button only when a person is set, and
  ''' reloads the list.
  ''' </summary>
  Public Sub AssegnaNominativo(ByRef pNominativo As CAnagrafica)
    Dim pHaNominativo As Boolean

    mUnitàImmobiliari.Nominativi.Clear()

    pHaNominativo = AssignedAndSet(pNominativo)
    If pHaNominativo Then
      mUnitàImmobiliari.Nominativi.AggiungiNuovo(pNominativo)
      Me.lnkNominativo.Text = pNominativo.RagioneSociale & " (" & pNominativo.Id & ")"
    Else
      Me.lnkNominativo.Text = "Nessun nominativo..."
    End If

    cmdAnnullaNominativo.Enabled = pHaNominativo

    CaricaLvw()
  End Sub

  ''' <summary>
  ''' The person chooser is given the current condominium. A cancelled choice leaves the existing
  ''' person filter unchanged.
  ''' </summary>
  Private Sub cmdNominativo_Click(sender As Object, e As EventArgs) Handles cmdNominativo.Click
    Dim pNominativo As CAnagrafica
    pNominativo = SelezionaAnagrafica(Me, Me.cmdNominativo, mUnitàImmobiliari.GetCondominio, Nothing)
    If AssignedAndSet(pNominativo) Then
      AssegnaNominativo(pNominativo)
    End If
  End Sub

  ''' <summary>
  ''' The link opens the current person for editing, or opens the chooser when no person is set.
  ''' </summary>
  Private Sub lnkNominativo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkNominativo.LinkClicked
    Dim pNominativo As CAnagrafica

    pNominativo = mUnitàImmobiliari.GetNominativo()
    If AssignedAndSet(pNominativo) Then
      pNominativo.RichiamaModifica(Nothing, Nothing)
    Else
      Me.cmdNominativo.PerformClick()
    End If
  End Sub

  Private Sub cmdAnnullaNominativo_Click(sender As Object, e As EventArgs) Handles cmdAnnullaNominativo.Click
    AssegnaNominativo(Nothing)
  End Sub

  ''' <summary>
  ''' Opens the ordering window for the units of one staircase. When the combo holds a single
  ''' staircase, that staircase is used even if it is not selected; otherwise the selected one is
  ''' used, and if none is selected the user is warned.
  ''' </summary>
  Private Sub cmdOrdina_Click(sender As Object, e As EventArgs) Handles cmdOrdina.Click
    Dim pScala As CScala
    Dim pColl As CPerCollection

    If cmbScale.Items.Count = 1 Then
      pScala = MainController.TrovaCaller(cmbScale.Items(0))
    Else
      pScala = MainController.TrovaCaller(cmbScale.SelectedItem)
    End If
    If Not AssignedAndSet(pScala) Then
      MSMsgBox("Selezionare la scala in cui ordinare le unità immobiliari", , MsgBoxStyle.Exclamation)
      cmbScale.Focus()

    Else
      ' Loads every unit whose Id_Scala matches the chosen staircase, no matter what the list
      ' filters are.
      pColl = New CPerCollection(True, Me, MainDB)
      With pColl.ListaCondizioni
        .AggiungiFiltro("", "Id_Scala", " = ", CStr(pScala.Id), "", True, " AND ", "", "", Nothing, Nothing)
      End With
      pColl.CaricaElementi(GetType(CUnitàImmobiliare))

      Dim pFrmOrdinaOggetti As New frmOrdinaOggetti
      ' The selected unit is passed along and items are labelled by Calc_NomeInternoPiano. The
      ' list is reloaded afterwards; CaricaLvw sorts by position, so any new order shows up.
      pFrmOrdinaOggetti.Carica(Me, Me.cmdOrdina, pColl, GetUnitàSelezionata, "Calc_NomeInternoPiano", "", "")

      CaricaLvw()
    End If
  End Sub

  ''' <summary>
  ''' Returns the unit linked to the selected detail row, or Nothing when no row is selected.
  ''' </summary>
  Public Function GetUnitàSelezionata() As CUnitàImmobiliare
    Dim pDettaglio As CUnitàImmobiliari_Dettaglio

    pDettaglio = GetDettaglio()
    If Not pDettaglio Is Nothing Then
      Return pDettaglio.LinkUI
    End If
    Return Nothing
  End Function

  Private Sub chkUnitàAttive_CheckedChanged(sender As Object, e As EventArgs) Handles chkUnitàAttive.CheckedChanged
  End Sub

  ''' <summary>
  ''' Clicking reloads the list so the new checkbox state takes part in the load. The CheckedChanged
  ''' handler above is empty.
  ''' </summary>
  Private Sub chkUnitàAttive_Click(sender As Object, e As EventArgs) Handles chkUnitàAttive.Click
    CaricaLvw()
  End Sub

  ''' <summary>
  ''' Grouping mode: grouping by unit and its appurtenances when that option is checked, otherwise
  ''' grouping by staircase.
  ''' </summary>
  Private Function GetTipoOrdinamento() As eTipoOrdinamento
    If optGruppoPerUnitàPertinenze.Checked Then
      Return eTipoOrdinamento.eTO_UI
    Else
      Return eTipoOrdinamento.eTO_Scala
    End If
  End Function

  ''' <summary>
  ''' Sets the field names of the list view's two group levels from the grouping mode, then reloads.
  ''' The bulk commands build their group captions from these same two fields, so those captions
  ''' follow the mode chosen here.
  ''' </summary>
  Public Sub ImpostaGruppiLvwElenco()
    Dim pTipoOrdinamento As eTipoOrdinamento

    pTipoOrdinamento = GetTipoOrdinamento()
    If pTipoOrdinamento = eTipoOrdinamento.eTO_UI Then
      Me.lvwElenco.ListaModelliGruppi(0).NomeCampo = "Calc_GruppoEdificioScalaPerPertinenze"
      Me.lvwElenco.ListaModelliGruppi(1).NomeCampo = "Calc_GruppoUIPertinenze"
    Else
      Me.lvwElenco.ListaModelliGruppi(0).NomeCampo = "Calc_NomeCondominioEdificio"
      Me.lvwElenco.ListaModelliGruppi(1).NomeCampo = "Calc_Scala_Attivo"
    End If
    CaricaLvw()
  End Sub

  ''' <summary>
  ''' Load only fetches the shared object and sets the cursor. The flag stays False, so nothing is
  ''' loaded until Shown.
  ''' </summary>
  Private Sub frmUnitàImmobiliari_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    mAbilitaCaricaLvwElenco = False

    mUnitàImmobiliari = MainController.TrovaCaller(Me)

    lvwElenco.Cursor = GetCursoreMouseMenuContestuale()

  End Sub

  Private Sub chkStoricoNominativi_CheckedChanged(sender As Object, e As EventArgs) Handles chkStoricoNominativi.CheckedChanged
  End Sub

  Private Sub chkStoricoNominativi_Click(sender As Object, e As EventArgs) Handles chkStoricoNominativi.Click
    CaricaLvw()
  End Sub

  ''' <summary>
  ''' Shows the contacts of every person on an open quota of the selected unit, one line each: " - "
  ''' followed by the name and the non-empty contact values joined by ", ". When a person has no
  ''' such value, " (nessun recapito)" is shown instead. Quotas are reloaded first, and no box
  ''' appears when there are no open quotas.
  ''' </summary>
  Private Sub mnuRecapiti_Click(sender As Object, e As EventArgs)
    Dim pUI As CUnitàImmobiliare
    Dim pMsg As String
    Dim pTestoRecapito As String
    Dim pPonteQuotaUI As CPonteQuotaUI
    Dim pRecapito As CRecapito

    pUI = Me.GetUnitàSelezionata()
    If AssignedAndSet(pUI) Then
      pMsg = ""
      pUI.QuotePonte.Carica(True, TipoCaricamentoFigli.Delegato)
      For Each pPonteQuotaUI In pUI.QuotePonte
        If pPonteQuotaUI.DataFine = Date.MinValue Then
          pTestoRecapito = ""
          For Each pRecapito In Recapiti_GetPerTipo(pPonteQuotaUI.LinkAnagrafica.Recapiti, "")
            If pRecapito.ValoreVoce <> "" Then
              pTestoRecapito = Txt_ConcatenaStringa(pTestoRecapito, pRecapito.ValoreVoce, ", ")
            End If
          Next

          If pTestoRecapito = "" Then pTestoRecapito = " (nessun recapito)"
          pMsg = Txt_ConcatenaStringa(pMsg, " - " & pPonteQuotaUI.LinkAnagrafica.RagioneSociale & " " & pTestoRecapito, vbCrLf)
        End If
      Next
      If pMsg <> "" Then
        MSMsgBox(pMsg, , MsgBoxStyle.Information)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Printing starts only after the user picks units, and the wait cursor is shown while STAMPA_UI
  ''' runs.
  ''' </summary>
  Private Sub cmdStampa2_Click(sender As Object, e As EventArgs) Handles cmdStampa2.Click
    If SelezionaUI() Then
      Me.Cursor = Cursors.WaitCursor
      STAMPA_UI(mUltimeUISelezionate, mUnitàImmobiliari.GetCondominio)
      Me.Cursor = Cursors.Default
    End If
  End Sub

  ''' <summary>
  ''' Copies the selected unit after the user confirms. The button is enabled only when a unit is
  ''' selected, so pUIOrig is set. The condominium's unit list is reloaded before cloning, the clone
  ''' is filled by Clona and saved with Persisti, and the list reloads only when the save returns
  ''' OK.
  ''' </summary>
  Private Sub cmdDuplica_Click(sender As Object, e As EventArgs) Handles cmdDuplica.Click
    Dim pUIOrig As CUnitàImmobiliare
    Dim pUIClone As CUnitàImmobiliare
    Dim pSottoTitolo As String
    Dim pListaMessaggi As New List(Of CMessaggio)
    Dim pRis As RisultatoPersistenza

    pUIOrig = GetUnitàSelezionata()
    ' pSottoTitolo is filled through the argument with the building, staircase and interior code,
    ' and is used as the label in the question.
    pUIOrig.CalcolaCodiceEdificioCodiceScalaInterno(pSottoTitolo)
    If MSMsgBox("Si desidera creare una copia dell'unità " & ChrW(34) & pSottoTitolo & " - " & pUIOrig.Nome & ChrW(34) & "?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
      pUIOrig.LinkScala.LinkEdificio.LinkCondominio.UnitàImmobiliari(True).Ricarica(Me)

      pUIClone = New CUnitàImmobiliare
      pUIOrig.Clona(False, pUIClone, "", False, False, False, pListaMessaggi)

      If Not pUIClone Is Nothing Then
        pRis = pUIClone.Persisti(True, True, False)
        If pRis = RisultatoPersistenza.OK Then
          CaricaLvw()
        End If
      End If
    End If
  End Sub

  Private Sub optGruppoScala_CheckedChanged(sender As Object, e As EventArgs) Handles optGruppoScala.CheckedChanged
  End Sub

  Private Sub optGruppoPerUnitàPertinenze_CheckedChanged(sender As Object, e As EventArgs) Handles optGruppoPerUnitàPertinenze.CheckedChanged
  End Sub

  ''' <summary>
  ''' Changes the dwelling type of many units at once. Every unit in the shared collection becomes a
  ''' choice labelled "type - Int. X - name", grouped by the two list group fields plus the unit
  ''' type. After the pick, the user chooses between the catalogue entries with Valore "A" and "B",
  ''' offered as combo items keyed by Valore.
  ''' </summary>
  Private Sub mnuModificaAbitativa_Click(sender As Object, e As EventArgs) Handles mnuModificaAbitativa.Click
    Dim pCollSel As CPerCollection
    Dim pCollDaSselez As New CPerCollection(GetType(CScelta))
    Dim pScelta As CScelta
    Dim pUnità As CUnitàImmobiliare
    Dim pTipoAbitativo As CCatalogo
    Dim pListaMessaggi As List(Of CMessaggio)
    Dim pTestoTipoAbit As String
    Dim pErrore As Boolean
    Dim pImage As Image
    Dim pCounterModificati As Integer

    For Each pUnità In mUnitàImmobiliari.UnitàImmobiliari
      pScelta = pCollDaSselez.AggiungiNuovo
      pTestoTipoAbit = ""
      If AssignedAndSet(pUnità.LinkTipoAbitativo) Then
        pTestoTipoAbit = pUnità.LinkTipoAbitativo.Descrizione
      End If
      pScelta.Testo = Txt_ConcatenaStringa(pScelta.Testo, pTestoTipoAbit, " - ")
      pScelta.Testo = Txt_ConcatenaStringa(pScelta.Testo, "Int. " & pUnità.GetStringaInterno, " - ")
      pScelta.Testo = Txt_ConcatenaStringa(pScelta.Testo, pUnità.Nome, " - ")
      pScelta.Gruppo = pUnità.getCampo(Me.lvwElenco.ListaModelliGruppi(0).NomeCampo).asString & " - " & pUnità.getCampo(Me.lvwElenco.ListaModelliGruppi(1).NomeCampo).asString & " - " & pUnità.LinkTipoUI.Descrizione
      pScelta.LinkOggetto = pUnità
    Next
    pCollDaSselez.StatoDiRicerca = True
    pCollDaSselez.MultiSelezione = True
    pCollDaSselez.NomeDescrittivo = "TipoAbitativo"
    pCollSel = pCollDaSselez.SceglineMolti(Me, Nothing, frmMain, Nothing, Me, Me)

    If Assigned(pCollSel) Then
      Dim pLista As New List(Of CCmbItem)
      Dim pCmbItem As CCmbItem
      ' Only the two entries "A" and "B" are offered. The chosen key is looked up again below to
      ' get the catalogue object to assign.
      pTipoAbitativo = mainDB.TrovaCollezioneGlobale("TipologiaImmobiliareAbitativa").TrovaIlPrimoDalValoreDelCampo("Valore", "A")
      pCmbItem = New CCmbItem(pTipoAbitativo.Descrizione, pTipoAbitativo.Valore)
      pLista.Add(pCmbItem)
      pTipoAbitativo = mainDB.TrovaCollezioneGlobale("TipologiaImmobiliareAbitativa").TrovaIlPrimoDalValoreDelCampo("Valore", "B")
      pCmbItem = New CCmbItem(pTipoAbitativo.Descrizione, pTipoAbitativo.Valore)
      pLista.Add(pCmbItem)
      Dim frmChiedi As New frmChiediConCombo


      pCmbItem = frmChiedi.Mostra("Modifica tipo abitativo", "", "Selezionare la tipologia da assegnare", pLista, , True, , , 0)

      pListaMessaggi = New List(Of CMessaggio)
      Dim pMsg As CMessaggio

      Dim pHeader As String = "Risultato operazione"
      If Not pCmbItem Is Nothing Then
        pTipoAbitativo = mainDB.TrovaCollezioneGlobale("TipologiaImmobiliareAbitativa").TrovaIlPrimoDalValoreDelCampo("Valore", pCmbItem.Chiave)
        For Each pScelta In pCollSel

          pUnità = pScelta.LinkOggetto

          pErrore = False
          ' Choosing "A" requires PuòEssereAbitativa; any other choice requires
          ' PuòEssereNonAbitativa. A refused unit adds two messages, an error line with its label
          ' and then the reason, and is skipped without being saved.
          If pTipoAbitativo.Valore = "A" Then
            If pUnità.PuòEssereAbitativa = False Then
              pImage = My.Resources.Lvw_Errore16
              pMsg = New CMessaggio(pImage, pScelta.Testo, pHeader)
              pListaMessaggi.Add(pMsg)
              pImage = Nothing
              pMsg = New CMessaggio(pImage, " - questa unità non può essere impostata come ""Abitativa""", pHeader)
              pListaMessaggi.Add(pMsg)
              pErrore = True
            End If
          Else
            If pUnità.PuòEssereNonAbitativa = False Then
              pImage = My.Resources.Lvw_Errore16
              pMsg = New CMessaggio(pImage, pScelta.Testo, pHeader)
              pListaMessaggi.Add(pMsg)
              pImage = Nothing
              pMsg = New CMessaggio(pImage, " - questa unità non può essere impostata come ""NON abitativa""", pHeader)
              pListaMessaggi.Add(pMsg)
              pErrore = True
            End If
          End If

          If pErrore = False Then
            pUnità.LinkTipoAbitativo = pTipoAbitativo
            ' Only units whose state changed are saved. A unit that already had the chosen type
            ' stays psNoModificato and is neither saved nor counted. The first failed save stops
            ' the loop, so the remaining picked units are left untouched.
            If pUnità.State <> PerState.psNoModificato Then
              pUnità.ForzaPersistenza = True
              If pUnità.Persisti(False, True, True) = RisultatoPersistenza.OK Then
                pCounterModificati += 1
              Else
                pImage = My.Resources.Lvw_Errore16
                pMsg = New CMessaggio(pImage, pScelta.Testo, pHeader)
                pListaMessaggi.Add(pMsg)
                Exit For
              End If
            End If
          End If
        Next
        ' One success line with the count is added. For example, 3 saved units give "3 unità
        ' aggiornate correttamente" through Txt_SingolarePlurale.
        If pCounterModificati > 0 Then
          pImage = My.Resources.Lvw_Ok16
          pMsg = New CMessaggio(pImage, Txt_SingolarePlurale(pCounterModificati, "unità aggiornata", "unità aggiornate", , True) & " correttamente", pHeader)
          pListaMessaggi.Add(pMsg)
        End If
        ' The summary window appears whenever any message exists, including when there are only
        ' successes.
        If pListaMessaggi.Count > 0 Then
          Dim pFrmMsg As New frmMessaggio
          pFrmMsg.Carica(eTipoFrmMessaggio.Errore, pListaMessaggi, "RIEPILOGO", , "Modifica tipologia abitativa")
        End If
        CaricaLvw()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Links each chosen appurtenance to the main unit proposed by SuggerisciUIPrincipale. Only units
  ''' for which PuòEsserePertinenza is True are offered. After confirmation each one is processed in
  ''' turn. With a proposal, the unit is assigned and saved if its state changed (OK or error icon),
  ''' or reported as "già associata" if the assignment left it unchanged. Without a proposal, a
  ''' warning is logged.
  ''' </summary>
  Private Sub cmdAssociaPertinenze_Click(sender As Object, e As EventArgs) Handles cmdAssociaPertinenze.Click
    Dim pStrOrd As String
    Dim pCollSel As CPerCollection
    Dim pCollDaSselez As New CPerCollection(GetType(CScelta))
    Dim pScelta As CScelta
    Dim pUnità As CUnitàImmobiliare
    Dim pUnitàPrinc As CUnitàImmobiliare
    Dim pListaMessaggi As List(Of CMessaggio)
    Dim pMsg As CMessaggio
    Dim pMsgHead As String
    Dim pImage As Image
    Dim pProgresso As CProgressoOperazione
    Dim pPos As Integer

    For Each pUnità In mUnitàImmobiliari.UnitàImmobiliari
      If pUnità.PuòEsserePertinenza Then
        pScelta = pCollDaSselez.AggiungiNuovo
        pUnità.CalcolaCodiceEdificioCodiceScala(pStrOrd)
        pScelta.Gruppo = pStrOrd & " - " & pUnità.LinkTipoUI.Descrizione
        pScelta.Testo = Txt_ConcatenaStringa(pUnità.GetStringaInterno, pUnità.Nome, " - ")
        pScelta.LinkOggetto = pUnità
      End If
    Next

    pCollDaSselez.StatoDiRicerca = True
    pCollDaSselez.MultiSelezione = True
    pCollDaSselez.NomeDescrittivo = "SelezionaAutomaticamenteUIPrincipale"
    pCollDaSselez.TipoScelta = eTipoSceltaCollection.UI_AssociaPertinenze
    pCollSel = pCollDaSselez.SceglineMolti(Me, Me.cmdAssociaPertinenze, frmMain, Nothing, Me, Me)

    If Assigned(pCollSel) Then

      If MSMsgBox("Il programma associerà automaticamente ad ogni pertinenza l'unità principale corrispondente selezionando questa unità tra quelle" & _
                  " con almeno un proprietario o nudo proprietario in comune con la pertinenza, cercando prima all'interno della scala, successivamente nell'edificio e per ultimo nell'interno condominio." & _
                  vbCrLf & vbCrLf & _
                  "L'operazione non può essere annullata, si desidera procedere con l'operazione?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then

        Dim pTipoAbitativo As CCatalogo

        pTipoAbitativo = mainDB.TrovaCollezioneGlobale("TipologiaImmobiliareAbitativa").TrovaIlPrimoDalValoreDelCampo("Valore", "B")
        pListaMessaggi = New List(Of CMessaggio)
        pStrOrd = ""

        pProgresso = Nothing
        pPos = 0
        ' A progress window is shown only for more than 100 picks. For example, with 150 picks it
        ' runs from 0 to 150 and advances by one per unit, showing that unit's code.
        If pCollSel.Count > 100 Then
          pProgresso = New CProgressoOperazione
          pProgresso.Inizializza(True, 0, pCollSel.Count, 3)
        End If

        For Each pScelta In pCollSel

          pUnità = pScelta.LinkOggetto
          pUnitàPrinc = pUnità.SuggerisciUIPrincipale()

          ' pStrOrd is recomputed for each unit, so both the progress text and the messages carry
          ' that unit's own code.
          pUnità.CalcolaCodiceEdificioCodiceScalaInterno(pStrOrd)
          If Not pProgresso Is Nothing Then
            pPos += 1
            pProgresso.Aggiorna(pPos, "PERTINENZE", pStrOrd)
          End If

          If AssignedAndSet(pUnitàPrinc) Then
            pUnità.ForzaPersistenza = True
            pUnità.LinkUIPrincipale = pUnitàPrinc

            ' The message header is the main unit's condominium, building and staircase text, so
            ' each message shows where the linked main unit is.
            pUnitàPrinc.CalcolaCondominioEdificioScala(pMsgHead)
            ' An unchanged state after the assignment means the appurtenance already pointed to
            ' that main unit.
            If pUnità.State <> PerState.psNoModificato Then
              If pUnità.Persisti(True, True, False) = RisultatoPersistenza.OK Then
                pImage = My.Resources.Lvw_Ok16
                pMsg = New CMessaggio(pImage, pStrOrd, pMsgHead)
              Else
                pImage = My.Resources.Lvw_Errore16
                pMsg = New CMessaggio(pImage, pStrOrd, pMsgHead)
              End If
              pMsg.Oggetto = pUnità
              LOG_AggiungiMessaggio(pListaMessaggi, pMsg)
            Else
              pImage = My.Resources.Lvw_OkParziale16
              pMsg = New CMessaggio(pImage, pStrOrd & ": già associata", pMsgHead)
              LOG_AggiungiMessaggio(pListaMessaggi, pMsg)
            End If

          Else
            pImage = My.Resources.Lvw_Warning16
            pMsg = New CMessaggio(pImage, pStrOrd & ": impossibile determinare l'unità principale", pMsgHead)
            pMsg.Oggetto = pUnità
            LOG_AggiungiMessaggio(pListaMessaggi, pMsg)
          End If
        Next

        If Not pProgresso Is Nothing Then pProgresso.Termina()


        If pListaMessaggi.Count > 0 Then
          Dim pFrmMsg As New frmMessaggio
          pFrmMsg.Carica(eTipoFrmMessaggio.Errore, pListaMessaggi, "ASSOCIAZIONE AUTOMATICA UNITA' PRINCIPALI", , "Risultato dell'operazione")
        End If

        CaricaLvw()
      End If
    End If
  End Sub


  ''' <summary>
  ''' Changes the unit type of many units, following the same pattern as the dwelling-type command.
  ''' The combo lists the whole TipiUI catalogue and returns the chosen CCatalogo; a cancel returns
  ''' Nothing and changes nothing.
  ''' </summary>
  Private Sub MnuModificaTipoUI_Click(sender As Object, e As EventArgs) Handles mnuModificaTipoUI.Click
    Dim pCollSel As CPerCollection
    Dim pCollDaSselez As New CPerCollection(GetType(CScelta))
    Dim pScelta As CScelta
    Dim pUnità As CUnitàImmobiliare
    Dim pCatalogo As CCatalogo
    Dim pListaMessaggi As List(Of CMessaggio)
    Dim pImage As Image
    Dim pCounterModificati As Integer

    For Each pUnità In mUnitàImmobiliari.UnitàImmobiliari
      pScelta = pCollDaSselez.AggiungiNuovo
      pScelta.Testo = pUnità.LinkTipoUI.Descrizione
      pScelta.Testo = Txt_ConcatenaStringa(pScelta.Testo, "Int. " & pUnità.GetStringaInterno, " - ")
      pScelta.Testo = Txt_ConcatenaStringa(pScelta.Testo, pUnità.Nome, " - ")
      pScelta.Gruppo = pUnità.getCampo(Me.lvwElenco.ListaModelliGruppi(0).NomeCampo).asString & " - " & pUnità.getCampo(Me.lvwElenco.ListaModelliGruppi(1).NomeCampo).asString & " - " & pUnità.LinkTipoUI.Descrizione
      pScelta.LinkOggetto = pUnità
    Next
    pCollDaSselez.StatoDiRicerca = True
    pCollDaSselez.MultiSelezione = True
    pCollDaSselez.TipoScelta = eTipoSceltaCollection.UI_SelezionaPerCambioTipo
    pCollSel = pCollDaSselez.SceglineMolti(Me, Nothing, frmMain, Nothing, Me, Me)

    If Assigned(pCollSel) Then
      Dim frmChiedi As New frmChiediConCombo

      pCatalogo = frmChiedi.Mostra("Modifica tipo unità immobiliare", "", "Selezionare il tipo da assegnare", MainDB.TrovaCollezioneGlobale("TipiUI"))
      pListaMessaggi = New List(Of CMessaggio)
      Dim pMsg As CMessaggio

      Dim pHeader As String = "Risultato operazione"
      If Not pCatalogo Is Nothing Then
        For Each pScelta In pCollSel

          pUnità = pScelta.LinkOggetto

          pUnità.LinkTipoUI = pCatalogo
          ' As with the dwelling type, unchanged units are skipped and the first failed save ends
          ' the loop.
          If pUnità.State <> PerState.psNoModificato Then
            pUnità.ForzaPersistenza = True
            If pUnità.Persisti(False, True, True) = RisultatoPersistenza.OK Then
              pCounterModificati += 1
            Else
              pImage = My.Resources.Lvw_Errore16
              pMsg = New CMessaggio(pImage, pScelta.Testo, pHeader)
              pListaMessaggi.Add(pMsg)
              Exit For
            End If
          End If
        Next
        If pCounterModificati > 0 Then
          pImage = My.Resources.Lvw_Ok16
          pMsg = New CMessaggio(pImage, Txt_SingolarePlurale(pCounterModificati, "unità aggiornata", "unità aggiornate", , True) & " correttamente", pHeader)
          pListaMessaggi.Add(pMsg)
        End If
        If pListaMessaggi.Count > 0 Then
          Dim pFrmMsg As New frmMessaggio
          pFrmMsg.Carica(eTipoFrmMessaggio.Errore, pListaMessaggi, "RIEPILOGO", , "Modifica tipo unità immobiliare")
        End If
        CaricaLvw()
      End If
    End If
  End Sub

  Private Sub MnuAnnullaIncludiInComunicazioni_Click(sender As Object, e As EventArgs) Handles mnuAnnullaIncludiInComunicazioni.Click
    UI_AnnullaIncludiInComunicazioni(Me, mUnitàImmobiliari.GetCondominio)
  End Sub

  ''' <summary>
  ''' Returns the unit's open quotas for one role, that is quotas whose Id_Tipo_Ruolo equals the
  ''' role Id, whose DataFine is Date.MinValue and whose Percentuale is not 0. Quotas already at 0
  ''' are left out, so after zeroing only the remaining holders share the role's 100.
  ''' </summary>
  Private Function GetPonteQuoteUIPerAzzeramentoBilancio(ByRef pUI As CUnitàImmobiliare, ByRef pRuolo As CCatalogo) As CPerCollection
    Dim pColl As CPerCollection
    Dim pColl2 As CPerCollection
    Dim pQuotaUI As CPonteQuotaUI

    pColl = New CPerCollection(GetType(CPonteQuotaUI))

    pColl2 = pUI.QuotePonte.TrovaDalValoreDelCampo("Id_Tipo_Ruolo", pRuolo.Id)
    For Each pQuotaUI In pColl2
      If pQuotaUI.DataFine = Date.MinValue AndAlso _
         pQuotaUI.Percentuale <> 0 Then
        pColl.AggiungiNuovo(pQuotaUI)
      End If
    Next

    Return pColl
  End Function

  ''' <summary>
  ''' Sets the budget percentage of chosen people to 0 and spreads the freed share over the other
  ''' holders of the same role. The user first picks condominiums, with the current one offered. For
  ''' every unit and role that has more than one non-zero open quota, those quotas are listed as
  ''' choices. Each affected unit is then rebalanced to 100 per role, checked with VerificaRuolo and
  ''' saved, and the new values are copied to the quotas of each active LinkEsercizio.
  ''' </summary>
  Private Sub MnuAzzeraPercentualiBilancio_Click(sender As Object, e As EventArgs) Handles mnuAzzeraPercentualiBilancio.Click
    Dim pCondominio As CCondominio
    Dim pColCond As CPerCollection

    Dim pRuoli As CPerCollection
    Dim pRuolo As CCatalogo
    Dim pQuotaUI As CPonteQuotaUI
    Dim pUnità As CUnitàImmobiliare
    Dim pColQuote As CPerCollection
    Dim pQuota As CQuotaPersona
    Dim pColAAzzerare As CPerCollection
    Dim pScelta As CScelta

    Dim pColl As CPerCollection
    Dim pCounterModificati As Double = 0
    Dim pListaMsg As List(Of CMessaggio)
    Dim pMsg As CMessaggio
    Dim pImage As Image
    Dim pStrOrd As String
    Dim pStr As String
    Dim pTotPerc As Decimal
    Dim pDelta As Decimal
    Dim pFlagSalvaUI As Boolean

    pColl = Nothing
    ' With no current condominium, pColCond stays unset and is passed as such.
    If AssignedAndSet(mUnitàImmobiliari.GetCondominio) Then
      pColCond = New CPerCollection(GetType(CCondominio))
      pColCond.AggiungiNuovo(mUnitàImmobiliari.GetCondominio)
    End If
    pColl = SelezionaCondomini(Me, Nothing, True, False, pColCond, Nothing, Nothing, eTipoSceltaCollection.NonDefinito)

    If COLL_IsNotEmpty(pColl) Then

      pRuoli = MainDB.TrovaCollezioneGlobale("TipiRuoli")

      Dim pColDaSelez As New CPerCollection(GetType(CPonteQuotaUI))
      Dim pColQuoteUIPerAzzeramentoBilancioMultipli As New CPerCollection(GetType(CPonteQuotaUI))
      Dim pCollDaSselez As New CPerCollection(GetType(CScelta))

      For Each pCondominio In pColl
        ' The units are reloaded before reading their quotas, so the choices reflect stored data
        ' rather than earlier in-memory edits.
        pCondominio.UnitàImmobiliari(True).Ricarica()
        For Each pUnità In pCondominio.UnitàImmobiliari(True)
          For Each pRuolo In pRuoli

            pColQuote = GetPonteQuoteUIPerAzzeramentoBilancio(pUnità, pRuolo)

            ' Only roles held by two or more non-zero quotas are offered, which matches the
            ' message shown when nothing qualifies.
            If pColQuote.Count > 1 Then
              For Each pQuotaUI In pColQuote
                pScelta = pCollDaSselez.AggiungiNuovo
                pQuotaUI.LinkUI.CalcolaEdificioScalaInterno(pStrOrd)
                pScelta.Gruppo = pUnità.LinkScala.LinkEdificio.LinkCondominio.Nome & " - " & pStrOrd
                pScelta.Testo = pQuotaUI.LinkAnagrafica.RagioneSociale
                pScelta.LinkOggetto = pQuotaUI
              Next
            End If
          Next
        Next
      Next

      pCollDaSselez.StatoDiRicerca = True
      pCollDaSselez.MultiSelezione = True
      pCollDaSselez.TipoScelta = eTipoSceltaCollection.UI_AssegnareZeroAPercentualeBilancio

      If pCollDaSselez.Count = 0 Then
        MSMsgBox("Nei condomini selezionati non esistono unità immobiliari con più nominativi all'interno dello stesso ruolo" _
                 , Nothing, MsgBoxStyle.Exclamation)
      Else
        MSMsgBox("Selezionare i nominativi ai quali assegnare 0 come percentuale di bilancio", , MsgBoxStyle.Information)
        pColAAzzerare = pCollDaSselez.SceglineMolti(Me, Nothing, Nothing, Nothing, Me, Me)
        If Assigned(pColAAzzerare) Then
          pColDaSelez = New CPerCollection(GetType(CUnitàImmobiliare))
          For Each pScelta In pColAAzzerare
            pQuotaUI = pScelta.LinkOggetto
            pQuotaUI.Percentuale = 0
            pColQuoteUIPerAzzeramentoBilancioMultipli.AggiungiNuovo(pQuotaUI)
            ' Each unit is listed once, even when several of its quotas were set to 0.
            If Not pColDaSelez.Contains(pQuotaUI.LinkUI) Then
              pColDaSelez.AggiungiNuovo(pQuotaUI.LinkUI)
            End If
          Next

          pListaMsg = New List(Of CMessaggio)
          For Each pUnità In pColDaSelez
            pFlagSalvaUI = False
            pUnità.CalcolaCodiceEdificioCodiceScalaInterno(pStrOrd)
            pStr = pUnità.LinkScala.LinkEdificio.LinkCondominio.Nome & " - " & pStrOrd


            For Each pRuolo In pRuoli
              pColQuote = GetPonteQuoteUIPerAzzeramentoBilancio(pUnità, pRuolo)
              pTotPerc = 0D
              For Each pQuotaUI In pColQuote
                pTotPerc += pQuotaUI.Percentuale
              Next

              ' Each quota grows in proportion to its share of the remaining total. Example: 50,
              ' 30 and 20 with 20 zeroed leave a total of 80 and a delta of 20, so 50 + 50/80*20 =
              ' 62.5 and 30 + 30/80*20 = 37.5. A single remaining quota is simply set to 100.
              If pTotPerc <> 100D Then
                pDelta = 100D - pTotPerc
                If pColQuote.Count = 1 Then
                  pQuotaUI = pColQuote(0)
                  pQuotaUI.Percentuale = 100
                Else
                  For Each pQuotaUI In pColQuote
                    pQuotaUI.Percentuale = FormattaNumero(pQuotaUI.Percentuale + (pQuotaUI.Percentuale / pTotPerc * pDelta), 2)
                    ' With two quotas, rounding can leave 49.99 and 50.01, so both are snapped to
                    ' 50. Example: 33.34, 33.33 and 33.33 with the last one zeroed give about
                    ' 50.0075 and 49.9925, which at two decimals are 50.01 and 49.99 and become 50
                    ' each.
                    If pColQuote.Count = 2 AndAlso _
                       (pQuotaUI.Percentuale = 49.99 Or pQuotaUI.Percentuale = 50.01) Then
                      pQuotaUI.Percentuale = 50
                    End If
                  Next
                  ' If VerificaRuolo rejects the rebalanced role, pFlagSalvaUI marks the unit for
                  ' reload and its remaining roles are skipped, so the unit is not saved.
                  If pUnità.VerificaRuolo(pRuolo, pColQuote, Nothing, True, pListaMsg, pStr & " - " & pRuolo.Descrizione & vbCrLf) = False Then
                    pFlagSalvaUI = True
                    Exit For
                  End If
                End If
              End If
            Next
            ' The unit is saved only if every role passed and something actually changed.
            If Not pFlagSalvaUI AndAlso _
               pUnità.State <> PerState.psNoModificato Then
              If pUnità.Persisti(True, True, False) <> RisultatoPersistenza.OK Then
                pFlagSalvaUI = True
              Else
                pCounterModificati += 1
                ' After a successful save, each open quota's percentage is copied to its per-year
                ' quotas whose LinkEsercizio is Attivo, and each changed one is saved.
                For Each pQuotaUI In pUnità.QuotePonte
                  If pQuotaUI.DataFine = Date.MinValue Then
                    For Each pQuota In pQuotaUI.GetQuote
                      If pQuota.LinkEsercizio.Attivo Then
                        pQuota.Percentuale = pQuotaUI.Percentuale
                        If pQuota.State <> PerState.psNoModificato Then
                          pQuota.Persisti(True, True, False)
                        End If
                      End If
                    Next
                  End If
                Next

                pImage = My.Resources.Lvw_Ok16
                pMsg = New CMessaggio(pImage, "OK: " & pStr & vbCrLf, pUnità.LinkScala.LinkEdificio.LinkCondominio.Nome)
                pListaMsg.Add(pMsg)
              End If
            End If

            ' A unit that failed the check or the save is reloaded, so its values are read again
            ' from storage.
            If pFlagSalvaUI Then
              pUnità.Ricarica()
            End If
          Next

          ' The count line is put first, or is the only line when there are no other messages, so
          ' the summary always appears.
          pImage = My.Resources.Lvw_Info16
          pMsg = New CMessaggio(pImage, "Modificate " & pCounterModificati & " unità immobiliari" & vbCrLf)
          If pListaMsg.Count > 0 Then
            pListaMsg.Insert(0, pMsg)
          Else
            pListaMsg.Add(pMsg)
          End If

          If pListaMsg.Count > 0 Then
            Dim pFrmMsg As New frmMessaggio
            pFrmMsg.Carica(eTipoFrmMessaggio.Informazione, pListaMsg, "AZZERAMENTO PERCENTUALI BILANCIO", "Risultato operazione", "Dettagli del messaggio")
          End If

        End If
      End If
    End If
  End Sub


  ''' <summary>
  ''' Toggles between one "Nome" column and two columns, "Proprietari" and "Inquilini", placed at
  ''' the same display position. The width is split 60/40 one way and summed the other way; for
  ''' example, a 300-pixel column becomes 180 and 120. Each branch acts only if its source column
  ''' exists, so a second call in the same state changes nothing. Both branches reload so the new
  ''' columns get filled.
  ''' </summary>
  Public Sub AggiornaColonne()
    Dim pColonna As System.Windows.Forms.ColumnHeader
    Dim pColonnaNuova As System.Windows.Forms.ColumnHeader
    Dim pWidth As Integer
    Dim pPosizioneColonna As Integer

    If chkMostraColonneNominativi.Checked Then
      pColonna = lvwElenco.TrovaColonnaDaTag("Nome")
      If Not pColonna Is Nothing Then
        pWidth = pColonna.Width
        pPosizioneColonna = pColonna.DisplayIndex
        lvwElenco.SuspendLayout()
        lvwElenco.Columns.Remove(pColonna)
        pColonnaNuova = New ColumnHeader
        pColonnaNuova.Name = "colProprietari"
        pColonnaNuova.Tag = "Calc_Proprietari"
        pColonnaNuova.Text = "Proprietari"
        pColonnaNuova.Width = CInt(pWidth * 0.6)
        pColonnaNuova.DisplayIndex = pPosizioneColonna
        lvwElenco.Columns.Insert(pPosizioneColonna, pColonnaNuova)
        pColonnaNuova = New ColumnHeader
        pColonnaNuova.Name = "colInquilini"
        pColonnaNuova.Tag = "Calc_Inquilini"
        pColonnaNuova.Text = "Inquilini"
        pColonnaNuova.Width = CInt(pWidth * 0.4)
        pColonnaNuova.DisplayIndex = pPosizioneColonna + 1
        lvwElenco.Columns.Insert(pPosizioneColonna + 1, pColonnaNuova)
        lvwElenco.ResumeLayout()
        CaricaLvw()
      End If
    Else
      pColonna = lvwElenco.TrovaColonnaDaTag("Calc_Proprietari")
      If Not pColonna Is Nothing Then
        lvwElenco.SuspendLayout()
        pWidth = pColonna.Width
        pPosizioneColonna = pColonna.DisplayIndex
        lvwElenco.Columns.Remove(pColonna)
        ' When the Proprietari column exists, the Inquilini column is expected alongside it, since
        ' both are inserted together above.
        pColonna = lvwElenco.TrovaColonnaDaTag("Calc_Inquilini")
        pWidth += pColonna.Width
        lvwElenco.Columns.Remove(pColonna)
        pColonna = New ColumnHeader
        pColonna.Tag = "Nome"
        pColonna.Text = "Unità immobiliare"
        pColonna.Width = pWidth
        pColonna.DisplayIndex = pPosizioneColonna
        lvwElenco.Columns.Insert(pPosizioneColonna, pColonna)
        lvwElenco.ResumeLayout()
        CaricaLvw()
      End If
    End If
  End Sub

  Private Sub chkMostraColonneNominativi_Click(sender As Object, e As EventArgs) Handles chkMostraColonneNominativi.Click
    If chkMostraColonneNominativi.Checked Then
      ' If the licence check refuses the feature, the box is unchecked again before the columns
      ' are updated, so the single-column layout stays.
      If MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale.PuòUsareQuestaFunzione(2020, True, "VISUALIZZAZIONE NOMINATIVI IN UI") = False Then
        chkMostraColonneNominativi.Checked = False
      End If
    End If
    AggiornaColonne()
  End Sub

  Private Sub ChkMostraColonneNominativi_CheckedChanged(sender As Object, e As EventArgs) Handles chkMostraColonneNominativi.CheckedChanged

  End Sub

  ''' <summary>
  ''' Columns and state are set up first, then loading is enabled. A default condominium is applied
  ''' through txtCodCond, whose TextChanged does the loading; otherwise the list is loaded directly.
  ''' </summary>
  Private Sub frmUnitàImmobiliari_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
    AggiornaColonne()
    AggiornaStatoForm()
    mAbilitaCaricaLvwElenco = True
    If AssignedAndSet(gCondominioDefault) Then
      txtCodCond.Text = gCondominioDefault.Codice
    Else
      CaricaLvw()
    End If
    txtCodCond.Focus()
  End Sub

  ''' <summary>
  ''' Both grouping options run the same routine, which reads whichever option is now checked.
  ''' </summary>
  Private Sub optGruppoScala_Click(sender As Object, e As EventArgs) Handles optGruppoScala.Click
    ImpostaGruppiLvwElenco()
  End Sub

  Private Sub optGruppoPerUnitàPertinenze_Click(sender As Object, e As EventArgs) Handles optGruppoPerUnitàPertinenze.Click
    ImpostaGruppiLvwElenco()
  End Sub

  ''' <summary>
  ''' Moves many units to one staircase, chosen from GetScale, which lists only the current
  ''' condominium's staircases. Each choice label gets "(abit. SI)" when the dwelling type's Valore
  ''' is "a" in any case, and "(abit. NO)" for any other set type. Saving follows the same rules as
  ''' the other bulk commands.
  ''' </summary>
  Private Sub mnuCambiaEdificioScala_Click(sender As Object, e As EventArgs) Handles mnuCambiaEdificioScala.Click
    Dim pCollSel As CPerCollection
    Dim pCollDaSselez As New CPerCollection(GetType(CScelta))
    Dim pScelta As CScelta
    Dim pUnità As CUnitàImmobiliare
    Dim pScala As CScala
    Dim pListaMessaggi As List(Of CMessaggio)
    Dim pImage As Image
    Dim pCounterModificati As Integer

    For Each pUnità In mUnitàImmobiliari.UnitàImmobiliari
      pScelta = pCollDaSselez.AggiungiNuovo
      pScelta.Testo = pUnità.LinkTipoUI.Descrizione
      pScelta.Testo = Txt_ConcatenaStringa(pScelta.Testo, "Int. " & pUnità.GetStringaInterno, " - ")
      If AssignedAndSet(pUnità.LinkTipoAbitativo) Then
        pScelta.Testo = Txt_ConcatenaStringa(pScelta.Testo, "(abit. " & IIf(pUnità.LinkTipoAbitativo.Valore.ToLower = "a", "SI", "NO") & ")", " ")
      End If
      pScelta.Testo = Txt_ConcatenaStringa(pScelta.Testo, pUnità.Nome, " - ")
      pScelta.Gruppo = pUnità.getCampo(Me.lvwElenco.ListaModelliGruppi(0).NomeCampo).asString & " - " & pUnità.getCampo(Me.lvwElenco.ListaModelliGruppi(1).NomeCampo).asString
      pScelta.LinkOggetto = pUnità
    Next
    pCollDaSselez.StatoDiRicerca = True
    pCollDaSselez.MultiSelezione = True
    pCollDaSselez.TipoScelta = eTipoSceltaCollection.UI_SelezionaPerCambioScala
    pCollSel = pCollDaSselez.SceglineMolti(Me, Nothing, frmMain, Nothing, Me, Me)

    If Assigned(pCollSel) Then
      Dim frmChiedi As New frmChiediConCombo
      Dim pTitolo As String = "Modifica scala unità immobiliare"

      pScala = frmChiedi.Mostra(pTitolo, "", "Selezionare la scala da assegnare", GetScale)
      pListaMessaggi = New List(Of CMessaggio)
      Dim pMsg As CMessaggio

      Dim pHeader As String = "Risultato operazione"
      If Not pScala Is Nothing Then
        For Each pScelta In pCollSel

          pUnità = pScelta.LinkOggetto

          pUnità.LinkScala = pScala
          ' After the new staircase is assigned, the staircase link field's ScegliDaCollection is
          ' set to Nothing before the unit's state is checked and saved.
          CType(pUnità.getCampo("id_scala"), CPerLinkField).ScegliDaCollection = Nothing
          ' Units already on the chosen staircase stay unchanged and are skipped. The first failed
          ' save stops the loop.
          If pUnità.State <> PerState.psNoModificato Then
            pUnità.ForzaPersistenza = True
            If pUnità.Persisti(False, True, True) = RisultatoPersistenza.OK Then
              pCounterModificati += 1
            Else
              pImage = My.Resources.Lvw_Errore16
              pMsg = New CMessaggio(pImage, pScelta.Testo, pHeader)
              pListaMessaggi.Add(pMsg)
              Exit For
            End If
          End If
        Next
        If pCounterModificati > 0 Then
          pImage = My.Resources.Lvw_Ok16
          pMsg = New CMessaggio(pImage, Txt_SingolarePlurale(pCounterModificati, "unità aggiornata", "unità aggiornate", , True) & " correttamente", pHeader)
          pListaMessaggi.Add(pMsg)
        End If
        If pListaMessaggi.Count > 0 Then
          Dim pFrmMsg As New frmMessaggio
          pFrmMsg.Carica(eTipoFrmMessaggio.Errore, pListaMessaggi, "RIEPILOGO", , pTitolo)
        End If
        CaricaLvw()
      End If
    End If
  End Sub

End Class
