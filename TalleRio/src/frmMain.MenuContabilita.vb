' Main-form handlers for the accounting, fiscal, postal-service and program-options menus, plus
' the startup checks run when the form is first shown. Most handlers build a filter or business
' object, preset its start date or year, and open its editor through RichiamaModifica. The fiscal
' check asks for a flow type and year, collects the condominiums, loads the matching withholdings
' and processes them into the flow's log. At first display the form checks interrupted
' transactions, fills combos, applies debug presets, updates the stored arrears date, starts the
' agenda reminders, checks the shared folder and reports licence problems. Backup restore and
' database-parameter changes run only once ChiudiFormSuperflui has left the main form as the only
' open form.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Public so that the fiscal check can read its caption through MainController.MainForm when
    ''' telling the user where to enable an option.
    ''' </summary>
    Public WithEvents mnuFiscali As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Clicked to show web notices; tmrAvvisi makes its background blink.
    ''' </summary>
    Friend WithEvents lblAvvisi As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' Each tick flips lblAvvisi between yellow and transparent, so the blink rate equals the timer
    ''' interval.
    ''' </summary>
    Friend WithEvents tmrAvvisi As System.Windows.Forms.Timer
    Friend WithEvents mnuAnticipiCausali As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblPromemoriaAgenda As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' Read together with mnuFiscali to build the "menu - submenu" path quoted in the fiscal-check
    ''' log.
    ''' </summary>
    Public WithEvents mnuFiscali_Opzioni As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Preset with a condominium code at startup when debugging, according to the studio flag.
    ''' </summary>
    Friend WithEvents txtCodiceCondominio As System.Windows.Forms.ToolStripTextBox
    ''' <summary>
    ''' Items are CCmbItem whose Chiave holds an exercise id as text; frmMain_Shown compares it
    ''' numerically with CEsercizio.Id.
    ''' </summary>
    Friend WithEvents cmbEsercizi As System.Windows.Forms.ToolStripComboBox

#Region "Istruzioni da rendere pubbliche"

#Region "Gestione Rappresentanti fiscali"

