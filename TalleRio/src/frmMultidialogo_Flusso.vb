' Shows the recipients of one dispatch flow in three list views, one each for postal mail, e-mail
' and SMS, plus a list of payment slips, and switches which of four docked panels is shown. Load
' takes the flow object from the controller and sets visibility, icons and the list layout. Shown
' marks the form ready, refreshes the lists and picks the panel to show. Each RefreshLvw* rebuilds
' its collection from the flow for one send type, binds it to its list view and marks bad rows in
' red. RefreshLvw runs all three refreshes, syncs the flow-type combo with the flow data, and
' switches panel only when every recipient belongs to one channel. GetDettaglio and GetBPP resolve
' the object behind the selected row for the detail and slip editors.
Partial Public Class frmMultidialogo_Flusso
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlSalvaChiudi As MSControls.MsPanel
    Friend WithEvents MsTopPanel As MSControls.MSTopPanel
    Friend WithEvents MsBottomPanel As MSControls.MSBottomPanel
    Friend WithEvents pnlDati As MSControls.MsPanel
    Friend WithEvents pnlFlussoPosta As MSControls.MsPanel
    Friend WithEvents optPosta_RaggruppaPerDocumento As MSControls.MsRadioButton
    Friend WithEvents optPosta_RaggruppaPerNominativo As MSControls.MsRadioButton
    Friend WithEvents lblEsercizio As MSControls.MSLinkLabel
    Friend WithEvents txtSendCode As MSControls.MSTextBox
    Friend WithEvents cmdSitoMultidialogo As MSControls.MSButton
    Friend WithEvents pnlFlusso As MSControls.MsPanel
    Friend WithEvents lvwDettagliEmail As MSControls.MSListView
    Friend WithEvents colNome_Email As System.Windows.Forms.ColumnHeader
    Friend WithEvents lvwDettagliPosta As MSControls.MSListView
    Friend WithEvents colNome_Posta As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdFlussoPosta As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdFlussoEmail As System.Windows.Forms.ToolStripButton
    Friend WithEvents pnlFlussoEmail As MSControls.MsPanel
    Friend WithEvents optEmail_RaggruppaPerDocumento As MSControls.MsRadioButton
    Friend WithEvents optEmail_RaggruppaPerNominativo As MSControls.MsRadioButton
    Friend WithEvents cmdFlussoSMS As System.Windows.Forms.ToolStripButton
    Friend WithEvents pnlFlussoSMS As MSControls.MsPanel
    Friend WithEvents lvwDettagliSMS As MSControls.MSListView
    Friend WithEvents colTelefono As System.Windows.Forms.ColumnHeader
    Friend WithEvents txtTestoSMS As MSControls.MSTextBox
    Friend WithEvents lblNumeroCaratteriSMS As System.Windows.Forms.Label
    Friend WithEvents txtTestoEmail As MSControls.MSTextBox
    Friend WithEvents cmbTipoFlusso As MSControls.MSComboBox
    Friend WithEvents cmdDatiValidi As MSControls.MSButton
    Friend WithEvents cmdRispostaAPI As MSControls.MSButton
    Friend WithEvents cmdAggiungiDocumentiCAFGECO As MSControls.MSButton
    Friend WithEvents cmdOrdinaPDFCAFGECO As MSControls.MSButton
    Friend WithEvents cmdTest As MSControls.MSButton
    Friend WithEvents cmdFlussoBPP As System.Windows.Forms.ToolStripButton
    Friend WithEvents pnlFlussoBPP As MSControls.MsPanel
    Friend WithEvents lvwBPP As MSControls.MSListView
    Friend WithEvents cmdDatiBozza As MSControls.MSButton
    Friend WithEvents cmdFixNomePerFileCAF As MSControls.MSButton
    Friend WithEvents cmdAggiungiDestinatariDaBPP As MSControls.MSButton

    ''' <summary>
    ''' The flow being edited, set in Load from TrovaCaller(Me); almost every method reads it, so
    ''' none of them can run before Load.
    ''' </summary>
    Private mFlusso As CMultidialogo_Flusso
    ''' <summary>
    ''' Replaced by a new collection on each RefreshLvwPosta; the e-mail and SMS fields below follow
    ''' the same rule for their own lists.
    ''' </summary>
    Private mCollDettagliPosta As CPerCollection
    Private mCollDettagliEmail As CPerCollection
    Private mCollDettagliSMS As CPerCollection
    ''' <summary>
    ''' Decides which list view GetDettaglio reads the selection from; a panel value with no branch
    ''' there returns Nothing.
    ''' </summary>
    Private mPannelloAttivo As ePannello
    ''' <summary>
    ''' Copied from mInvio when a send completes, so it holds only the response of the latest
    ''' completed send.
    ''' </summary>
    Private mUltimaRispostaAPI As String
    Private mInvio As CMD_Invio
    ''' <summary>
    ''' Set to True only in Shown.
    ''' </summary>
    Private mFormPronto As Boolean

    Private Sub frmMultidialogo_Flusso_Load(sender As System.Object, e As System.EventArgs)
        ' All four channel panels get the same parent and fill it, so they overlap;
        ' VisualizzaPannello decides which one is seen.
        pnlFlussoPosta.Parent = MsBottomPanel
        pnlFlussoPosta.Dock = DockStyle.Fill
        pnlFlussoEmail.Parent = MsBottomPanel
        pnlFlussoEmail.Dock = DockStyle.Fill
        pnlFlussoSMS.Parent = MsBottomPanel
        pnlFlussoSMS.Dock = DockStyle.Fill
        pnlFlussoBPP.Parent = MsBottomPanel
        pnlFlussoBPP.Dock = DockStyle.Fill

        MainController().DB_EsistonoTransazioniInSospeso(Nothing)
        ' Must come before every later step, since the checks below read properties of mFlusso.
        mFlusso = MainController.TrovaCaller(Me)

        With MainInstaller.AnagraficaStudio
            ' In debug this button is always visible; otherwise it appears only for the studio
            ' checks listed, which are joined with Or, so each check is evaluated.
            cmdAggiungiDocumentiCAFGECO.Visible = MainController.IsDebugging() _
                                                        Or .IsDalmeza() Or .IsEvletec() Or .IsRenlenix() Or .IsBririlinSAS() Or .IsTelnevo()
            cmdOrdinaPDFCAFGECO.Visible = MainController.IsDebugging()
            cmdFixNomePerFileCAF.Visible = MainController.IsDebugging OrElse .IsArchivioCAF()
        End With

        'Vado a preparare le liste dei dettagli perché non preveda i gruppi
        ImpostaGruppiLvwDettagli(ePannello.FlussoEmail, False)
        ' False only sets the group field and column header; the lists are filled later, when
        ' Shown runs RefreshLvw. The SMS call changes nothing, because that panel has no grouping
        ' branch.
        ImpostaGruppiLvwDettagli(ePannello.FlussoPosta, False)
        ImpostaGruppiLvwDettagli(ePannello.FlussoSMS, False)

        cmdDatiValidi.Visible = MainController.IsDebugging()
        cmdRispostaAPI.Visible = MainController.IsDebugging()
        cmdAggiungiDestinatariDaBPP.Visible = MainController.IsDebugging()

        lvwDettagliPosta.Cursor = GetCursoreMouseMenuContestuale()
        lvwDettagliEmail.Cursor = GetCursoreMouseMenuContestuale()
        lvwDettagliSMS.Cursor = GetCursoreMouseMenuContestuale()
        txtSendCode.Cursor = GetCursoreMouseMenuContestuale()

        ' The e-mail text cannot be edited while the flow is linked to a text template.
        txtTestoEmail.ReadOnly = AssignedAndSet(mFlusso.LinkModelloTestoEmail)

        'trovo l'icona legata al canale (Multidialogo che sostituisce MultiCerta/EmailCerta)
        Me.Icon = BitmapToIcon(MainPostalizzazione().GetIcona16())

        Me.MsTopPanel.Logo = MainPostalizzazione().GetIcona48()
        Me.pnlFlusso.Logo = MainPostalizzazione().GetIcona32()
        Me.pnlSalvaChiudi.Logo = MainPostalizzazione().GetIcona32()
        Me.pnlDati.Logo = MainPostalizzazione().GetIcona32()
        cmdSitoMultidialogo.Image = MainPostalizzazione().GetIcona16()

        ' While custom texts are in use, the flow type cannot be changed from the combo.
        cmbTipoFlusso.Enabled = Not mFlusso.TestiPersonalizzatiInUso()

        cmdTest.Visible = MainController.IsDebugging()
        cmdDatiBozza.Visible = MainController.IsDebugging()

        'Se sono alla creazione, non ho passato nessuna licenza... quindi se Multidialogo è possibile e disponibile, lo imposto di default. Questo per farlo partire proprio "Di Default". Cosa ancor peggio...
        'Non potendo fare un Prendi Default all'interno della chiamata della frmMultidialogo_ScegliCanaleDaFornitore, non saprò mai quale canale avrà scelto l'utente quindi non so che ConfiguraFornitoreServizio avrà lanciato. Per cui non potrò mai prendere da lì il default, quindi glielo lancio qui...
        If AssignedAndSet(mFlusso.LinkLicenza) AndAlso mFlusso.LinkLicenza.LinkFornitoreServizio Is MainPostalizzazione().GetCatalogoFornitoreServizioMD() AndAlso mFlusso.Id = 0 AndAlso Not mFlusso.IsMulticerta() Then
            ' Runs only for a new flow (Id 0) whose licence points at the same catalogue provider
            ' object and that is not yet multicerta; an existing flow keeps its stored setting.
            mFlusso.SetMulticerta(mFlusso.LinkLicenza.GetMD_MultinvioDefault())
        End If
    End Sub

    ''' <summary>
    ''' Maps the checked radio button of the posta or e-mail panel to a grouping mode. SMS, and a
    ''' panel with neither option checked, fall through to eTO_Nessuno.
    ''' </summary>
    Private Function GetTipoOrdinamento(pPannello As ePannello) As eTipoOrdinamento
        Select Case pPannello
            Case ePannello.FlussoPosta
                If optPosta_RaggruppaPerDocumento.Checked Then
                    Return eTipoOrdinamento.eTO_Documento
                ElseIf optPosta_RaggruppaPerNominativo.Checked Then
                    Return eTipoOrdinamento.eTO_Nominativo
                End If
            Case ePannello.FlussoEmail
                If optEmail_RaggruppaPerDocumento.Checked Then
                    Return eTipoOrdinamento.eTO_Documento
                ElseIf optEmail_RaggruppaPerNominativo.Checked Then
                    Return eTipoOrdinamento.eTO_Nominativo
                End If
            Case ePannello.FlussoSMS
                'nulla
            Case Else
                If MainController().IsDebugging Then Stop
        End Select

        Return eTipoOrdinamento.eTO_Nessuno
    End Function

    ''' <summary>
    ''' Clears the address and the certified flag on every recipient, then refreshes the lists once
    ''' after the loop rather than once per recipient.
    ''' </summary>
    Public Sub ResettaRecapitoMulticerta(pDestinatari As CPerCollection, pChiamaAggiornaStatoForm As Boolean)
        For Each vDestinatario As CMultidialogo_Destinatario In pDestinatari
            vDestinatario.SetRecapitoMulticerta("")
            vDestinatario.SetRecapitoMulticertaIsCertificato(False)
        Next

        RefreshLvw(pChiamaAggiornaStatoForm)
    End Sub

    ''' <summary>
    ''' Swaps the group key and the first column for the posta and e-mail lists. Grouping by name
    ''' puts the document path in the column, and grouping by document puts the name there. With
    ''' eTO_Nessuno neither branch runs, so the previous settings stay. Example:
    ''' optEmail_RaggruppaPerNominativo checked groups rows by company name, and the column reads
    ''' "Documento".
    ''' </summary>
    Private Sub ImpostaGruppiLvwDettagli(pPannello As ePannello, Optional pDoRefreshLvw As Boolean = True)
        Dim vTipoOrdinamento As eTipoOrdinamento
        vTipoOrdinamento = GetTipoOrdinamento(pPannello)

        Select Case pPannello
            Case ePannello.FlussoPosta
                If vTipoOrdinamento = eTipoOrdinamento.eTO_Nominativo Then
                    lvwDettagliPosta.ListaModelliGruppi(0).NomeCampo = "Calc_RagioneSocialeInviareAConNumeroDocumenti"
                    colNome_Posta.Text = "Documento"
                    colNome_Posta.Tag = "Calc_PercorsoDocumentoConControlloPath"
                ElseIf vTipoOrdinamento = eTipoOrdinamento.eTO_Documento Then
                    lvwDettagliPosta.ListaModelliGruppi(0).NomeCampo = "Calc_DocumentoConNumeroDestinatariConControlloPath"
                    colNome_Posta.Text = "Nominativo"
                    colNome_Posta.Tag = "Calc_RagioneSocialeConMulticerta"
                End If
                If pDoRefreshLvw Then RefreshLvwPosta(True)
            Case ePannello.FlussoEmail
                If vTipoOrdinamento = eTipoOrdinamento.eTO_Nominativo Then
                    lvwDettagliEmail.ListaModelliGruppi(0).NomeCampo = "Calc_RagioneSocialeInviareAConNumeroDocumenti"
                    colNome_Email.Text = "Documento"
                    colNome_Email.Tag = "Calc_PercorsoDocumentoConControlloPath"
                ElseIf vTipoOrdinamento = eTipoOrdinamento.eTO_Documento Then
                    lvwDettagliEmail.ListaModelliGruppi(0).NomeCampo = "Calc_DocumentoConNumeroDestinatariConControlloPath"
                    colNome_Email.Text = "Nominativo"
                    colNome_Email.Tag = "Calc_RagioneSocialeConMulticerta"
                End If
                If pDoRefreshLvw Then RefreshLvwEmail(True)
            Case ePannello.FlussoSMS
                'Nulla
            Case Else
                If MainController().IsDebugging Then Stop
        End Select
    End Sub

    Public Sub AssegnaCmbTipoFlussoDaDatiFlusso(pAggiornaStatoForm As Boolean) 'CHIAMATO ANCHE DA CMULTI NOTIFICA
        ' With no recipients, only the combo's enabled state is updated and the selection is left
        ' as it is.
        If mFlusso.GetDestinatari(Nothing).Count = 0 Then
            cmbTipoFlusso.Enabled = Not mFlusso.TestiPersonalizzatiInUso()
            GoTo AggiornaStato
        End If

        Dim vCall As CCatalogo
        ' The catalogue entry currently selected in the combo.
        vCall = MainController.TrovaCaller(cmbTipoFlusso.SelectedItem)
        Dim vCatalogoTipoInvio As CCatalogo
        vCatalogoTipoInvio = mFlusso.GetTipoInvioDaDatiFlusso()

        ' When the flow data yields no send type, the combo's own entry is used, so the Id
        ' comparisons below match and nothing is reselected.
        If Not AssignedAndSet(vCatalogoTipoInvio) Then
            'Se non sto ricaricando il flusso da db, allora...
            vCatalogoTipoInvio = vCall
        End If

        ' A "multisend" flow forces the combo to its entry and locks it, whatever the custom-text
        ' state.
        If vCatalogoTipoInvio.Valore = "multisend" Then
            If vCall.Id <> vCatalogoTipoInvio.Id Then
                MainController().SelezionaIdInCombo(vCatalogoTipoInvio.Id, cmbTipoFlusso)
            End If

            cmbTipoFlusso.Enabled = False
        Else
            cmbTipoFlusso.Enabled = Not mFlusso.TestiPersonalizzatiInUso()

            ' A combo already on "multisend" is not moved. Example: combo on multisend with data
            ' of another type leaves the selection, but the combo becomes enabled unless custom
            ' texts are in use.
            If vCall.Valore <> "multisend" AndAlso vCall.Id <> vCatalogoTipoInvio.Id Then
                MainController().SelezionaIdInCombo(vCatalogoTipoInvio.Id, cmbTipoFlusso)
            End If
        End If

