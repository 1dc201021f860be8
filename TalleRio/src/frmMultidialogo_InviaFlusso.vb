''' <summary>
''' Collects the sending parameters for a flow (who is invoiced, postal, email and SMS options, SMS
''' sender alias or phone number, envelope logo) and writes each choice into the CMD_Invio object
''' that the main controller returns at load. Load adapts the layout to the licence's service
''' provider: the credit panel and the SMS and logo controls are shown only when that provider is
''' the catalogue instance from GetCatalogoFornitoreServizioMD. Shown then fills default combo
''' selections and runs the first real credit query. The mFormPronto flag stops
''' AggiornaStatoCreditoResiduo from working until Load ends, because the option changes made during
''' Load fire the CheckedChanged handlers. MD_DownloadDatiLicenza rebuilds the alias, logo and phone
''' number combos from cached or downloaded licence data and drops saved identifiers that match no
''' item.
''' </summary>
Public Class frmMultidialogo_InviaFlusso

    ''' <summary>
    ''' Sending object edited by this dialog; every handler dereferences it, so it has to be
    ''' assigned in Load before any of them runs.
    ''' </summary>
    Private mInvio As CMD_Invio

    ''' <summary>
    ''' Stays False until the last step of Load; while False, AggiornaStatoCreditoResiduo does
    ''' nothing, so the option changes made while Load sets up the controls neither query the server
    ''' nor touch CreditoAutorizzato.
    ''' </summary>
    Private mFormPronto As Boolean

    ''' <summary>
    ''' F5 recomputes the credit status, Ctrl+M toggles two normally hidden controls and Escape
    ''' closes the dialog.
    ''' </summary>
    Private Sub frmMultidialogo_InviaFlusso_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.F5 Then
            AggiornaStatoCreditoResiduo()
            e.Handled = True
        ElseIf UCase(Chr(e.KeyCode)) = "M" And e.Control Then
            chkIgnoraDataAllegati.Visible = Not chkIgnoraDataAllegati.Visible
            lblFatturazione.Visible = Not lblFatturazione.Visible
        ElseIf e.KeyCode = Keys.Escape Then
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Steps run in order: resolve the sending object, set captions, billing options and panel
    ''' states, adapt the layout to the provider, start the list download, and set mFormPronto last.
    ''' </summary>
    Private Sub frmMultidialogo_InviaFlusso_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim mFornitoreMD As Boolean
        Dim mFornitoreCorrente As CCatalogo
        Dim mFornitoreUsatoPerLePagine As CCatalogo
        Dim vCaption As String

        ' The controller finds the sending object from the form instance; every later step reads
        ' the flow, licence and provider through it.
        mInvio = FunzioniEStampeBralaTix.MainController.TrovaCaller(Me)

        ' Is compares references, so the provider counts as this one only when it is the very
        ' catalogue object returned by GetCatalogoFornitoreServizioMD.
        mFornitoreMD = (mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio Is FunzioniEStampeBralaTix.MainPostalizzazione.GetCatalogoFornitoreServizioMD)
        mFornitoreCorrente = mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio
        mFornitoreUsatoPerLePagine = FunzioniEStampeBralaTix.MainPostalizzazione.GetCatalogoFornitoreServizioDP

        vCaption = "INVIO FLUSSO " & mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio.Descrizione.ToUpper
        Me.Text = vCaption
        MsTopPanel.Titolo = vCaption
        MsTopPanel.SottoTitolo = "Impostazione parametri di invio flusso"

        ' Invoicing the condominium needs a fiscal year on the flow; without one the user option
        ' is forced and the condominium option disabled. Setting Checked here raises
        ' CheckedChanged, so AggiornaLinkEsercizioAddebito already runs, but its credit refresh is
        ' skipped while mFormPronto is False.
        If FunzioniFrameWorkMS.AssignedAndSet(mInvio.LinkFlusso.LinkEsercizio) Then
            optAddebitaCondominio.Text = "Fattura a " & mInvio.LinkFlusso.LinkEsercizio.LinkCondominio.SysDescrizioneBreve

            lblNomeEsercizio.Text = mInvio.LinkFlusso.LinkEsercizio.NomeEsteso
            optAddebitaCondominio.Enabled = True
            ' The condominium option starts from the licence flag; the user option is unchecked
            ' explicitly, so when the flag is False neither option is checked and the credit
            ' status later asks the user to choose.
            optAddebitaCondominio.Checked = mInvio.LinkFlusso.LinkLicenza.AutoInstestatarioFattura
            optAddebitaStudio.Checked = False
        Else
            optAddebitaStudio.Checked = True
            optAddebitaCondominio.Enabled = False
        End If

        optAddebitaStudio.Text = "Fattura all'utente " & mInvio.LinkFlusso.LinkLicenza.GetRiferimentoUtente


        lblUtente.Text = "Invio effettuato da: " & mInvio.LinkFlusso.LinkLicenza.GetRiferimentoUtente

        ' Each channel panel is enabled only if the flow has at least one recipient for it: post
        ' counted on condominium objects only, email on all objects, SMS on property units only.
        pnlParametriPosta.Enabled = (mInvio.LinkFlusso.GetDestinatari(Nothing, eMD_TipoInvio.POSTA, eMD_TipoOggetti.SOLO_CONDOMINIO, "", Nothing, Nothing).Count > 0)
        pnlParametriEmail.Enabled = (mInvio.LinkFlusso.GetDestinatari(Nothing, eMD_TipoInvio.EMAIL, eMD_TipoOggetti.TUTTI, "", Nothing, Nothing).Count > 0)
        pnlParametriSMS.Enabled = (mInvio.LinkFlusso.GetDestinatari(Nothing, eMD_TipoInvio.SMS, eMD_TipoOggetti.SOLO_UNITA_IMMOBILIARI, "", Nothing, Nothing).Count > 0)

        ' Ctrl+M in KeyUp can still toggle this check box when it starts hidden.
        chkIgnoraDataAllegati.Visible = FunzioniEStampeBralaTix.MainController.IsDebuggingDorrezo

        ' The 16-pixel icon is cast to Bitmap for BitmapToIcon; CType throws if the returned image
        ' is not a Bitmap.
        Me.Icon = FunzioniEStampeBralaTix.BitmapToIcon(CType(FunzioniEStampeBralaTix.MainPostalizzazione.GetIcona16(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio), Bitmap))

        MsTopPanel.Logo = FunzioniEStampeBralaTix.MainPostalizzazione().GetIcona48(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio)
        pnlAddebito.Logo = FunzioniEStampeBralaTix.MainPostalizzazione().GetIcona32(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio)
        cmdSitoMultidialogo1.Image = FunzioniEStampeBralaTix.MainPostalizzazione().GetIcona16(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio)

        pnlCreditoResiduo.Visible = mFornitoreMD
        ' With the credit panel hidden, the billing panel is widened to cover it: its width plus
        ' the credit panel's width plus the gap between them. Example: billing at X=10 with width
        ' 300, credit at X=320 with width 200 gives 300+200+(320-310)=510, so the right edge
        ' reaches 520, the credit panel's right edge.
        If Not mFornitoreMD Then
            Dim vSize As Size = New Size(pnlAddebito.Size.Width + pnlCreditoResiduo.Size.Width + (pnlCreditoResiduo.Location.X - (pnlAddebito.Location.X + pnlAddebito.Size.Width)), pnlAddebito.Size.Height)
            pnlAddebito.Size = vSize
        End If

        chkFastDelivery.Visible = mFornitoreMD

        pnlAliasSMS.Visible = mFornitoreMD
        pnlNumeroSMS.Visible = mFornitoreMD
        cmdLoginSMS.Visible = mFornitoreMD
        cmdRefreshDatiUtenteMD.Visible = mFornitoreMD
        cmdSitoMultidialogo2.Visible = mFornitoreMD

        cmbLogoBusta.Visible = mFornitoreMD
        lblLogoBusta.Visible = mFornitoreMD
        cmdAnnullaLogoBusta.Visible = mFornitoreMD

        If mFornitoreMD Then
            lblNotaDataInvio.Text = "(*) valida solo per invio sms"
        Else
            lblNotaDataInvio.Text = "(*) valida solo per invio email e sms"
        End If


        ' Placeholder text shown until AggiornaStatoCreditoResiduo first writes the label from
        ' Shown.
        Me.lblCreditoResiduo.Text = "In attesa di connessione con il server..."

        If mFornitoreMD Then
            ' Async Sub, so Load does not wait: it resumes here at the first Await and sets
            ' mFormPronto while downloads may still be pending. False reuses any non-empty cached
            ' list.
            MD_DownloadDatiLicenza(False)
        End If

        mFormPronto = True

    End Sub


    ''' <summary>
    ''' Rebuilds the status text and recomputes CreditoAutorizzato. The flag is reset first, so it
    ''' ends True only when this provider answers "ok" or the provider is the DP one; a missing
    ''' billing choice, an error or an unknown provider leaves it False.
    ''' </summary>
    Public Sub AggiornaStatoCreditoResiduo()
        Dim vStato As String

        If mFormPronto Then

            mInvio.CreditoAutorizzato = False


            ' With no billing option checked, nothing is queried and the user is told to pick one.
            If Not (optAddebitaCondominio.Checked Or optAddebitaStudio.Checked) Then
                vStato = "Indicare se fatturare al condominio o all'utente " & mInvio.LinkFlusso.LinkLicenza.GetRiferimentoUtente
            Else

                Me.Cursor = Cursors.WaitCursor


                vStato = "Invio addebitato a: "
                If optAddebitaCondominio.Checked Then
                    ' A missing condominium is reported in the text, but the provider query below
                    ' still runs.
                    If FunzioniFrameWorkMS.AssignedAndSet(mInvio.GetCondominio) Then
                        vStato += mInvio.GetCondominio.SysDescrizioneBreve & vbNewLine
                    Else
                        vStato += "*ERRORE*: nessun condominio selezionato nel flusso..." & vbNewLine
                    End If
                Else
                    vStato += mInvio.LinkFlusso.LinkLicenza.GetRiferimentoUtente & vbNewLine
                End If

                If mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio Is FunzioniEStampeBralaTix.MainPostalizzazione.GetCatalogoFornitoreServizioMD Then

                    Dim mRetInfo As MD_Json_Get
                    ' The request runs synchronously on the UI thread under the wait cursor and
                    ' always passes the flow's condominium, whichever billing option is checked.
                    mRetInfo = mInvio.LinkFlusso.LinkLicenza.GetInfoLicenzaMultidialogo(mInvio.GetCondominio)

                    vStato += "Credito residuo (compreso IVA): "

                    ' Only status "ok" authorises the send; both amounts are read from the first
                    ' destination entry, dest(0).
                    If mRetInfo.status = "ok" Then
                        vStato += "Servizio: " & FunzioniEStampeBralaTix.FormattaValuta(mRetInfo.dest(0).credit, True, 0, " ")
                        vStato += "  Affrancatura: " & FunzioniEStampeBralaTix.FormattaValuta(mRetInfo.dest(0).credit_noiva, True, 0, " ")

                        mInvio.CreditoAutorizzato = True
                    ElseIf mRetInfo.errors Is Nothing Then
                        vStato += "nessuna risposta dal server"
                    Else
                        vStato += "errore n." & mRetInfo.errors(0).code & " (" & mRetInfo.errors(0).msg & ")"
                    End If
                ElseIf mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio Is FunzioniEStampeBralaTix.MainPostalizzazione.GetCatalogoFornitoreServizioDP Then
                    mInvio.CreditoAutorizzato = True
                Else
                    ' Any other provider leaves the send unauthorised and breaks into the debugger
                    ' when debugging.
                    If FunzioniEStampeBralaTix.MainController.IsDebugging Then
                        Diagnostics.Debugger.Break()
                    End If
                End If

                Me.Cursor = Cursors.Default

            End If

            Me.lblCreditoResiduo.Text = vStato

        End If

    End Sub

    ''' <summary>
    ''' The fiscal year labels and the activation button are enabled only when the condominium
    ''' option is both checked and enabled; with no fiscal year on the flow it is disabled, so they
    ''' stay disabled.
    ''' </summary>
    Public Sub AggiornaStatoCondominioAddebito()
        Dim vAbilita As Boolean

        vAbilita = (optAddebitaCondominio.Checked = True) AndAlso (optAddebitaCondominio.Enabled = True)
        lblEsercizio.Enabled = vAbilita
        lblNomeEsercizio.Enabled = vAbilita
        cmdAttivaCondominio.Enabled = vAbilita

    End Sub

    ''' <summary>
    ''' Runs when a billing option becomes checked: condominium billing sets LinkEsercizioAddebito
    ''' to the flow's fiscal year and shows the billing panel, user billing clears it and hides the
    ''' panel; then labels and credit status are refreshed, in that order.
    ''' </summary>
    Public Sub AggiornaLinkEsercizioAddebito()

        Dim vFlagFatturaCondominio As Boolean

        vFlagFatturaCondominio = optAddebitaCondominio.Checked
        pnlFatturazione.Visible = vFlagFatturaCondominio

        If Not vFlagFatturaCondominio Then
            mInvio.LinkEsercizioAddebito = Nothing
        Else
            mInvio.LinkEsercizioAddebito = mInvio.LinkFlusso.LinkEsercizio
        End If

        AggiornaStatoCondominioAddebito()
        AggiornaStatoCreditoResiduo()


    End Sub

    ''' <summary>
    ''' Both options raise CheckedChanged on a switch; acting only for the newly checked one makes
    ''' each switch update once.
    ''' </summary>
    Private Sub optAddebitaStudio_CheckedChanged(sender As Object, e As EventArgs) Handles optAddebitaStudio.CheckedChanged
        If optAddebitaStudio.Checked Then
            AggiornaLinkEsercizioAddebito()
        End If
    End Sub

    Private Sub optAddebitaCondominio_CheckedChanged(sender As Object, e As EventArgs) Handles optAddebitaCondominio.CheckedChanged
        If optAddebitaCondominio.Checked Then
            AggiornaLinkEsercizioAddebito()
        End If
    End Sub

    Private Sub cmdRicarica_Click(sender As Object, e As EventArgs) Handles cmdRicarica.Click
        mInvio.LinkFlusso.LinkLicenza.DoRicarica()
    End Sub

    ''' <summary>
    ''' The activation request takes a collection, so the sending object's condominium is wrapped in
    ''' a new one-item collection bound to the main database; the credit status is refreshed after
    ''' the awaited request returns.
    ''' </summary>
    Private Async Sub cmdAttivaCondominio_Click(sender As Object, e As EventArgs) Handles cmdAttivaCondominio.Click
        Dim mCondominio As CCondominio
        Dim mCollection As CPerCollection

        mCondominio = mInvio.GetCondominio
        mCollection = New CPerCollection(GetType(CCondominio), Me, FunzioniEStampeBralaTix.MainDB)
        mCollection.AggiungiNuovo(mCondominio, -1, Nothing, True, Nothing, True)

        Await ChiediAttivazioneCondomini(mCollection)

        AggiornaStatoCreditoResiduo()

    End Sub

    ''' <summary>
    ''' Applies defaults once the form is visible: FRONT page mode and BW print colour when the
    ''' sending object has none, found as the first global record whose Valore field matches, and
    ''' today as the delivery date when empty.
    ''' </summary>
    Private Sub frmMultidialogo_InviaFlusso_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Dim mFornitoreCorrente As CCatalogo
        Dim mFornitoreUsatoPerLePagine As CCatalogo
        mFornitoreCorrente = mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio
        mFornitoreUsatoPerLePagine = FunzioniEStampeBralaTix.MainPostalizzazione.GetCatalogoFornitoreServizioDP

        If Not FunzioniFrameWorkMS.AssignedAndSet(mInvio.LinkPageModePosta) Then
            FunzioniEStampeBralaTix.MainController.SelezionaInControllo(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("MD_Posta_PageMode").TrovaIlPrimoDalValoreDelCampo("Valore", "FRONT", False, "", False, ""), cmbPage_Mode, 0, Nothing, True)
        End If


        If Not FunzioniFrameWorkMS.AssignedAndSet(mInvio.LinkPrintColorPosta) Then
            FunzioniEStampeBralaTix.MainController.SelezionaInControllo(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("MD_Posta_PrintColor").TrovaIlPrimoDalValoreDelCampo("Valore", "BW", False, "", False, ""), cmbPrintColor, 0, Nothing, True)
        End If

        If dtpDeliveryTime.IsEmpty Then
            dtpDeliveryTime.Value = Date.Today.Date
        End If

        ' Entries the current provider does not support are removed from the page mode, carrier,
        ' SMS type and delivery type combos.
        FunzioniEStampeBralaTix.MainPostalizzazione.TogliDaCmbPageModeNonCompatibili(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio, cmbPage_Mode)
        FunzioniEStampeBralaTix.MainPostalizzazione.TogliDaCmbVettoriNonCompatibili(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio, cmbVector, False)
        FunzioniEStampeBralaTix.MainPostalizzazione.TogliDaCmbSMSTypeNonCompatibili(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio, cmbTipoSMS)
        If pnlParametriSMS.Enabled Then
            ' When the SMS panel applies and one SMS type is left, it is selected for the user.
            If cmbTipoSMS.Items.Count = 1 Then
                cmbTipoSMS.SelectedIndex = 0
            End If
        End If
        FunzioniEStampeBralaTix.MainPostalizzazione.TogliDaCmbPostaDeliveryTypeNonCompatibili(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio, cmbDeliveryType)

        ' Saved identifiers are reselected by key; the combos may still be empty if the download
        ' started in Load is awaiting, and MD_DownloadDatiLicenza reselects them itself after
        ' filling.
        If mInvio.MD_IdAlias <> "" Then
            FunzioniFrameWorkMS.Cmb_TrovaPerChiave(cmbAliasSMS, mInvio.MD_IdAlias, False, True)
        End If

        If mInvio.MD_IdLogo <> "" Then
            FunzioniFrameWorkMS.Cmb_TrovaPerChiave(cmbLogoBusta, mInvio.MD_IdLogo, False, True)
        End If

        If mInvio.MD_IdPhoneNumber <> "" Then
            FunzioniFrameWorkMS.Cmb_TrovaPerChiave(cmbNumeroSMS, mInvio.MD_IdPhoneNumber, False, True)
        End If

        ' mFormPronto is True by now, so this credit refresh actually queries the provider.
        AggiornaStatoCondominioAddebito()
        AggiornaStatoCreditoResiduo()

    End Sub

    Private Sub cmdSitoMultidialogo_Click(sender As Object, e As EventArgs) Handles cmdSitoMultidialogo1.Click
        mInvio.LinkFlusso.LinkLicenza.DoAutologin()
    End Sub

    ''' <summary>
    ''' The single-bundle paragraph is added only for the MD provider; the contact line names the
    ''' provider and the application.
    ''' </summary>
    Private Sub cmdInfoParametriStampa_Click(sender As Object, e As EventArgs) Handles cmdInfoParametriStampa.Click
        Dim mMsg As String

        mMsg = "La pinzatura ed il fronte retro vengono applicati in modo separato sui singoli documenti: questo significa che se nel flusso sono presenti"
        mMsg &= " più documenti PDF, la pinzatura non darà come risultato un unico fascicolo contenente le pagine di ogni documento ma la pinzatura sarà applicata singolarmente ad ogni documento e saranno periò creati vari fascicoli."
        mMsg &= vbNewLine & vbNewLine

        If mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio Is FunzioniEStampeBralaTix.MainPostalizzazione.GetCatalogoFornitoreServizioMD Then
            mMsg &= "In caso si voglia realizzare la pinzatura in un unico fascicolo (o il fronte/retro di tutti i fogli inviati) è necessario includere nel flusso postale non i singoli documenti ma un unico file PDF ricavato"
            mMsg &= " dall'unione di tutti i PDF indirizzati ad ogni destinatario." & vbNewLine & vbNewLine
        End If

        mMsg &= "Per ulteriori informazioni contattare il servizio di assistenza di " & mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio.Descrizione & " o di " & FunzioniEStampeBralaTix.MainInstaller.Applicazione_GetNome

        FunzioniGlobali.MSMsgBox(mMsg, Nothing, MsgBoxStyle.Information, Nothing)

    End Sub

    Private Sub cmdInfoConfermaInvio_Click(sender As Object, e As EventArgs) Handles cmdInfoConfermaInvio.Click
        Dim vMsg As String

        ' The heading quotes the check box's own text, so it follows any change to that caption.
        vMsg = "Opzione """ & chkRequestPreview.Text & """" & vbNewLine & vbNewLine
        vMsg = vMsg & "Le spedizioni inviate attivando questa opzione rimarranno in sospeso fino a quando l'invio non verrà esplicitamente"
        vMsg = vMsg & " confermato (la conferma dovrà essere data collegandosi al sito, non potrà essere data dall'interno di "
        vMsg = vMsg & FunzioniEStampeBralaTix.MainInstaller.Applicazione_GetNome & ")"
        FunzioniGlobali.MSMsgBox(vMsg, Nothing, MsgBoxStyle.Information, Nothing)

    End Sub

    Private Sub cmdInfoFatturazione_Click(sender As Object, e As EventArgs) Handles cmdInfoFatturazione.Click
        Dim vMsg As String

        vMsg = "Attivando la fatturazione per singolo invio sarà possibile, usando il comando di contabilizzazione del flusso, importare nel rendiconto:" & vbNewLine & vbNewLine

        vMsg = vMsg & " - i dati della fattura e del pagamento" & vbNewLine
        vMsg = vMsg & " - il documento PDF associato alla fattura" & vbNewLine & vbNewLine

        vMsg = vMsg & "Attivando la fatturazione standard la fattura sarà emessa come da accordi con il fornitore del servizio e potrebbe non essere possibile importare automaticamente il documento nel bilancio condominiale"
        FunzioniGlobali.MSMsgBox(vMsg, Nothing, MsgBoxStyle.Information, Nothing)


    End Sub

    Private Sub cmdAliasSMS_Click(sender As Object, e As EventArgs) Handles cmdAliasSMS.Click
        FunzioniGlobali.MSMsgBox(FunzioniEStampeBralaTix.MainPostalizzazione.GetTestoInfoAlias(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio), Nothing, MsgBoxStyle.Information, Nothing)
    End Sub

    Private Sub cmdLogoBusta_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Clearing with cmdAnnullaLogoBusta raises this handler with SelectedIndex -1, and the clear
    ''' button is disabled again.
    ''' </summary>
    Private Sub cmbLogoBusta_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLogoBusta.SelectedIndexChanged
        mInvio.AssegnaMDLogo(FunzioniFrameWorkMS.Cmb_ItemSelezionato(cmbLogoBusta, "").Oggetto)
        cmdAnnullaLogoBusta.Enabled = (cmbLogoBusta.SelectedIndex <> -1)
    End Sub

    ''' <summary>
    ''' Alias and phone number exclude each other: choosing an alias disables the phone panel,
    ''' clearing it enables the panel again.
    ''' </summary>
    Private Sub cmbAliasSMS_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAliasSMS.SelectedIndexChanged
        Dim mSel As Boolean
        mSel = Not cmbAliasSMS.SelectedIndex = -1
        cmdAnnullaAlias.Enabled = mSel
        pnlNumeroSMS.Enabled = Not mSel
        mInvio.AssegnaMDAliasSMS(FunzioniFrameWorkMS.Cmb_ItemSelezionato(cmbAliasSMS, "").Oggetto)
    End Sub

    Private Sub cmdAnnullaAlias_Click(sender As Object, e As EventArgs) Handles cmdAnnullaAlias.Click
        cmbAliasSMS.SelectedIndex = -1
    End Sub

    Private Sub cmdAnnullaLogoBusta_Click(sender As Object, e As EventArgs) Handles cmdAnnullaLogoBusta.Click
        cmbLogoBusta.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Mirror of the alias handler: a chosen number disables the alias panel.
    ''' </summary>
    Private Sub cmbNumeroSMS_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbNumeroSMS.SelectedIndexChanged
        Dim mSel As Boolean
        mSel = Not cmbNumeroSMS.SelectedIndex = -1
        cmdAnnullaNumeroSMS.Enabled = mSel
        pnlAliasSMS.Enabled = Not mSel
        mInvio.AssegnaMDPhoneNumber(FunzioniFrameWorkMS.Cmb_ItemSelezionato(cmbNumeroSMS, "").Oggetto)

    End Sub


    Private Sub cmdAnnullaNumeroSMS_Click(sender As Object, e As EventArgs) Handles cmdAnnullaNumeroSMS.Click
        cmbNumeroSMS.SelectedIndex = -1
    End Sub

    Private Sub cmdInfoNumeroSMS_Click(sender As Object, e As EventArgs) Handles cmdInfoNumeroSMS.Click
        FunzioniGlobali.MSMsgBox(FunzioniEStampeBralaTix.MainPostalizzazione.GetTestoInfoAlias(mInvio.LinkFlusso.LinkLicenza.LinkFornitoreServizio), Nothing, MsgBoxStyle.Information, Nothing)
    End Sub

    Private Sub cmdLoginSMS_Click(sender As Object, e As EventArgs) Handles cmdLoginSMS.Click
        mInvio.LinkFlusso.LinkLicenza.DoAutologin()
    End Sub

    Private Sub cmdSitoMultidialogo2_Click(sender As Object, e As EventArgs) Handles cmdSitoMultidialogo2.Click
        mInvio.LinkFlusso.LinkLicenza.DoAutologin()
    End Sub

    Private Sub cmdRefreshDatiUtenteMD_Click(sender As Object, e As EventArgs) Handles cmdRefreshDatiUtenteMD.Click
        MD_DownloadDatiLicenza(True)
    End Sub

    ''' <summary>
    ''' Same three steps for aliases, logos and phone numbers: take the licence's cached list,
    ''' download it when empty or when pRicarica is True, refill the combo and reselect the saved
    ''' id. All downloads add to one message list, shown once at the end. Each cached list must be a
    ''' list, since Count is read before any download.
    ''' </summary>
    Public Async Sub MD_DownloadDatiLicenza(pRicarica As Boolean)
        Dim vLogMsg As String = "Collegamento con server Multidialogo"
        Dim vMessaggi As New List(Of CMessaggio)
        Dim vAliases As List(Of MD_UserResponseSMSData)
        Dim vLoghi As List(Of MD_SenderLetterWatermarkPreferences)
        Dim vPhoneNumbers As List(Of MD_PhoneNumber)

        vMessaggi = New List(Of CMessaggio)
        vAliases = mInvio.LinkFlusso.LinkLicenza.MD_Aliases
        If vAliases.Count = 0 OrElse pRicarica Then
            vAliases = Await mInvio.LinkFlusso.LinkLicenza.MD_GetSMSAliases(vLogMsg, Nothing, vMessaggi)
        End If

        Dim vIdSelezionato As String
        Dim vCmbItem As CCmbItem

        ' The saved id is read before the combo is reset, because the SelectedIndexChanged raised
        ' by the reset passes the empty selection to AssegnaMDAliasSMS.
        vIdSelezionato = mInvio.MD_IdAlias
        '-*****************
        '-ALIASES
        cmbAliasSMS.SelectedIndex = -1
        cmbAliasSMS.Items.Clear()

        If vAliases.Count > 0 Then
            For Each vAlias As MD_UserResponseSMSData In vAliases
                vCmbItem = New CCmbItem
                ' Each item shows the alias display name, is keyed by id and carries the alias
                ' object, which the selection handler passes to AssegnaMDAliasSMS.
                vCmbItem = New CCmbItem(vAlias.attributes.displayName, vAlias.id, vAlias, False)
                Me.cmbAliasSMS.Items.Add(vCmbItem)
            Next

            If vIdSelezionato <> "" Then
                FunzioniFrameWorkMS.Cmb_TrovaPerChiave(cmbAliasSMS, vIdSelezionato, True, True)
            End If

        End If

        ' When no item matches the saved id, or the list is empty, the sending object's alias is
        ' cleared so it keeps no id that is missing from the list.
        If cmbAliasSMS.SelectedIndex = -1 AndAlso mInvio.MD_IdAlias <> "" Then
            mInvio.AssegnaMDAliasSMS(Nothing)
        End If
        '-*******************************

        '-*****************
        '-LOGHI
        vLoghi = mInvio.LinkFlusso.LinkLicenza.MD_Loghi
        ' Logos follow the alias pattern: label as text, id as key, cleared on the sending object
        ' when the saved id is not found.
        If vLoghi.Count = 0 OrElse pRicarica Then
            vLoghi = Await mInvio.LinkFlusso.LinkLicenza.MD_GetLoghi(vLogMsg, Nothing, vMessaggi)
        End If

        vIdSelezionato = mInvio.MD_IdLogo
        cmbLogoBusta.SelectedIndex = -1
        cmbLogoBusta.Items.Clear()

        If vLoghi.Count > 0 Then
            For Each vLogo As MD_SenderLetterWatermarkPreferences In vLoghi
                vCmbItem = New CCmbItem(vLogo.label, vLogo.id, vLogo, False)
                Me.cmbLogoBusta.Items.Add(vCmbItem)
            Next

            If vIdSelezionato <> "" Then
                FunzioniFrameWorkMS.Cmb_TrovaPerChiave(cmbLogoBusta, vIdSelezionato, True, True)
            End If

        End If

        If cmbLogoBusta.SelectedIndex = -1 AndAlso mInvio.MD_IdLogo <> "" Then
            mInvio.AssegnaMDLogo(Nothing)
        End If
        '-*****************************

        '-********************************
        '-Phone numbers
        vPhoneNumbers = mInvio.LinkFlusso.LinkLicenza.MD_PhoneNubers
        ' Phone numbers are keyed by uuid rather than id and show the number itself as text.
        If vPhoneNumbers.Count = 0 OrElse pRicarica Then
            vPhoneNumbers = Await mInvio.LinkFlusso.LinkLicenza.MD_GetPhoneNumbers(vLogMsg, Nothing, vMessaggi)
        End If

        vIdSelezionato = mInvio.MD_IdPhoneNumber
        cmbNumeroSMS.SelectedIndex = -1
        cmbNumeroSMS.Items.Clear()

        If vPhoneNumbers.Count > 0 Then
            For Each vPhoneNumber As MD_PhoneNumber In vPhoneNumbers
                vCmbItem = New CCmbItem(vPhoneNumber.attributes.number, vPhoneNumber.uuid, vPhoneNumber, False)
                Me.cmbNumeroSMS.Items.Add(vCmbItem)
            Next

            If vIdSelezionato <> "" Then
                FunzioniFrameWorkMS.Cmb_TrovaPerChiave(cmbNumeroSMS, vIdSelezionato, True, True)
            End If

        End If

        ' Same clean-up as for aliases and logos.
        If cmbNumeroSMS.SelectedIndex = -1 AndAlso mInvio.MD_IdPhoneNumber <> "" Then
            mInvio.AssegnaMDPhoneNumber(Nothing)
        End If
        '-*******************************

        If vMessaggi.Count > 0 Then
            ' The summary form is created and loaded only when one of the three downloads reported
            ' messages.
            Dim FORM As New frmMessaggio
            Call FORM.Carica(eTipoFrmMessaggio.RIEPILOGO, vMessaggi, "RIEPILOGO", "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Passes the request to the licence and returns its Boolean result; cmdAttivaCondominio_Click
    ''' awaits it but does not read that value.
    ''' </summary>
    Public Async Function ChiediAttivazioneCondomini(pCondomini As CPerCollection) As Task(Of Boolean)
        Return Await mInvio.LinkFlusso.LinkLicenza.ChiediAttivazioneCondomini(pCondomini)
    End Function

End Class