#Region "770"

    ''' <summary>
    ''' Runs a verification of a CU or 770 telematic flow: the user picks the type and the fiscal
    ''' year, then the condominiums to analyse. The matching withholdings are loaded into the flow's
    ''' models and ElaboraDati processes them, writing summary messages to the flow log.
    ''' </summary>
    Private Sub mnuVerificaCU770Telematico_Click(sender As Object, e As EventArgs) Handles mnuVerificaCU770Telematico.Click

        Dim lst As List(Of CCmbItem)
        Dim xTipo As CCmbItem

        lst = New List(Of CCmbItem)

        xTipo = New CCmbItem("Certificazione Unica", "CU")
        lst.Add(xTipo)

        xTipo = New CCmbItem("Modello 770", "770")
        lst.Add(xTipo)

        Dim frm As frmChiediConCombo
        Dim risp As CCmbItem
        frm = New frmChiediConCombo
        ' Default choice depends on the current month: month > 6 preselects "770", otherwise "CU".
        ' In March (3) the dialog opens on CU; in July (7) it opens on 770.
        risp = frm.Mostra("TIPO VERIFICA FISCALE", _
                          "", _
                          "Indicare il tipo di flusso telematico da verificare (Certificazione Unica o Modello 770)", _
                          lst, _
                          CType(IIf(Date.Today.Date.Month > 6, "770", "CU"), String), _
                          True)
        ' Nothing means the dialog was cancelled, and the whole check is skipped.
        If risp IsNot Nothing Then

            Dim oFiscale As CFiscali_Invio = Nothing
            Dim annofiscale As String = ""
            Dim xServizioAttivo As CGestoreServizi_Fiscale

            ' The chosen key decides both the year prompt and the concrete flow class; both
            ' prompts propose the same default year.
            If risp.Chiave = "770" Then
                annofiscale = InputBox("Anno fiscale da verificare per la generazione del modello 770", "Verifica fiscale", CStr(2024), , )
                oFiscale = New CFiscali_Invio_770
            ElseIf risp.Chiave = "CU" Then
                annofiscale = InputBox("Anno fiscale da verificare per la generazione della Certificazione Unica", "Verifica fiscale", CStr(2024), , )
                oFiscale = New CFiscali_Invio_CU
            Else
                ' For an unexpected key oFiscale stays Nothing and annofiscale stays "", so the
                ' IsNumeric test below fails and oFiscale is never used.
                If MainController.IsDebugging Then System.Diagnostics.Debugger.Break()
            End If

            ' A cancelled InputBox returns an empty string, which is not numeric, so cancelling
            ' the year prompt ends the check silently.
            If IsNumeric(annofiscale) Then

                oFiscale.AnnoFiscale = annofiscale
                ' The fiscal service for this flow type supplies the service type used in the
                ' workstation check and the list of condominiums where the service is active.
                xServizioAttivo = CType(oFiscale.GetServizio(), CGestoreServizi_Fiscale)

                Dim colCondominiDaAnalizzare As CPerCollection
                Dim condominioSingolo As CCondominio

                ' Automatic selection is offered only when the service can be used on this
                ' workstation, and taken only if the user answers Yes; otherwise, or on No, the
                ' user picks condominiums by hand with SelezionaCondomini.
                If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, xServizioAttivo.LinkTipo.Valore, True, False, condominioSingolo, False, "", False, False) AndAlso _
                   MSMsgBox("Si desidera selezionare automaticamente i condomini per cui il servizio risulta attivo?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ) = MsgBoxResult.Yes Then
                    colCondominiDaAnalizzare = xServizioAttivo.GetCondominiConServizioAttivo
                Else
                    colCondominiDaAnalizzare = SelezionaCondomini(Me)
                End If

                ' An empty or missing selection ends the check before anything is logged.
                If COLL_IsNotEmpty(colCondominiDaAnalizzare) Then

                    Dim msg As CMessaggio

                    ' First log entry is the header, with the model name in upper case.
                    msg = New CMessaggio(My.Resources.Lvw_Info16, "Verifica " & oFiscale.GetNomeModello.ToUpper, "Riepilogo")
                    LOG_AggiungiMessaggio(oFiscale.Log, msg)

                    ' With more than one condominium only the count is logged; otherwise the
                    ' non-empty check above guarantees exactly one item, so Item(0) is safe to
                    ' read and its short description is logged.
                    If colCondominiDaAnalizzare.Count > 1 Then
                        msg = New CMessaggio(Nothing, "N. condomini da verificare: " & colCondominiDaAnalizzare.Count, "Riepilogo")
                        LOG_AggiungiMessaggio(oFiscale.Log, msg)
                    Else
                        msg = New CMessaggio(Nothing, "Condominio da verificare: " & colCondominiDaAnalizzare.Item(0).SysDescrizioneBreve, "Riepilogo")
                        LOG_AggiungiMessaggio(oFiscale.Log, msg)
                    End If

                    ' Each disabled global option adds a log line telling the user which menu path
                    ' to enable it in; the path is built from the live captions of mnuFiscali and
                    ' mnuFiscali_Opzioni.
                    If Not MainFiscali_ImpostazioniGlobali.AbilitaCassettoFiscale Then
                        annofiscale = MainController.MainForm.mnuFiscali.Text & " - " & MainController.MainForm.mnuFiscali_Opzioni.Text
                        msg = New CMessaggio(Nothing, "Cassetto fiscale: opzione non attiva (attivarla in " & annofiscale & ")", "Riepilogo")
                        LOG_AggiungiMessaggio(oFiscale.Log, msg)
                    End If
                    If Not MainFiscali_ImpostazioniGlobali.AbilitaConfronto_CU_770 Then
                        annofiscale = MainController.MainForm.mnuFiscali.Text & " - " & MainController.MainForm.mnuFiscali_Opzioni.Text
                        msg = New CMessaggio(Nothing, "Confronto CU / 770: opzione non attiva (attivarla in " & annofiscale & ")", "Riepilogo")
                        LOG_AggiungiMessaggio(oFiscale.Log, msg)
                    End If

                    ' The 770 is built from paid withholdings (CRitenutePagate), the CU from
                    ' operated withholdings (CRitenuteOperate). In both cases the details are
                    ' taken ordered by date, turned into models and appended to oFiscale.Modelli
                    ' before processing.
                    If TypeOf oFiscale Is CFiscali_Invio_770 Then
                        Dim RitenutePagate As CRitenutePagate
                        RitenutePagate = MainGestoreFiscali.GetRitenutePagate(oFiscale.AnnoFiscale, colCondominiDaAnalizzare)
                        oFiscale.Modelli.AggiungiSottoCollezione(RitenutePagate.InizializzaModelli(RitenutePagate.GetDettagli(False, eTipoOrdinamento.eTO_Data)))
                    Else
                        Dim RitenuteOperate As CRitenuteOperate
                        RitenuteOperate = MainGestoreFiscali.GetRitenuteOperate(oFiscale.AnnoFiscale, colCondominiDaAnalizzare)
                        oFiscale.Modelli.AggiungiSottoCollezione(RitenuteOperate.InizializzaModelli(RitenuteOperate.GetDettagli(False, eTipoOrdinamento.eTO_Data)))
                    End If


                    ' Processing runs only after the models are filled; the results end up in the
                    ' log started above.
                    oFiscale.ElaboraDati(True, False)
                    Cursor = Cursors.Default

                End If

            End If

        End If

    End Sub

#End Region

#End Region

#End Region

    ''' <summary>
    ''' Loads CVotazioneVerbale records into a new collection bound to this form and the main
    ''' database, then shows how many were loaded.
    ''' </summary>
    Private Sub cmdVotazioni_Click(sender As Object, e As EventArgs) Handles cmdVotazioni.Click

        Dim colVotazioni As CPerCollection

        colVotazioni = New CPerCollection(True, Me, MainDB)
        colVotazioni.CaricaElementi(GetType(CVotazioneVerbale), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        MSMsgBox("Ci sono " & colVotazioni.Count & " votazioni...", Nothing, MsgBoxStyle.OkOnly, Nothing)

    End Sub

    ''' <summary>
    ''' Builds print options for rptRichiestaDuvri from the studio id and the title, then opens the
    ''' options form. The wait cursor stays on until Mostra returns.
    ''' </summary>
    Private Sub mnuDuvri_Click(sender As Object, e As EventArgs) Handles mnuDuvri.Click

        Cursor = Cursors.WaitCursor

        Dim rpt As New rptRichiestaDuvri
        Dim opzioni As COpzioniStampa

        opzioni = Stampa_InizializzaOpzioni(rpt, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, "RICHIESTA COMPILAZIONE DUVRI", "", "", Nothing, False)
        My.Forms.frmOS_RichiestaDuvri.Mostra(opzioni, rpt)

        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Opens the personal situation with today as its end date.
    ''' </summary>
    Private Sub mnuSituazionePersonale_Riepilogo_Click(sender As Object, e As EventArgs) Handles mnuSituazionePersonale_Riepilogo.Click

        Dim situazione As New CSituazionePersonaleCondominiale

        situazione.DataFine = Date.Today
        situazione.RichiamaModifica(Me, Me)

    End Sub

    ''' <summary>
    ''' Same pattern as the DUVRI request: print options are built for the cross-tab report, passing
    ''' "CI_RiepilogoCondomini" as an extra identifier, and the options form is shown under a wait
    ''' cursor.
    ''' </summary>
    Private Sub mnuRiepilogoPreventiviRendiconti_Click(sender As Object, e As EventArgs) Handles mnuRiepilogoPreventiviRendiconti.Click

        Cursor = Cursors.WaitCursor

        Dim rpt As New rptCampiIncrociati
        Dim opzioni As COpzioniStampa

        opzioni = Stampa_InizializzaOpzioni(rpt, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, "Riepilogo dati condominiali", "", "CI_RiepilogoCondomini", Nothing, False)

        Dim frm As New frmOS_CI_RiepilogoCondomini
        frm.Mostra(opzioni, rpt)

        Cursor = Cursors.Default

    End Sub

#Region "Avvisi"

    Private Sub tmrAvvisi_Tick(sender As Object, e As EventArgs) Handles tmrAvvisi.Tick

        ' Any colour other than yellow, including the initial one, turns yellow, so the first tick
        ' always highlights the label.
        If lblAvvisi.BackColor = Color.Yellow Then
            lblAvvisi.BackColor = Color.Transparent
        Else
            lblAvvisi.BackColor = Color.Yellow
        End If

    End Sub

    ''' <summary>
    ''' Passes the timer and the label to AvvisiWeb_Mostra so the notice display can act on the
    ''' blinking state.
    ''' </summary>
    Private Sub lblAvvisi_Click(sender As Object, e As EventArgs) Handles lblAvvisi.Click

        Dim avviso As CAvvisiWeb_Dettaglio = Nothing

        AvvisiWeb_Mostra(avviso, tmrAvvisi, lblAvvisi)

    End Sub

#End Region

    Private Sub mnuStampeRegistroAnagrafeCondominiale_Click(sender As Object, e As EventArgs) Handles mnuStampeRegistroAnagrafeCondominiale.Click

        Dim frm As New frmStampaRegistroAnagrafe

        ' The registry print form receives a fresh, empty collection bound to this form and the
        ' main database.
        My.Forms.frmStampaRegistroAnagrafe.Mostra(New CPerCollection(True, Me, MainDB))

    End Sub

    Private Sub mnuElencoMorosi_Click(sender As Object, e As EventArgs) Handles mnuElencoMorosi.Click
        MostraSituazioneMorosi()
    End Sub

    Private Sub mnuRegistroSolleciti_Click(sender As Object, e As EventArgs) Handles mnuRegistroSolleciti.Click

        Dim registro As New CRegistroSolleciti

        registro.RichiamaModifica(Me, Me)

    End Sub

#Region "Multidialogo"

    ''' <summary>
    ''' Opens the postal-service licence object and calls FixFormCheNonSiApre on it so that its form
    ''' appears.
    ''' </summary>
    Private Sub mnuMultidialogo_Licenza_Click(sender As Object, e As EventArgs) Handles mnuMultidialogo_Licenza.Click

        MainPostalizzazione.RichiamaModifica(Me, Nothing)
        MainController.FixFormCheNonSiApre(MainPostalizzazione)

        ' The postal-service menu state is refreshed now and after the licence form (not modal) closes, since its data
        ' may have changed.
        AggiornaStatoMenuPostalizzazione()
        ' When no form is found for the object, no close handler is attached and only the
        ' immediate refresh applies.
        Dim vForm As Form = MainController.TrovaMascheraDiUnOggetto(MainPostalizzazione)
        If vForm IsNot Nothing Then AddHandler vForm.FormClosed, Sub() AggiornaStatoMenuPostalizzazione()

    End Sub

    ''' <summary>
    ''' Public entry point for the web flows list; the menu handler below also calls it.
    ''' </summary>
    Public Sub MostraFlussiWeb()
        Dim FlussiWeb As New CMD_FlussiWeb

        FlussiWeb.RichiamaModifica(Me, Me)
    End Sub

    Private Sub mnuMultidialogo_FlussiWeb_Flussi_Click(sender As Object, e As EventArgs) Handles mnuMultidialogo_FlussiWeb_Flussi.Click

        MostraFlussiWeb()

    End Sub
    ''' <summary>
    ''' Inizializza must run before RichiamaModifica, so the editor opens on an initialised new
    ''' flow.
    ''' </summary>
    Private Sub mnuMultidialogo_NuovoFlusso_Click(sender As Object, e As EventArgs) Handles mnuMultidialogo_NuovoFlusso.Click
        Dim Flusso As New CMultidialogo_Flusso

        Flusso.Inizializza()
        Flusso.RichiamaModifica()

    End Sub

    ''' <summary>
    ''' Reuses the assistance-screen menu handler through PerformClick, so the button and the menu
    ''' item behave the same.
    ''' </summary>
    Private Sub cmdHelp_Click(sender As Object, e As EventArgs) Handles cmdHelp.Click

        mnuSchermataAssistenza.PerformClick()

    End Sub

    Private Sub mnuMultidialogo_ListaFlussi_Click(sender As Object, e As EventArgs) Handles mnuMultidialogo_ListaFlussi.Click

        Dim FlussoWeb As New CMD_Flussi
        ' The flow list opens filtered from three months before today.
        FlussoWeb.DataInizio = Date.Today.Date.AddMonths(-3)
        FlussoWeb.RichiamaModifica(Me, Me)

    End Sub