' Both the empty-flow path and the sync path end here; the form state is refreshed only on
' request.
AggiornaStato:
        If pAggiornaStatoForm Then AggiornaStatoForm()
    End Sub


    ''' <summary>
    ''' Refreshes all three lists with False, so toolbar and form state are not recomputed three
    ''' times. It then syncs the combo, also with False, and updates the state once at the end.
    ''' </summary>
    Sub RefreshLvw(Optional pAggiornaStatoForm As Boolean = True)
        Dim vNumeroDestinatariMD As Integer
        Dim vNumeroDestinatariEmail As Integer
        Dim vNumeroDestinatariSMS As Integer

        RefreshLvwPosta(False)
        RefreshLvwEmail(False)
        RefreshLvwSMS(False)

        Dim vTipoInvio As CCatalogo
        Dim vCall As CCatalogo
        vCall = MainController.TrovaCaller(cmbTipoFlusso.SelectedItem)
        vTipoInvio = mFlusso.GetTipoInvioDaDatiFlusso()
        AssegnaCmbTipoFlussoDaDatiFlusso(False)

        vNumeroDestinatariMD = lvwDettagliPosta.Items.Count
        vNumeroDestinatariEmail = lvwDettagliEmail.Items.Count
        vNumeroDestinatariSMS = lvwDettagliSMS.Items.Count
        Dim vTotale As Integer
        vTotale = vNumeroDestinatariMD + vNumeroDestinatariEmail + vNumeroDestinatariSMS
        ' A panel is forced only when one channel holds every row. Example: 3 posta, 0 e-mail and
        ' 0 SMS gives a total of 3, so the postal panel is shown. With 2 posta and 1 e-mail no
        ' branch matches, and the current panel stays.
        If vNumeroDestinatariMD > 0 AndAlso vNumeroDestinatariMD = vTotale Then
            ' The state refresh is handed to VisualizzaPannello here, and Exit Sub skips the call
            ' at the end, so it runs only once.
            VisualizzaPannello(ePannello.FlussoPosta, pAggiornaStatoForm)
            Exit Sub
        ElseIf vNumeroDestinatariEmail > 0 AndAlso vNumeroDestinatariEmail = vTotale Then
            VisualizzaPannello(ePannello.FlussoEmail, pAggiornaStatoForm)
            Exit Sub
        ElseIf vNumeroDestinatariSMS > 0 AndAlso vNumeroDestinatariSMS = vTotale Then
            VisualizzaPannello(ePannello.FlussoSMS, pAggiornaStatoForm)
            Exit Sub
        End If

        If pAggiornaStatoForm Then AggiornaStatoForm()
    End Sub

    ''' <summary>
    ''' Rebuilds the postal rows from the flow, filtered on the posta send type. It then binds them
    ''' and marks rows whose file is not found.
    ''' </summary>
    Public Sub RefreshLvwPosta(pAggiornaStatoControlli As Boolean)
        mCollDettagliPosta = mFlusso.GetVirtualOggettiDestinatari(MainPostalizzazione().GetCatalogoTipoInvio(eMD_TipoInvio.Posta))
        MainController().AssegnaControlliChiamante(mCollDettagliPosta, lvwDettagliPosta, Me)
        EvidenziaFileNonEsistenti(lvwDettagliPosta)
        If pAggiornaStatoControlli Then
            AggiornaStatoToolbar()
            AggiornaStatoForm()
        End If
    End Sub

    ''' <summary>
    ''' Only redraws the slip list through the controller; no collection is rebuilt here.
    ''' </summary>
    Sub RefreshLvwBPP()
        MainController.RefreshControl(lvwBPP, False)
    End Sub

    Public Sub RefreshLvwEmail(Optional pAggiornaStatoControlli As Boolean = True)
        mCollDettagliEmail = mFlusso.GetVirtualOggettiDestinatari(MainPostalizzazione().GetCatalogoTipoInvio(eMD_TipoInvio.Email))
        MainController().AssegnaControlliChiamante(mCollDettagliEmail, lvwDettagliEmail, Me)
        EvidenziaFileNonEsistenti(lvwDettagliEmail)
        ' E-mail rows get both checks: a missing file and an invalid address.
        EvidenziaEmailNonValide()
        If pAggiornaStatoControlli Then
            AggiornaStatoToolbar()
            AggiornaStatoForm()
        End If
    End Sub


    Public Sub RefreshLvwSMS(pAggiornaStatoControlli As Boolean)
        mCollDettagliSMS = mFlusso.GetVirtualOggettiDestinatari(MainPostalizzazione().GetCatalogoTipoInvio(eMD_TipoInvio.Sms))
        MainController().AssegnaControlliChiamante(mCollDettagliSMS, lvwDettagliSMS, Me)
        EvidenziaCellulariNonValidi()
        If pAggiornaStatoControlli Then
            AggiornaStatoToolbar()
            AggiornaStatoForm()
        End If
    End Sub

    ''' <summary>
    ''' Colours red each row whose phone cell is empty or starts with "*"; no branch here sets a row
    ''' back to another colour.
    ''' </summary>
    Public Sub EvidenziaCellulariNonValidi()
        lvwDettagliSMS.BeginUpdate()
        For Each vItem As ListViewItem In lvwDettagliSMS.Items
            Dim vCellulare As String
            vCellulare = vItem.SubItems.Item(colTelefono.Index).Text
            If vCellulare = "" OrElse vCellulare.StartsWith("*") Then
                vItem.ForeColor = Color.Red
            End If
        Next
        lvwDettagliSMS.EndUpdate()
    End Sub

    Public Sub EvidenziaEmailNonValide()
        lvwDettagliEmail.BeginUpdate()
        For Each vItem As ListViewItem In lvwDettagliEmail.Items
            Dim vEmail As String
            vEmail = vItem.SubItems.Item(colInviareA_Email.Index).Text
            If vEmail = "" OrElse vEmail.StartsWith("*") Then
                vItem.ForeColor = Color.Red
            End If
        Next
        lvwDettagliEmail.EndUpdate()
    End Sub

    ''' <summary>
    ''' Returns the object behind the first selected row of the active panel's list. It returns
    ''' Nothing when nothing is selected, when the slip panel is active, or when the object is not a
    ''' CMD_Destinatario.
    ''' </summary>
    Function GetDettaglio() As CMD_Destinatario
        Dim vCall As Object = Nothing
        If mPannelloAttivo = ePannello.FlussoPosta Then
            If lvwDettagliPosta.SelectedItems.Count > 0 Then
                vCall = MainController.TrovaCaller(lvwDettagliPosta.SelectedItems(0))
            End If
        ElseIf mPannelloAttivo = ePannello.FlussoEmail Then
            If lvwDettagliEmail.SelectedItems.Count > 0 Then
                vCall = MainController.TrovaCaller(lvwDettagliEmail.SelectedItems(0))
            End If
        ElseIf mPannelloAttivo = ePannello.FlussoSMS Then
            If lvwDettagliSMS.SelectedItems.Count > 0 Then
                vCall = MainController.TrovaCaller(lvwDettagliSMS.SelectedItems(0))
            End If

        ElseIf mPannelloAttivo = ePannello.FlussoBPP Then
            'Vado avanti e lascio che FlussoBPPSelezionato restituisca Nothing

        ElseIf MainController().IsDebugging Then
            Stop

        End If

        Return If(TypeOf (vCall) Is CMD_Destinatario, vCall, Nothing)
    End Function

    ''' <summary>
    ''' Same lookup for the slip list, which is read whatever panel is active.
    ''' </summary>
    Function GetBPP() As CMultidialogo_BPP
        If lvwBPP.SelectedItems.Count > 0 Then
            Dim vCall As Object = MainController.TrovaCaller(lvwBPP.SelectedItems(0))
            If TypeOf (vCall) Is CMultidialogo_BPP Then
                Return vCall
            End If
        End If

        Return Nothing
    End Function

    Public Sub AggiornaLblEsercizio()
        ' Without a linked financial year, the label shows a fixed text saying the studio is
        ' charged.
        If AssignedAndSet(mFlusso.LinkEsercizio) Then
            lblEsercizio.Text = mFlusso.LinkEsercizio.NomeEsteso
        Else
            lblEsercizio.Text = "Il flusso sarà addebitato allo studio..."
        End If
    End Sub

    ''' <summary>
    ''' Opens the document editor for the selected recipient's objects; with no selection it does
    ''' nothing.
    ''' </summary>
    Public Sub VisualizzaDettaglio()
        Dim vCall As CMD_Destinatario
        vCall = GetDettaglio()

        If Assigned(vCall) Then
            With vCall
                VisualizzaDestinatariDocumenti(.LinkOggettiDestinatari)
            End With
        End If
    End Sub

    Public Sub VisualizzaBPP()
        ' Slips are edited only while the flow reports itself modifiable. The toolbar is refreshed
        ' after the modal editor closes, because the slip count in its caption may have changed.
        If mFlusso.IsModificabile(True) Then
            Dim vCall As CMultidialogo_BPP
            vCall = GetBPP()

            If vCall IsNot Nothing Then
                'Devo lavorare sull'oggetto già nel modulo di invio
                vCall.EventManager.OnRefreshEvent = AddressOf gf
                vCall.RichiamaModificaModale(Nothing, Nothing)
            End If

            AggiornaStatoToolbar()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the lists only when the flow reports a change, and returns that same result to the
    ''' caller.
    ''' </summary>
    Function VisualizzaDestinatariDocumenti(ByRef pDestinatariDocumenti As CMultidialogo_OggettiDestinatari) As Boolean
        If mFlusso.VisualizzaDestinatariDocumenti(pDestinatariDocumenti) Then
            RefreshLvw(True)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Re-enables the form after a send, refreshes the controls from the flow, saves the control
    ''' state and keeps the last API response. It reads mInvio, so mInvio must be set before this
    ''' runs.
    ''' </summary>
    Public Sub DoInvioCompletato()
        Me.Enabled = True 'In modo da poter interagire
        mFlusso.RefreshControls(Me)
        GestisciParametri(eGestioneParametri.Salva)     'Salvo lo stato dei controlli che compongono il form
        mUltimaRispostaAPI = mInvio.UltimaRispostaAPI
    End Sub

    Private Sub frmMultidialogo_Flusso_Shown(sender As System.Object, e As System.EventArgs)
        ' Set before the refresh calls below, so code that runs from them already sees the form as
        ' ready.
        mFormPronto = True
        Me.AggiornaTitoloForm()

        ' False defers the state refresh to the VisualizzaPannello call below, which always passes
        ' True.
        RefreshLvw(False)
        AggiornaLblNumeroCaratteriSMS()

        ' Shows the first channel with rows, in the order posta, e-mail, SMS. If all are empty, it
        ' falls back to posta.
        If lvwDettagliPosta.Items.Count > 0 Then
            VisualizzaPannello(ePannello.FlussoPosta, True)
        ElseIf lvwDettagliEmail.Items.Count > 0 Then
            VisualizzaPannello(ePannello.FlussoEmail, True)
        ElseIf lvwDettagliSMS.Items.Count > 0 Then
            VisualizzaPannello(ePannello.FlussoSMS, True)
        Else
            VisualizzaPannello(ePannello.FlussoPosta, True)
        End If
    End Sub

    Public Sub AggiornaLblNumeroCaratteriSMS()
        ' Shows only the raw character count and the per-SMS limit; the number of messages is not
        ' worked out here.
        lblNumeroCaratteriSMS.Text = txtTestoSMS.Text.Length & " caratteri (ogni " & MainPostalizzazione().GetMaxLengthTestoSMS() & " caratteri viene spedito un sms)"
    End Sub

    ''' <summary>
    ''' Keeps the character label in step with each edit of the message text.
    ''' </summary>
    Private Sub txtMessaggio_TextChanged(sender As System.Object, e As System.EventArgs)
        AggiornaLblNumeroCaratteriSMS()
    End Sub

    ''' <summary>
    ''' Writes recipient counts into the toolbar captions, one per send type, taken from
    ''' GetAnagraficheInviareA with an undefined object type. The slip caption uses the flow's BPP
    ''' count directly. Example: 4 e-mail recipients gives "Flusso E-mail (4 destinatari)".
    ''' </summary>
    Sub AggiornaStatoToolbar()
        Dim vTastoACCaption As String
        Dim vDestinatari As CPerCollection

        vDestinatari = mFlusso.GetAnagraficheInviareA(eMD_TipoInvio.Posta, eMD_TipoOggetti.NonDefinito)
        vTastoACCaption = "Flusso Postale (" & vDestinatari.Count & " destinatari)"
        cmdFlussoPosta.Text = vTastoACCaption

        vDestinatari = mFlusso.GetAnagraficheInviareA(eMD_TipoInvio.Email, eMD_TipoOggetti.NonDefinito)
        vTastoACCaption = "Flusso E-mail (" & vDestinatari.Count & " destinatari)"
        cmdFlussoEmail.Text = vTastoACCaption

        vDestinatari = mFlusso.GetAnagraficheInviareA(eMD_TipoInvio.Sms, eMD_TipoOggetti.NonDefinito)
        vTastoACCaption = "Flusso SMS (" & vDestinatari.Count & " destinatari)"
        cmdFlussoSMS.Text = vTastoACCaption

        vTastoACCaption = "Bollettini 896 (" & mFlusso.BPP.Count & ")"
        cmdFlussoBPP.Text = vTastoACCaption
    End Sub
End Class
