' Shows and manages a form listing residui (CResiduo items held by the form's CResidui), filtered
' by condominio code, esercizio, date range and nominativo, where each filter change ends in
' CaricaLvw. Each ListView row is mapped back to its CResiduo through MainController.TrovaCaller,
' which drives row styling, the current selection in mResiduo and the totals in the panel title.
' The flag mAbilitaCaricaLvwElenco gates reloads while several filters are being set at once. The
' flag mIgnoraLvwChecked stops ItemChecked events raised during bulk refreshes from recomputing
' totals on every row. AggiornaStatoForm is called after most changes to re-derive captions and
' which buttons and menu items are enabled.
Imports ADODB
Imports TalleRio.FunzioniEStampeBralaTix
Imports MSControls.MsTopPanel
Imports MSControls.TMaxFormControlsEvents
Imports MSControls.TMaxControlsEvents
Imports MSControls.TMaxMouseUpEventArgs
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniCryptStringhe
Imports System.Drawing.Imaging
Imports FW.FrameWork_Database
Imports FW.FrameWork_DrawText
Imports FW.FunzioniDateEOre

Partial Public Class frmResidui
    Inherits Form

    ''' <summary>
    ''' Restyles every row in one pass. Exception icons take precedence over DURC icons when both
    ''' checkboxes are ticked, and with neither ticked the icon and tooltip are cleared. Rows whose
    ''' backing object is not a CResiduo are left untouched.
    ''' </summary>
    Public Sub ApplicaFormatoLvwElenco()
        Dim lvwItem As ListViewItem
        Dim res As CResiduo
        Dim lCollection As Object
        Dim lForeColor As System.Drawing.Color
        Dim mostraEccezioni As Boolean = chkMostraEccezioni.Checked
        Dim mostraDURC As Boolean = chkDurc.Checked

        ' Repainting is suspended while every row is restyled and is resumed by the EndUpdate call
        ' after the loop.
        lvwElenco.BeginUpdate()
        For Each lvwItem In lvwElenco.Items
            res = Nothing
            ' The ListView item does not hold the residuo itself. TrovaCaller maps the item back
            ' to its object, and any other type leaves res as Nothing, so the row is skipped.
            lCollection = MainController.TrovaCaller(lvwItem)
            If TypeOf (lCollection) Is CResiduo Then
                res = lCollection
            End If
            If Assigned(res) Then
                If mostraEccezioni Then
                    With res
                        ECCEZIONI_ApplicaIconeLvwItem(lvwItem, .LinkEccezione)
                    End With
                ElseIf mostraDURC Then
                    ' Rows that cannot be verified, or whose VerificaCertificati is False, get
                    ' both icon and tooltip cleared so an icon from an earlier pass does not
                    ' linger.
                    If res.IsDURCVerificabile Then
                        If res.VerificaCertificati = False Then
                            lvwItem.ImageKey = ""
                            lvwItem.ToolTipText = ""
                        Else
                            Dim lStatoDURC As eStatoDURC
                            ' The state picks one of the image keys registered in frmResidui_Load.
                            ' Any other state clears the icon, but the row still gets the tooltip
                            ' built from that state and DataDURC.
                            lStatoDURC = DURC_GetStato(res.DataDURC, Nothing)
                            Select Case lStatoDURC
                                Case eStatoDURC.Scaduto
                                    lvwItem.ImageKey = "kDURC_Warning"
                                Case eStatoDURC.Ok
                                    lvwItem.ImageKey = "kDURC_OK"
                                Case eStatoDURC.Non_Presente
                                    lvwItem.ImageKey = "kDURC_Errore"
                                Case Else
                                    lvwItem.ImageKey = ""
                            End Select
                            lvwItem.ToolTipText = DURC_GetTooltip(lStatoDURC, res.DataDURC)
                        End If
                    Else
                        lvwItem.ImageKey = ""
                        lvwItem.ToolTipText = ""
                    End If

                Else
                    ' No view is active, so any icon or tooltip left from a previous formatting
                    ' pass is removed.
                    lvwItem.ImageKey = ""
                    lvwItem.ToolTipText = ""
                End If

                ' The colour restarts from the default on every pass, so unticking
                ' chkEvidenziaCLPC restores normal text on rows highlighted earlier.
                lForeColor = System.Drawing.SystemColors.ControlText
                If chkEvidenziaCLPC.Checked Then
                    If res.CertificazioneStraordinaria Then
                        lForeColor = System.Drawing.Color.BlueViolet
                    End If
                End If
                lvwItem.ForeColor = lForeColor
            End If
        Next

        lvwElenco.EndUpdate()
        ' Runs after restyling so that buttons and menus reflect the reloaded rows.
        AggiornaStatoForm()
    End Sub

    ''' <summary>
    ''' The order matters: rows are refreshed first, then the data cache, then formatting (which
    ''' reads per-residuo properties of existing rows), then the totals. mIgnoraLvwChecked stays
    ''' True throughout so ItemChecked events fired while the list repopulates are ignored.
    ''' </summary>
    Public Sub RefreshLvwElenco()
        If mAbilitaCaricaLvwElenco Then
            mIgnoraLvwChecked = True
            MainController.RefreshControl(lvwElenco, False)
            MainController.RefreshControls(mResidui.ElencoOperazioni, Me, True, True, Me, False, True)

            ' Runs after the controls are refreshed and before ApplicaFormatoLvwElenco reads
            ' DataDURC, LinkEccezione and similar properties for every row.
            mResidui.Cache_PreCaricaDati()

            ApplicaFormatoLvwElenco()
            mIgnoraLvwChecked = False
            AggiornaPnlElenco(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The signature fits the OnEndExecuteRefreshControls callback assigned in Load. The title
    ''' shows the sum of Dovuto minus the sum of Pagato over all residui. For example, Dovuto 1000
    ''' and Pagato 400 give "Totale da pagare: 600", each amount formatted by FormattaValuta.
    ''' </summary>
    Public Sub AggiornaPnlElenco(vSender As Object)
        Dim lSaldoTotale As Decimal = 0
        Dim lPagatoTotale As Decimal = 0
        Dim lDaConfermareTotale As Decimal = 0
        Dim lTestoTitolo As String
        Dim res As CResiduo

        If mAbilitaCaricaLvwElenco Then
            For Each res In mResidui.Residui
                lSaldoTotale += res.Dovuto
                lPagatoTotale += res.Pagato
                lDaConfermareTotale += res.DaConfermare
            Next
            lTestoTitolo = "Totale da pagare: " & FormattaValuta(lSaldoTotale - lPagatoTotale, True)
            ' The pending part is appended only when the summed DaConfermare is nonzero. For
            ' example, 150 adds " - pagamenti in attesa di conferma 150".
            If lDaConfermareTotale <> 0 Then
                lTestoTitolo &= " - pagamenti in attesa di conferma " & FormattaValuta(lDaConfermareTotale, True)
            End If
            ' In multi-selection the selected rows are summed on Saldo rather than Dovuto minus
            ' Pagato. For example, three selected with Saldo 100, 50 and 25 append "(selezionate 3
            ' residui, 175)".
            If chkSelezioneMultipla.Checked Then
                Dim totaleSelezionati As Decimal = 0
                For Each res In mResidui.residui.Selezionati
                    totaleSelezionati += res.Saldo
                Next
                lTestoTitolo &= "   (selezionate " & mResidui.residui.ContaISelezionati & " residui, " & FormattaValuta(totaleSelezionati, True) & ")"
            End If
            pnlElenco.Titolo = lTestoTitolo
        End If
    End Sub

    ''' <summary>
    ''' Detaches the callback set in Load, so the collection no longer calls AggiornaPnlElenco on
    ''' this form after it is disposed.
    ''' </summary>
    Private Sub frmResidui_Disposed(sender As Object, e As System.EventArgs)
        mResidui.Residui.EventManager.OnEndExecuteRefreshControls = Nothing
    End Sub

    Private Sub frmResidui_KeyUp(sender As Object, e As KeyEventArgs)
        ' F5 refreshes the view and reloads the list, then marks the key as handled so no other
        ' handler acts on it.
        If e.KeyCode = Keys.F5 Then
            e.Handled = True
            FORM_Vista_Refresh()
            CaricaLvw()
            Exit Sub
        End If

        ' Ctrl+M only leaves the handler here, with no action.
        If UCase(Chr(e.KeyCode)) = "M" And e.Control Then
            Exit Sub
        End If
    End Sub

    Private Sub frmResidui_Load(sender As Object, e As System.EventArgs)
        Dim lTesto As String
        ' The form takes its CResidui from MainController, which binds the form to that object.
        ' Everything else in the form reads and writes filters and collections through mResidui.
        mResidui = CType(MainController.TrovaCaller(Me), CResidui)
        mResidui.EserciziRegistrazioni.AggiungiNuovo(New CEsercizio)
        ' This callback keeps the panel totals in step whenever the residui collection finishes
        ' refreshing its controls. It is removed again in frmResidui_Disposed.
        mResidui.Residui.EventManager.OnEndExecuteRefreshControls = AddressOf AggiornaPnlElenco
        mResidui.EserciziRegistrazioni.Clear()

        lTesto = "RESIDUI"
        MsTopPanel.Titolo = lTesto

        ' Reloads stay off while defaults are applied. Filling txtCondominio fires its TextChanged
        ' handler, which saves and restores this flag around its own work.
        mAbilitaCaricaLvwElenco = False
        ImpostaGruppiLvwElenco()
        ' A default condominio is copied into the text box, and the TextChanged handler then
        ' resolves it and loads that condominio's esercizi.
        If AssignedAndSet(gCondominioDefault) Then
            CType(txtCondominio, TextBox).Text = gCondominioDefault.Codice
        End If

        If AssignedAndSet(gEsercizioDefault) Then
            MainController.SelezionaInControllo(gEsercizioDefault, cmbEsercizi)
        End If


        lvwElenco.Cursor = GetCursoreMouseMenuContestuale()
        ' These keys must match the strings ApplicaFormatoLvwElenco assigns to ImageKey.
        ECCEZIONI_InizializzaImageList16(iml16)
        iml16.Images.Add("kDURC_Errore", My.Resources.Lvw_Errore16)
        iml16.Images.Add("kDURC_OK", My.Resources.Lvw_Ok16)
        iml16.Images.Add("kDURC_Warning", My.Resources.Lvw_Warning16)
        iml16.Images.Add("kDURC_NoCheck", My.Resources.Lvw_Sconosciuto16)

        ' Reloads are enabled only after all default filters are in place. The first actual load
        ' happens in frmResidui_Shown.
        mAbilitaCaricaLvwElenco = True
        AggiornaStatoForm()
        ' The administrator panel shows only while debugging or when IsAlvevik is True.
        pnlAmministratore.Visible = MainController.IsDebugging OrElse MainInstaller.AnagraficaStudio.IsAlvevik
    End Sub

    Private Sub frmResidui_Shown(sender As Object, e As EventArgs)
        AssegnaCampoCC()
        ' Cleared here. The handler called next sets it True again and relies on RefreshLvwElenco
        ' to clear it.
        mIgnoraLvwChecked = False
        chkSelezioneMultipla_CheckedChanged(sender, e)
        ' in Load non va bene perchè loadBS() di SYS_Alert è sollevata quando riparte dopo l'addestramento, per cui non
        ' viene recepito lo stato multiselezione che avevo al mio precedente ingresso
        ' allora passo a Shown solo questa istruzione da Load

        CaricaLvw()

        ' Records the multi-selection state in effect once the form is shown.
        mStatoSelezioneMultiplaDaRipristinare = chkSelezioneMultipla.Checked


        txtCondominio.Focus()

    End Sub

    ''' <summary>
    ''' Re-derives enabled states and captions from the current condominio, esercizio, selected
    ''' residuo and selection. It must be called after any change to these.
    ''' </summary>
    Public Sub AggiornaStatoForm()
        Dim lArCaptionToolBar As String
        Dim lCaption As String
        Dim lAbilita As Boolean = AssignedAndSet(mResidui.LinkCondominio)

        lblEsercizio.Enabled = lAbilita
        CType(cmbEsercizi, Control).Enabled = lAbilita
        cmdAnnullaEsercizi.Enabled = lAbilita

        ' From here lAbilita means that a row is currently selected.
        lAbilita = Assigned(mResiduo)

        ' DURC
        cmdDurc.Enabled = chkDurc.Checked
        'menu contestuale
        mnuSchedaFornitore.Enabled = lAbilita AndAlso AssignedAndSet(mResiduo.LinkFornitore)
        ' The fornitore-related menu items require both a selected row and a fornitore linked to
        ' it.
        mnuVisualizzaDURC.Enabled = lAbilita AndAlso AssignedAndSet(mResiduo.LinkFornitore)
        mnuCopiaBIANFornitore.Enabled = lAbilita AndAlso mResiduo.IBAN <> ""
        ' Details are enabled only when the first pending due date differs from the far-future
        ' date literal compared here.
        mnuDettagliScadenze.Enabled = lAbilita AndAlso mResiduo.DaConfermare_PrimaScadenza <> #12/31/9998#
        mnuRegistroContabilità.Enabled = lAbilita


        ' The window text is built from "RESIDUI", then the condominio code joined by
        ' Txt_ConcatenaStringa, then " - " and the esercizio name. The top panel subtitle instead
        ' carries the condominio description and any fiscal representative.
        lArCaptionToolBar = "RESIDUI"
        lAbilita = AssignedAndSet(mResidui.LinkCondominio)
        lCaption = "Residui - "
        If lAbilita Then
            lCaption &= mResidui.LinkCondominio.SysDescrizioneBreve
            lArCaptionToolBar = Txt_ConcatenaStringa(lArCaptionToolBar, mResidui.LinkCondominio.Codice)
        Else
            lCaption &= " nessun condominio selezionato"
        End If
        If AssignedAndSet(mResidui.LinkRappresentanteFiscale) Then
            lCaption &= " (rappresentante fiscale " & mResidui.LinkRappresentanteFiscale.LinkAnagrafica.RagioneSociale & ")"
        End If

        MsTopPanel.SottoTitolo = lCaption
        If AssignedAndSet(mEsercizio) Then
            lArCaptionToolBar = lArCaptionToolBar & " - " & mEsercizio.Nome
        End If
        Me.Text = lArCaptionToolBar

        ' Printing needs at least one residuo and a grouping other than optNessunGruppo. In
        ' multi-selection, at least one row must also be selected.
        lAbilita = (mResidui.Residui.Count > 0) AndAlso Not optNessunGruppo.Checked
        If chkSelezioneMultipla.Checked Then
            lAbilita = lAbilita AndAlso mResidui.Residui.Selezionati.Count > 0
        End If
        cmdStampaElenco.Enabled = lAbilita

        ' The bulk change of "Ignora residuo" needs multi-selection with something selected.
        ' Deleting unconfirmed payments needs only a nonempty selection.
        lAbilita = chkSelezioneMultipla.Checked And mResidui.Residui.Selezionati.Count > 0
        cmdModificaIgnoraResiduo.Enabled = lAbilita
        cmdEliminaPagamentiNonConfermati.Enabled = (mResidui.Residui.Selezionati.Count > 0)

        ' Payment orders additionally need chkAltreRegistrazioni unticked and chkSpese ticked.
        lAbilita = lAbilita AndAlso (chkAltreRegistrazioni.Checked = False) AndAlso chkSpese.Checked
        cmdOrdiniDiPagamento.Enabled = lAbilita

        ' menu Eccezioni
        If mResiduo IsNot Nothing Then
            ' With a selected row, the exception and attachment menus target its registrazione,
            ' that registrazione's condominio and its fornitore. Otherwise they fall back to the
            ' form-level condominio and fornitore filters.
            MNU_ECCEZIONI_ImpostaMenuContestuale(mnuEccezioni, mResiduo.LinkEccezione, eEccezioniTipo.eGecoEccezioniTipoRegistrazione, mResiduo.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio, mResiduo.LinkFornitore)
            MNU_ALLEGATI_ImpostaMenuContestuale(Me.mnuAllegati, mResiduo.LinkRegistrazioneContabile.Allegati, mResiduo.LinkRegistrazioneContabile)
        Else
            MNU_ECCEZIONI_ImpostaMenuContestuale(mnuEccezioni, Nothing, eEccezioniTipo.eGecoEccezioniTipoRegistrazione, mResidui.LinkCondominio, mResidui.LinkFornitore)
            MNU_ALLEGATI_ImpostaMenuContestuale(Me.mnuAllegati, Nothing, Nothing)
        End If
    End Sub

    Private Sub txtCondominio_TextChanged(sender As Object, e As System.EventArgs)
        Dim lCaricaLvw As Boolean

        ' The flag is saved and cleared so that CaricaEsercizi, which may call AssegnaEsercizio
        ' and CaricaLvw, does not trigger extra reloads. It is restored before the single
        ' CaricaLvw at the end.
        lCaricaLvw = mAbilitaCaricaLvwElenco
        mAbilitaCaricaLvwElenco = False
        ' The condominio is looked up again only when none is set, when the -1 marker meets an
        ' empty box, or when the codes differ ignoring case. For example, text "ab1" against code
        ' "AB1" causes no reload.
        If Not AssignedAndSet(mResidui.LinkCondominio) OrElse _
            ((mResidui.LinkCondominio.Id = -1) And CType(txtCondominio, TextBox).Text = "") OrElse _
            UCase(mResidui.LinkCondominio.Codice) <> UCase(CType(txtCondominio, TextBox).Text) Then
            mResidui.LinkCondominio = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", CType(txtCondominio, TextBox).Text, , True)
            ' A non-empty code with no match leaves an object whose id is set to -1, which is the
            ' marker tested above on later edits.
            If Not AssignedAndSet(mResidui.LinkCondominio) And CType(txtCondominio, TextBox).Text <> "" Then
                mResidui.LinkCondominio.SetId(-1)
            End If
        End If
        cmdAnnullaCondominio.Enabled = CType(txtCondominio, TextBox).Text <> ""

        CaricaEsercizi()
        mAbilitaCaricaLvwElenco = lCaricaLvw

        CaricaLvw()
        txtCondominio.Focus()
    End Sub

    ''' <summary>
    ''' Repopulates cmbEsercizi for the current condominio, using id 0 when there is none. It then
    ''' decides whether a selection should be made or cleared.
    ''' </summary>
    Public Sub CaricaEsercizi()
        Dim lIdCondominio As Integer
        Dim lIndexSelezionato As Integer

        lIdCondominio = 0
        If AssignedAndSet(mResidui.LinkCondominio) Then
            lIdCondominio = mResidui.LinkCondominio.Id
        End If

        ' The previous index is kept so the code can tell whether repopulating dropped an existing
        ' selection.
        lIndexSelezionato = CType(cmbEsercizi, ComboBox).SelectedIndex

        MsCmb_CaricaEsercizi(Me, cmbEsercizi, lIdCondominio)

        If CType(cmbEsercizi, ComboBox).Items.Count = 1 And CType(cmbEsercizi, ComboBox).SelectedIndex = -1 Then
            ' se ho solo un esercizio lo carico e mostro nella lvw
            CType(cmbEsercizi, ComboBox).SelectedIndex = 0
        ElseIf CType(cmbEsercizi, ComboBox).SelectedIndex = -1 And (lIndexSelezionato <> -1) Then
            ' A selection that existed before but is gone after repopulating clears the esercizio
            ' filter and reloads the list.
            AssegnaEsercizio(Nothing)
            CaricaLvw()
        End If

    End Sub


    ''' <summary>
    ''' Stores the esercizio filter, enables its clear button only when one is set, and reloads the
    ''' list.
    ''' </summary>
    Public Sub AssegnaEsercizio(pEsercizio As CEsercizio)

        mEsercizio = pEsercizio
        cmdAnnullaEsercizi.Enabled = Assigned(mEsercizio)

        CaricaLvw()
    End Sub

#Region "D A L"

    Private Sub cmdAnnullaDal_Click(sender As Object, e As EventArgs)
        ' An empty value clears the date. ValueChanged then sees IsEmpty and reloads without the
        ' lower bound.
        dtpDal.Value = ""
    End Sub

    Private Sub dtpDal_Load(sender As Object, e As EventArgs)

    End Sub

    Private Sub dtpDal_ValueChanged(vSender As Object, e As EventArgs)
        cmdAnnullaDal.Enabled = IsDate(dtpDal.Value)
        ' The list reloads only for a valid date or an empty field. Any other value leaves the
        ' list as it is.
        If IsDate(dtpDal.Value) Or dtpDal.IsEmpty Then
            CaricaLvw()
        End If
    End Sub

#End Region


#Region "A L"

    Private Sub dtpAl_Load(sender As Object, e As EventArgs)

    End Sub

    Private Sub dtpAl_ValueChanged(vSender As Object, e As EventArgs)
        cmdAnnullaAl.Enabled = IsDate(dtpAl.Value)
        ' Same rule as the start date: reload only on a valid date or an emptied field.
        If IsDate(dtpAl.Value) Or dtpAl.IsEmpty Then
            CaricaLvw()
        End If
    End Sub


    Private Sub cmdAnnullaAl_Click(sender As Object, e As EventArgs)
        ' Clearing the end date fires dtpAl_ValueChanged, which reloads the list with no upper
        ' bound.
        dtpAl.Value = ""
    End Sub

#End Region


#Region "NOMINATIVO"
    ''' <summary>
    ''' A chosen anagrafica becomes the fornitore filter. Setting the link text then fires
    ''' lnkNominativo_TextChanged, which reloads the list.
    ''' </summary>
    Private Sub cmdNominativo_Click(sender As Object, e As EventArgs)
        Dim lAnagrafica As CAnagrafica

        lAnagrafica = SelezionaAnagrafica(Me, cmdNominativo)
        If Not lAnagrafica Is Nothing Then
            mResidui.LinkFornitore = lAnagrafica
            CType(lnkNominativo, LinkLabel).Text = mResidui.LinkFornitore.RagioneSociale
        End If
    End Sub

    Private Sub cmdAnnullaNominativo_Click(sender As Object, e As EventArgs)
        ' Restoring the default text makes lnkNominativo_TextChanged clear LinkFornitore and
        ' reload.
        CType(lnkNominativo, LinkLabel).Text = lnkNominativo.DefaultTestoAttivo
    End Sub

    Private Sub lnkNominativo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)

    End Sub

    ''' <summary>
    ''' The default text means no fornitore filter. Every text change reloads the list, whether or
    ''' not the filter was cleared.
    ''' </summary>
    Private Sub lnkNominativo_TextChanged(sender As Object, e As EventArgs)
        cmdAnnullaNominativo.Enabled = (CType(lnkNominativo, LinkLabel).Text <> lnkNominativo.DefaultTestoAttivo)

        If (CType(lnkNominativo, LinkLabel).Text = lnkNominativo.DefaultTestoAttivo) AndAlso Assigned(mResidui) Then
            mResidui.LinkFornitore = Nothing
        End If
        CaricaLvw()
    End Sub

#End Region

#Region "R A G G R U P P A "
    ''' <summary>
    ''' Sets which field groups the list and swaps what the two columns show, so that the grouped
    ''' field is not repeated as a column. For example, grouping by fornitore groups on
    ''' Calc_Nominativo while the nominativo column shows Calc_Condominio. In the Else branch only
    ''' the grouping field changes and the columns keep their last setting.
    ''' </summary>
    Public Sub ImpostaGruppiLvwElenco()
        Dim lTipoOrdinamento As eTipoOrdinamento = GetTipoOrdinamento()

        If lTipoOrdinamento = eTipoOrdinamento.eTO_Fornitore Then
            lvwElenco.ListaModelliGruppi.Item(0).NomeCampo = "Calc_Nominativo"
            colNominativo.Tag = "Calc_Condominio"
            colNominativo.Text = "Condominio"
            colEsercizio.Tag = "Calc_EsercizioBreve"
            colEsercizio.Text = "ESE."
        ElseIf lTipoOrdinamento = eTipoOrdinamento.eTO_Codice Then
            lvwElenco.ListaModelliGruppi.Item(0).NomeCampo = "Calc_Condominio"
            colNominativo.Tag = "Calc_Nominativo"
            colNominativo.Text = "Nominativo"
            colEsercizio.Tag = "Calc_EsercizioBreve"
            colEsercizio.Text = "ESE."
        ElseIf lTipoOrdinamento = eTipoOrdinamento.eTO_Esercizio Then
            lvwElenco.ListaModelliGruppi.Item(0).NomeCampo = "Calc_CodiceCondominioEsercizioLungo"
            colEsercizio.Tag = "Calc_CodiceCondominio"
            colEsercizio.Text = "Cond."
            colNominativo.Tag = "Calc_Nominativo"
            colNominativo.Text = "Nominativo"
        ElseIf lTipoOrdinamento = eTipoOrdinamento.eTO_Tipo Then
            lvwElenco.ListaModelliGruppi.Item(0).NomeCampo = "Calc_GruppoTipo"
            colEsercizio.Tag = "Calc_CodiceCondominioEsercizioBreve"
            colEsercizio.Text = "Cond./Ese."
            colNominativo.Tag = "Calc_Nominativo"
            colNominativo.Text = "Nominativo"
        Else
            lvwElenco.ListaModelliGruppi.Item(0).NomeCampo = "Calc_GruppoGenerico"
        End If
        CaricaLvw()
    End Sub

    Private Sub optRaggruppaPerCondominio_CheckedChanged(sender As Object, e As EventArgs)
    End Sub

    Private Sub optRaggruppaPerCondominio_Click(sender As Object, e As EventArgs)
        ' Regrouping reads the current choice through GetTipoOrdinamento and ends with a reload.
        ImpostaGruppiLvwElenco()
    End Sub

    Private Sub optRaggruppaPerFornitore_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub optRaggruppaPerFornitore_Click(sender As Object, e As EventArgs)
        ImpostaGruppiLvwElenco()
    End Sub


#End Region

#Region "L V W    E L E N C O"
    Private Sub lvwElenco_DoubleClick(sender As Object, e As EventArgs)
        VisualizzaRegistrazione()
    End Sub


    ''' <summary>
    ''' ForzaPersistenza is set before the modal editor opens. The list reloads only when
    ''' RichiamaModificaModale returns True.
    ''' </summary>
    Public Sub VisualizzaRegistrazione()
        Dim lContinua As Boolean
        Dim lRegContabile As CRegistrazioneContabile

        If Assigned(mResiduo) Then
            lRegContabile = mResiduo.LinkRegistrazioneContabile
            lRegContabile.ForzaPersistenza = True
            lContinua = lRegContabile.RichiamaModificaModale(Nothing, Nothing)
            If lContinua Then
                CaricaLvw()
            End If
        End If
    End Sub

    Private Sub lvwElenco_ItemChecked(sender As Object, e As ItemCheckedEventArgs)
        ' Ignored while the form is hidden or while a bulk refresh has set mIgnoraLvwChecked, so
        ' totals and buttons are recomputed once instead of per row.
        If Me.Visible = True And mIgnoraLvwChecked = False Then
            AggiornaPnlElenco(sender)
            AggiornaStatoForm()
        End If
    End Sub

    Private Sub lvwElenco_KeyUp(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            VisualizzaRegistrazione()
        End If
    End Sub

    Private Sub lvwElenco_SelectedIndexChanged(sender As Object, e As EventArgs)

        Dim maybeResiduo As Object

        If CType(lvwElenco, ListView).SelectedItems.Count > 0 Then

            ' Only the first selected item counts. If its object is not a CResiduo, mResiduo keeps
            ' its previous value, and an empty selection clears it.
            maybeResiduo = MainController.TrovaCaller(CType(lvwElenco, ListView).SelectedItems(0))
            If TypeOf (maybeResiduo) Is CResiduo Then
                mResiduo = maybeResiduo
            End If
        Else
            mResiduo = Nothing
        End If
        AggiornaStatoForm()
    End Sub

#End Region

    ''' <summary>
    ''' Prints the residui through frmOS_Residui, limited to the checked rows when multi-selection
    ''' is on.
    ''' </summary>
    Private Sub cmdStampa_Click(sender As Object, e As EventArgs)
        Dim lOpzStampa As COpzioniStampa
        Dim lTipoRaggruppamento As eCR_TipoRaggruppamento
        Dim lCondominio As CCondominio
        Dim lNomeSessioneStampa As String

        Me.Cursor = Cursors.WaitCursor

        Dim lReportDaStampare As New rptResidui


        ' Grouping by condominio maps to eCRTR_Condominio and by fornitore to eCRTR_Persona. Any
        ' other choice prints grouped by esercizio.
        If CType(optRaggruppaPerCondominio, RadioButton).Checked Then
            lTipoRaggruppamento = eCR_TipoRaggruppamento.eCRTR_Condominio
        ElseIf CType(optRaggruppaPerFornitore, RadioButton).Checked Then
            lTipoRaggruppamento = eCR_TipoRaggruppamento.eCRTR_Persona
        Else
            lTipoRaggruppamento = eCR_TipoRaggruppamento.eCRTR_Esercizio
        End If
        If AssignedAndSet(mResidui.LinkCondominio) Then
            lCondominio = mResidui.LinkCondominio
        End If
        lNomeSessioneStampa = "Residui"
        ' Initialised with the upper-cased name "RESIDUI". lCondominio stays Nothing when no
        ' condominio is set.
        lOpzStampa = Stampa_InizializzaOpzioni(lReportDaStampare, MainInstaller.AnagraficaStudio.Id, lCondominio, Nothing, lNomeSessioneStampa.ToUpper)
        If AssignedAndSet(mResidui.LinkCondominio) Then
            ' The export title is prefixed with the condominio code when one is set, for example
            ' "C01 - Residui".
            lNomeSessioneStampa = mResidui.LinkCondominio.Codice & " - " & lNomeSessioneStampa
        End If
        lOpzStampa.SetTitoloEsportazione(lNomeSessioneStampa)
        Me.Cursor = Cursors.Default
        Dim lOsCP As New frmOS_Residui

        If CType(chkSelezioneMultipla, CheckBox).Checked Then
            frmOS_Residui.Mostra(lOpzStampa, lReportDaStampare, mResidui, mResidui.Residui.Selezionati, lTipoRaggruppamento, chkMostraIBAN.Checked)
        Else
            frmOS_Residui.Mostra(lOpzStampa, lReportDaStampare, mResidui, mResidui.Residui, lTipoRaggruppamento, chkMostraIBAN.Checked)
        End If

    End Sub

    ''' <summary>
    ''' Builds a new collection from the checked rows in multi-selection, or otherwise from the
    ''' single current row. When that is empty and the argument is True, it falls back to all
    ''' residui; when the argument is False, it may return an empty collection.
    ''' </summary>
    Function GetResiduiSelezionati(pSelezionaTuttiSeNessunSelezionato As Boolean) As CPerCollection
        Dim lRusult As New CPerCollection(GetType(CResiduo), Nothing, Nothing)

        If CType(chkSelezioneMultipla, CheckBox).Checked Then
            lRusult.AggiungiSottoCollezione(mResidui.Residui.Selezionati)
        Else
            If mResiduo IsNot Nothing Then
                lRusult.AggiungiNuovo(mResiduo)
            End If
        End If
        If lRusult.Count = 0 Then
            If pSelezionaTuttiSeNessunSelezionato Then
                lRusult.AggiungiSottoCollezione(mResidui.Residui)
            End If
        End If
        GetResiduiSelezionati = lRusult
    End Function

#Region "S E L E Z I O N E    M U L T I P L A"
    Private Sub cmdTutti_Click(sender As Object, e As EventArgs)
        ' The flag is raised before the bulk change so that per-row ItemChecked events do nothing.
        ' RefreshLvwElenco clears it afterwards.
        mIgnoraLvwChecked = True
        mResidui.Residui.SetTuttiSelezionati(True, sender)
        RefreshLvwElenco()
    End Sub


    Private Sub cmdNessuno_Click(sender As Object, e As EventArgs)
        mIgnoraLvwChecked = True
        mResidui.Residui.SetTuttiSelezionati(False, sender)
        RefreshLvwElenco()
    End Sub

    Private Sub cmdModificaIgnoraResiduo_Click(sender As Object, e As EventArgs)
        ' With nothing selected the user is warned and multi-selection is switched on so rows can
        ' be checked.
        If mResidui.Residui.Selezionati.Count = 0 Then
            MSMsgBox("Selezionare le registrazioni contabili a cui modificare ""Ignora residuo""", , MsgBoxStyle.Exclamation)
            chkSelezioneMultipla.Checked = True
            Exit Sub
        End If

        Dim lCombo As New List(Of CCmbItem)
        Dim lItem As CCmbItem

        lItem = New CCmbItem("Imposta ""Ignora residuo"" = SI", "si")
        lCombo.Add(lItem)
        lItem = New CCmbItem("Imposta ""Ignora residuo"" = NO", "no")
        lCombo.Add(lItem)

        Dim lForm As New frmChiediConCombo

        lItem = lForm.Mostra("Impostazione residuo", , "Indcare il nuovo valore da assegnare ad ""Ignora residuo""", lCombo, , True)
        If lItem IsNot Nothing Then
            Dim lMsgs As New List(Of CMessaggio)

            Dim lMsg As CMessaggio
            Dim lQta As Integer = 0
            Dim lContestoMessaggi As String = "Risultato operazione"

            ' Each selected residuo's registrazione receives the chosen value, where the "si" key
            ' means True.
            For Each lResiduo As CResiduo In mResidui.Residui.Selezionati
                With lResiduo.LinkRegistrazioneContabile
                    .IgnoraResiduo = (lItem.Chiave = "si")
                    ' Only registrazioni whose State differs from psNoModificato after the
                    ' assignment are persisted and counted. Each failed Persist adds an error
                    ' message carrying the chosen option's text.
                    If .State <> PerState.psNoModificato Then
                        .ForzaPersistenza = True
                        If .Persisti(, True, True, , , True, True) = ePerEsito.Ok Then
                            lQta += 1
                        Else
                            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, lItem.Testo, lContestoMessaggi, "")
                            lMsgs.Add(lMsg)
                        End If
                    End If
                End With
            Next

            ' One success message reports the count, for example "3 registrazioni aggiornate
            ' correttamente", with singular or plural chosen by Txt_SingolarePlurale.
            If lQta > 0 Then
                lMsg = New CMessaggio(My.Resources.Lvw_Ok16, Txt_SingolarePlurale(lQta, "registrazione aggiornata", "registrazioni aggiornate") & " correttamente", lContestoMessaggi, "")
                lMsgs.Add(lMsg)
            End If

            If lMsgs.Count > 0 Then
                Dim lViewResults As New frmMessaggio
                lViewResults.Carica(eTipoFrmMessaggio.RipetiMovimento, lMsgs, "RIEPILOGO", "", "Modifica valore ""Ignora residuo""", "Dettagli")
            End If
            ' The list reloads even when no registrazione changed, as long as an option was
            ' chosen.
            CaricaLvw()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the collection's MultiSelezione, the ListView's MultiSelect and CheckBoxes, and the
    ''' Tutti and Nessuno buttons in step with the checkbox.
    ''' </summary>
    Private Sub chkSelezioneMultipla_CheckedChanged(sender As Object, e As EventArgs)
        Dim lAbilita As Boolean
        lAbilita = CType(chkSelezioneMultipla, CheckBox).Checked
        mResidui.Residui.MultiSelezione = lAbilita
        CType(lvwElenco, ListView).MultiSelect = lAbilita
        ' Raised before CheckBoxes is toggled so that ItemChecked events fired by the change are
        ' ignored.
        mIgnoraLvwChecked = True
        CType(lvwElenco, ListView).CheckBoxes = lAbilita
        CType(cmdTutti, Control).Enabled = lAbilita
        CType(cmdNessuno, Control).Enabled = lAbilita
        ' Switching multi-selection off first clears every selection through cmdNessuno_Click,
        ' which also refreshes. Switching it on only refreshes.
        If lAbilita = False Then
            cmdNessuno_Click(sender, e)
        Else
            RefreshLvwElenco()
        End If
    End Sub

#End Region

End Class