#End Region

    ''' <summary>
    ''' Startup sequence on first display. Pending transactions are checked first, then the
    ''' fiscal-representative combo is filled. The order matters: the exercise-matching loop below
    ''' relies on cmbEsercizi items already being present.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Dim eserc As CEsercizio

        'MODIFY 20150131 verifica transazioni interrotte
        MainController.DB_EsistonoTransazioniInSospeso()

        CaricaCmbRappresentantiFiscali()

        eserc = Nothing
        ' Only when debugging: a condominium code is preset per studio flag, and for two flags a
        ' specific CEsercizio is loaded by id to be preselected.
        If MainController.IsDebugging Then
            If MainInstaller.AnagraficaStudio.IsDranorel Then
                txtCodiceCondominio.Text = "BRN"
            ElseIf MainInstaller.AnagraficaStudio.IsElriza Then
                txtCodiceCondominio.Text = "VDG46"
            ElseIf MainInstaller.AnagraficaStudio.IsQuatenex Then
                txtCodiceCondominio.Text = "05"
            ElseIf MainInstaller.AnagraficaStudio.IsCampi Then
                txtCodiceCondominio.Text = "100"
                eserc = CType(MainDB.CaricaOggettoDaCampoNumerico(GetType(CEsercizio), "id", 625, True), CEsercizio)
            ElseIf MainInstaller.AnagraficaStudio.IsPrimavera Then
                txtCodiceCondominio.Text = "BLU"
            ElseIf MainInstaller.AnagraficaStudio.IsNorbeZo Then
                txtCodiceCondominio.Text = "450"
                eserc = CType(MainDB.CaricaOggettoDaCampoNumerico(GetType(CEsercizio), "id", 97, True), CEsercizio)
            ElseIf MainInstaller.AnagraficaStudio.IsGecoSpeed Then
                txtCodiceCondominio.Text = "D1"
            ElseIf MainInstaller.AnagraficaStudio.IsPelnovia Then
                txtCodiceCondominio.Text = "26"
            ElseIf MainInstaller.AnagraficaStudio.Is149 Then
                txtCodiceCondominio.Text = "TMAX-s"
            ElseIf MainInstaller.AnagraficaStudio.IsDralelin Then
                txtCodiceCondominio.Text = "COGI"
            ElseIf MainInstaller.AnagraficaStudio.CodiceCliente = "555555" Then
                txtCodiceCondominio.Text = "ITA"
            ElseIf MainInstaller.AnagraficaStudio.Is646 Then
                txtCodiceCondominio.Text = "ITA"
            ElseIf MainInstaller.AnagraficaStudio.IsRenlenix Then
                txtCodiceCondominio.Text = "PIO"
            ElseIf MainInstaller.AnagraficaStudio.IsSquillante Then
                txtCodiceCondominio.Text = "014"
            End If
        End If

        ' Selects the combo item whose numeric Chiave equals the exercise id; if none matches, the
        ' current selection is left unchanged.
        If AssignedAndSet(eserc) Then
            For Each s As CCmbItem In cmbEsercizi.Items
                If CDbl(s.Chiave) = eserc.Id Then
                    cmbEsercizi.SelectedItem = s
                    Exit For
                End If
            Next
        End If


        Dim oParSituazione As CParametroSistema

        oParSituazione = MainGestoreServizi.GetParametroSituazioneContabile


        ' In arrears, the first startup that finds a MinValue date stamps today's date and later
        ' startups keep it, so the warning form always receives the date the arrears were first
        ' seen. Out of arrears, the date is reset to MinValue.
        If MainGestoreServizi.SituazioneContabile = eLicenza_SituazioneContabile.Moroso Then
            If oParSituazione.ValoreData = Date.MinValue Then
                oParSituazione.ValoreData = Today.Date
            End If
            Dim frm As New frmLicenza_ProblemiSituazioneContabile
            frm.Mostra(oParSituazione.ValoreData)
        Else
            oParSituazione.ValoreData = Date.MinValue
        End If
        ' Saved only when one of the assignments above actually changed the parameter's state.
        If oParSituazione.State <> PerState.psNoModificato Then
            oParSituazione.Persisti()
        End If


        ' The agenda opens only if the user's settings ask for it; the reminder timer is set up in
        ' every case and bound to lblPromemoriaAgenda.
        If MainAgenda.ImpostazioniUtente.MostraAllAvvio Then
            MostraAgenda()
        End If

        MainAgenda.InizializzaTimerPromemoria(lblPromemoriaAgenda)
        MainAgenda.ApplicaImpostazioniPromemoriaTimer()

        Dim pCartella As String
        pCartella = ""
        ' pCartella goes to the first call and, when no shared-folder path is returned, is handed
        ' on to the verification of the current path.
        If CartellaCondivisa_GetPercorso(, pCartella) <> "" Then
            CartellaCondivisa_CheckPercorso()
        Else
            CartellaCondivisa_VerificaPercorsoAttuale(pCartella)
        End If

        Dim serv As CGestoreServizi_LicenzaGeCo
        Dim post As CGestoreServizi_LicenzaGeCo_Postazione
        Dim canone As CGestoreServizi_CanoneGeCo
        Dim msg As String


        ' Licence checks are skipped for demo licences. Otherwise they nest: licence usable, then
        ' this workstation usable, then the assistance fee. Only the first failing level is
        ' reported, each in a critical message box.
        serv = MainGestoreServizi.GetLicenzaGeCo()

        post = serv.GetPostazioneAttuale

        If Not serv.IsLicenzaDemo Then

            msg = "LICENZA " & MainInstaller.Applicazione_GetNome & vbNewLine & vbNewLine

            If serv.IsUsabile Then
                If post.IsUsabile Then
                    canone = serv.GetCanone
                    If Not canone.IsUsabile Then
                        ' The assistance warning starts a new text, without the licence header,
                        ' and appends the service status description.
                        msg = "Attenzione: il servizio di assistenza non è attivo"
                        msg = Txt_ConcatenaStringa(msg, canone.GetStatoServizio.Descrizione, vbNewLine & vbNewLine)
                        MSMsgBox(msg, , MsgBoxStyle.Critical)
                    End If
                Else
                    msg = msg & "Questa postazione NON è attiva, alcune funzionalità del programma potrebbero essere inutilizzabili..."
                    MSMsgBox(msg, , MsgBoxStyle.Critical)

                End If
            Else
                msg = msg & "Questa licenza NON è attiva, alcune funzionalità del programma potrebbero essere inutilizzabili..."
                MSMsgBox(msg, , MsgBoxStyle.Critical)
            End If

        End If

        ' The final steps refresh the debug-state menu and request licence data from the launcher,
        ' passing False.
        AggiornaMnuStatoDebug()

        ChiediDatiLicenzaALauncher(False)

    End Sub

#Region "Menu Contabilità"

#Region "Menu Contabilità > Registro movimenti contabili"

    ''' <summary>
    ''' Opens the accounting register with a start date that depends on the studio flag and with
    ''' attachment checking turned on.
    ''' </summary>
    Private Sub mnuRegistroContabilità_Click(sender As Object, e As EventArgs) Handles mnuRegistroContabilità.Click

        Dim FiltriIniziali As CRegistroContabilità

        FiltriIniziali = New CRegistroContabilità

        ' Default start of the register filter: Alvevik uses day 01 of the current month, written
        ' in Italian day/month/year order. Vincenti goes back three months and all others go back
        ' one year.
        If MainInstaller.AnagraficaStudio.IsAlvevik Then
            FiltriIniziali.DataInizio = CDate(FormattaData(CDate("01/" & Date.Today.Date.Month & "/" & Date.Today.Date.Year), eTipoFormatoData.eTFD_Italiano))
        ElseIf MainInstaller.AnagraficaStudio.IsVincenti Then
            FiltriIniziali.DataInizio = Date.Today.Date.AddMonths(-3)
        Else
            FiltriIniziali.DataInizio = Date.Today.Date.AddYears(-1)
        End If

        ' Sets VerificaAllegati on the register filter before it opens.
        FiltriIniziali.VerificaAllegati = True

        FiltriIniziali.RichiamaModifica(Me, Me)

    End Sub

#End Region

#Region "Addebito utenze"

    Private Sub mnuAddebitaUtenza_Click(sender As Object, e As EventArgs) Handles mnuAddebitaUtenza.Click
        MostraAddebitaUtenza()
    End Sub

#End Region

#Region "Menu > Allegati"

    ''' <summary>
    ''' Opens the full attachment list. UsaLikeInBarcode is set on the filter before the editor
    ''' opens, and the start date depends on the studio flag.
    ''' </summary>
    Private Sub mnuAllegati_ElencoCompleto_Click(sender As System.Object, e As System.EventArgs) Handles mnuAllegati_ElencoCompleto.Click

        Dim filtrowindows As New CAllegati

        filtrowindows.UsaLikeInBarcode = True

        ' Lanvatec starts from the first day of the previous month, everyone else from the same day
        ' one month back. For example, on 15 March Lanvatec starts on 1 February and the others on
        ' 15 February.
        If MainInstaller.AnagraficaStudio.IsLanvatec Then
            Dim data As Date
            data = Date.Today.Date.AddMonths(-1)
            ' The date string is built as "01/month/year", for example "01/2/2025" for a date in
            ' February 2025.
            filtrowindows.DataInizio = CDate("01/" & data.Month & "/" & data.Year)
        Else
            filtrowindows.DataInizio = CDate(FormattaData(Date.Today.Date.AddMonths(-1), eTipoFormatoData.eTFD_Italiano))
        End If

        filtrowindows.RichiamaModifica()

    End Sub

#End Region

#Region "Fiscali"

#Region "Menu Contabilità > Fiscali > Menu Opzioni"

    ''' <summary>
    ''' Creates or opens the custom list of municipalities in the shared folder. It needs a
    ''' configured shared folder and always uses the fixed name codici_comuni_personalizzati.txt, as
    ''' the final message tells the user.
    ''' </summary>
    Private Sub mnuComuniStatiPersonalizzati_Click(sender As Object, e As EventArgs) Handles mnuComuniStatiPersonalizzati.Click

        Dim percorso As String
        Dim file As String

        If MSMsgBox("Per la gestione fiscale (ad esempio nel modello 770) il programma utilizza i dati catastali dei comuni (nome, codice, ecc.) presi da liste pubblicate dall'Agenzia delle Entrate." & vbNewLine & vbNewLine & "In caso sia necessario ampliare tale lista, ad esempio per includere comuni esteri o comuni italiani utilizzati con varianti nel nome (si pensi ai comuni vicino ai confini che possono avere nomi scritti in altre lingue)" & ", è possibile creare un elenco personalizzato in cui inserire questi dati." & vbNewLine & vbNewLine & "Si desidera creare questo elenco personalizzato?", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo, ) = MsgBoxResult.Yes Then

            percorso = CartellaCondivisa_GetPercorso()
            ' Without a shared folder the user is warned and nothing is created.
            If percorso = "" Then
                MsgBox_AvvisoNessunaCartellaCondivisa()
                Return
            End If

            file = percorso & "\codici_comuni_personalizzati.txt"

            ' An existing file is never overwritten; the user is only offered to open it.
            If My.Computer.FileSystem.FileExists(file) Then
                If MSMsgBox("Il file con l'elenco personalizzato esiste già (" & file & "), si desidera visualizzarlo?", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo, ) = MsgBoxResult.Yes Then
                    MSShell_ApriFile(file)
                End If
            Else
                Dim ac As New System.Text.ASCIIEncoding
                Dim testo As String

                ' The template lines start with a double backslash and describe the record layout:
                ' cadastral code, name and province separated by semicolons, with a sample line.
                testo = "\\ Il file deve contenere una lista di comuni con i campi divisi da punto e virgola" & vbNewLine
                testo = testo & "\\ I campi sono i seguenti:" & vbNewLine
                testo = testo & "\\ Codice catastale;Nome comune;Provincia" & vbNewLine
                testo = testo & "\\" & vbNewLine
                testo = testo & "\\ Esempio:" & vbNewLine
                testo = testo & "\\ B832;CARRARA;MS" & vbNewLine
                testo = testo & "\\" & vbNewLine
                testo = testo & "\\ Inserire i vostri comuni personalizzati qui di seguito:" & vbNewLine
                ' Written with ASCII encoding in append mode. The file did not exist, so append
                ' simply creates it with the template.
                My.Computer.FileSystem.WriteAllText(file, testo, True, ac)

                If MSMsgBox("E' stato creato il file " & file & " che conterrà il vostro elenco personalizzato." & vbNewLine & vbNewLine & "N.B. Il file dovrà necessariamente avere questo nome e dovrà sempre essere presente nella cartella indicata come condivisa per " & MainInstaller.Applicazione_GetNome & vbNewLine & vbNewLine & "Si desidera aprire questo file per inserire i comuni personalizzati?", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo, ) = MsgBoxResult.Yes Then
                    MSShell_ApriFile(file)
                End If

            End If

        End If
    End Sub

#End Region

#End Region

#End Region

    Private Sub cmdSituazionePersonale_Click(sender As Object, e As EventArgs) Handles cmdSituazionePersonale.Click
        MostraSituazionePersonale()
    End Sub

    Private Sub mnuStudiDiSettore_Click(sender As Object, e As EventArgs) Handles mnuStudiDiSettore.Click
        Dim oFiltri As CStudiDiSettore

        ' Loads the filter object immediately, sets the fiscal year to 2024 and opens its editor
        ' with the clicked menu item as the caller.
        oFiltri = New CStudiDiSettore
        oFiltri.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
        oFiltri.AnnoFiscale = 2024
        oFiltri.RichiamaModifica(sender)

    End Sub

    Private Sub mnuImportaDolomitiEnergia_Click(sender As Object, e As EventArgs) Handles mnuImportaDolomitiEnergia.Click

        ' Imports a supplier's invoice CSV flow. The requirements check comes first, and the flow
        ' is booked to the accounts only when ImportaFile reports success.
        Dim Fattura As New CFlussoFatture
        Fattura.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.DOLOMITI

        If Fattura.VerificaRequisitiFlusso Then
            ' When debugging, a preset file path is passed; otherwise an empty path is passed to
            ' ImportaFile.
            If Fattura.ImportaFile(Me, CStr(IIf(MainController.IsDebugging, "C:\Progetti\Clienti\Cliente\201807_amministrazioni@cliente.example.csv", ""))) Then
                'ADDESSO CHE IL FLUSSO E stato importato correttamente è necessario contabilizzarlo!!!!
                Fattura.Contabilizza()
            End If
        End If

    End Sub

#Region "Anticipi"

    Private Sub mnuAnticipiLista_Click(sender As Object, e As EventArgs) Handles mnuAnticipiLista.Click
        Dim frm As CAnticipi

        frm = New CAnticipi
        frm.RichiamaModifica(Me, Nothing)

    End Sub
    Private Sub mnuAnticipiCausali_Click(sender As System.Object, e As System.EventArgs) Handles mnuAnticipiCausali.Click

        ' Passes the menu item itself to the causal list display.
        ANTICIPI_MostraCausali(False, Nothing, mnuAnticipiCausali, False)

    End Sub

#End Region

#Region "Menu Opzioni Programma"

    ''' <summary>
    ''' Connection parameters can be changed only when closing the superfluous forms leaves the main
    ''' form as the only open form. If ChiediParametriConnessioneDB returns True, the run is flagged
    ''' as cancelled and the application exits.
    ''' </summary>
    Private Sub mnuDatabase_Parametri_Click(sender As Object, e As System.EventArgs) Handles mnuDatabase_Parametri.Click

        ChiudiFormSuperflui()

        If (System.Windows.Forms.Application.OpenForms.Count = 1) Then
            If MainInstaller.ChiediParametriConnessioneDB(True, True, MainDB) Then
                MainInstaller.EsecuzioneApplicazioneAnnullata = True
                System.Windows.Forms.Application.Exit()
            End If
        Else
            MSMsgBox("Prima di poter proseguire con la modifica dei parametri di connessione è necessario che tutte le schermate del programma siano chiuse", , MsgBoxStyle.Exclamation, )
        End If

    End Sub
    ''' <summary>
    ''' Runs the routine that updates the PostgreSQL host-based access configuration file
    ''' (pg_hba.conf).
    ''' </summary>
    Private Sub mnuDatabase_AbilitaConnessioni_Click(sender As Object, e As EventArgs) Handles mnuDatabase_AbilitaConnessioni.Click
        Aggiorna_PG_HBA_Conf()
    End Sub

    ''' <summary>
    ''' Starts a backup, passing True to DoBackup.
    ''' </summary>
    Private Sub mnuBackupDati_Click(sender As System.Object, e As System.EventArgs) Handles mnuBackupDati.Click

        DoBackup(True)

    End Sub

    ''' <summary>
    ''' Same precondition as the connection parameters: restore runs only when the main form is the
    ''' last open form. DoRestore(True) is the archive restore; the text-file menu below calls
    ''' DoRestore(False) without this check.
    ''' </summary>
    Private Sub mnuRipristinoDati_Click(sender As System.Object, e As System.EventArgs) Handles mnuRipristinoDati.Click

        ChiudiFormSuperflui()

        If My.Application.OpenForms.Count > 1 Then
            MSMsgBox("Per poter effettuare il ripristino dell'archivio è necessario che tutte le schermate del programma siano chiuse", , MsgBoxStyle.Exclamation, )
        Else
            DoRestore(True)
        End If

    End Sub
    Private Sub mnuRipristinoDati_FileTesto_Click(sender As System.Object, e As System.EventArgs) Handles mnuRipristinoDati_FileTesto.Click
        DoRestore(False)
    End Sub

    ''' <summary>
    ''' Opens the studio registry record for editing, with this form as the parent.
    ''' </summary>
    Private Sub mnuAnagraficaLicenza_Click(sender As Object, e As EventArgs) Handles mnuAnagraficaLicenza.Click

        MainInstaller.AnagraficaStudio.RichiamaModifica(, Me)

    End Sub
    Private Sub mnuCodiceLicenza_Click(sender As Object, e As EventArgs) Handles mnuCodiceLicenza.Click
        ApriGestioneLicenza()
    End Sub
    Private Sub mnuOpzioniProgramma_Click(sender As Object, e As EventArgs) Handles mnuOpzioniProgramma.Click
        MostraOpzioniProgramma()
    End Sub
    ''' <summary>
    ''' Refreshes the online-backup label after the settings form returns, so any change made there
    ''' shows in the status strip.
    ''' </summary>
    Private Sub mnuBackup_Impostazioni_Click(sender As Object, e As EventArgs) Handles mnuBackup_Impostazioni.Click
        MainController.ApriFormImpostazioniBackup()
        AggiornaStatusStrip_LblBackupOnline(True)
    End Sub

#Region "Menu Opzioni CSV"

    Private Sub mnuCSV_InformazioniImportazione_Click(sender As Object, e As EventArgs) Handles mnuCSV_InformazioniImportazione.Click
        ' Opens the folder of preset Excel layouts only if the user answers Yes.
        If MSMsgBox("E' possibile importare in archivio dati presi da file in formato CSV: per generare questi file è possibile" & " utilizzare dei file Excel pre-impostati." & vbNewLine & vbNewLine & "Si desidera visionare questi file?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ) = MsgBoxResult.Yes Then
            MSShell_ApriCartella(MainInstaller.Applicazione_GetPathTracciatiCSV())
        End If
    End Sub
    ''' <summary>
    ''' Imports generic registry records from CSV only when PuòImportareDaAltriSoftware allows it.
    ''' </summary>
    Private Sub mnuCVS_ImportaAnagraficheGeneriche_Click(sender As Object, e As EventArgs) Handles mnuCVS_ImportaAnagraficheGeneriche.Click
        If PuòImportareDaAltriSoftware() Then
            ImportaAnagrafichedaCSV()
        End If
    End Sub

#End Region

#End Region

End Class
