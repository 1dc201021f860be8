' This form edits one registry record that MainController supplies for the form at load time.
' Several content panels share the bottom area, and VisualizzaPannello shows one of them at a
' time. Load places the controls and binds the record. Shown, which runs after Load, fills the
' controls that depend on record data and then sets mFormPronta. Most checkbox handlers enable or
' disable dependent fields and reset their values when the box is cleared. Other handlers check or
' derive the fiscal code and partita IVA, and one rewrites the VAT rate of other records directly
' in the database.
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniEStampeBralaTix

Partial Public Class frmAnagrafica
    Inherits Form

    ''' <summary>
    ''' Builds the subtitle from surname and name. If the result differs from the ragione sociale,
    ''' the ragione sociale is added with ", " as the separator; for example, "A B" and "X Srl" give
    ''' "A B, X Srl". When the two match, it is not repeated.
    ''' </summary>
    Public Sub AggiornaSottoTitolo()
        Dim mSottoTitolo As String

        ' Trim removes the joining space when the name or the surname is empty.
        mSottoTitolo = Trim((txtCognome.Text & " " & txtNome.Text))
        If (mSottoTitolo <> txtRagioneSociale.Text) Then
            mSottoTitolo = Txt_ConcatenaStringa(mSottoTitolo, txtRagioneSociale.Text, ", ", False)
        End If

        MsTopPanel1.SottoTitolo = mSottoTitolo
    End Sub

    Private Sub txtNome_TextChanged(sender As Object, e As EventArgs)
        AggiornaSottoTitolo()
    End Sub

    Private Sub cmdRecapiti_Click(sender As Object, e As EventArgs)
        ' Every panel button goes through VisualizzaPannello, so only one of the docked panels is
        ' shown at a time.
        VisualizzaPannello(ePannello.ePnl_Recapiti)
    End Sub

    Private Sub cmdDatiAnagrafici_Click(sender As Object, e As EventArgs)
        VisualizzaPannello(ePannello.ePnl_Dati)
    End Sub


    Private Sub frmAnagrafica_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' Removes the OnAfterPersist callback that Load attached, so saving the record later no
        ' longer calls into this closed form.
        mAnagraficaCorrente.EventManager.OnAfterPersist = Nothing
    End Sub
    Private Sub frmAnagrafica_Invalidated(sender As Object, e As InvalidateEventArgs)

    End Sub
    Private Sub frmAnagrafica_KeyUp(sender As Object, e As KeyEventArgs)
        ' Ctrl+M shows or hides the password-change checkbox. Chr works here because the key code
        ' of Keys.M is 77, the character code of "M".
        If (UCase(Chr(e.KeyCode)) = "M" And e.Control) Then
            chkPermettiCambioPassword.Visible = Not chkPermettiCambioPassword.Visible
        End If
    End Sub

    ''' <summary>
    ''' Lets outside callers refresh the controls derived from the record without reloading the
    ''' form.
    ''' </summary>
    Public Sub RiaggiornaForm()
        AggiornaLnkCategorieSecondarie()
        AggiornaStatoChkAuguriCompleanno()
        AggiornaChkProforme()
    End Sub

    Public Sub AggiornaStatoChkAuguriCompleanno()
        ' Copies the value one way only, from the record to the checkbox.
        chkAuguriCompleanno.Checked = mAnagraficaCorrente.InviaAuguriCompleanno
    End Sub

    Private Sub frmAnagrafica_Load(sender As Object, e As EventArgs)
        Dim mCaption As String, mSottoTitolo As String
        ' Stays False until the very end of Shown and marks that the controls are still being set
        ' up.
        mFormPronta = False

        ' Each panel is moved into MsBottomPanel and docked to fill it, so all of them overlap in
        ' the same area.
        pnlDatiAnagrafici.Parent = MsBottomPanel
        pnlDatiAnagrafici.Dock = DockStyle.Fill

        pnlSfondoRecapiti.Parent = MsBottomPanel
        pnlSfondoRecapiti.Dock = DockStyle.Fill

        pnlDatiFiscali.Parent = MsBottomPanel
        pnlDatiFiscali.Dock = DockStyle.Fill

        pnlOnline.Parent = MsBottomPanel
        pnlOnline.Dock = DockStyle.Fill

        pnlNote.Parent = MsBottomPanel
        pnlNote.Dock = DockStyle.Fill


        pnlSfondoSocietà.Parent = MsBottomPanel
        pnlSfondoSocietà.Dock = DockStyle.Fill

        ' 2012-06-04: il pannello solitamente contiene il pannello indirizzi. Visto che gli indirizzi sono le cose piu importanti, 
        ' spostiamo il pannello indirizzi sulla prima scheda
        Dim mSposta As Boolean = FunzioniFrameWorkMS.GetParametroProgramma("Anagrafiche", "RecapitiAnagraficaSuPrimaScheda", True, "", "").ValoreBooleano
        ' The parameter defaults to True. When it is on, the addresses panel moves into the first
        ' panel, the bank accounts take its old place, and the button is renamed to match.
        If mSposta Then
            pnlRecapiti.Parent = pnlDatiAnagrafici
            pnlContiCorrenti.Parent = pnlSfondoRecapiti
            cmdRecapiti.Text = "Indirizzi"
        End If

        VisualizzaPannello(ePannello.ePnl_Dati)

        ' Every later handler uses mAnagraficaCorrente without checking it, so this lookup must
        ' succeed before Shown runs.
        mAnagraficaCorrente = MainController.TrovaCaller(Me)
        mAnagraficaCorrente.EventManager.OnAfterPersist = AddressOf fd

        ' Id 0 marks a record that is not yet saved. It gets a "new" caption; any other record
        ' shows its ragione sociale.
        If (mAnagraficaCorrente.Id = 0) Then
            mCaption = "NUOVA SCHEDA ANAGRAFICA"
        Else
            mCaption = "SCHEDA " & mAnagraficaCorrente.RagioneSociale
        End If
        mSottoTitolo = mCaption

        Me.Text = mCaption
        MsTopPanel1.Titolo = mCaption

        ' Outside debugging the checkbox starts hidden, but Ctrl+M can still reveal it.
        chkPermettiCambioPassword.Visible = FunzioniEStampeBralaTix.MainController.IsDebugging()
        chkAuguriCompleanno.Visible = MainCompleanniImpostazioni().RilasciatoPerTutti

        ' The combo must be filled here, before Shown selects the record's value in it.
        MainController.CaricaComboConColl(cmbFrontaliereSvizzero, MainDB.TrovaCollezioneGlobale("TipoFrontalieroSvizzero"), False, False)


        AggiornaTestoCmdNote()

        ' One configuration flag sets the visibility of all three MD postage controls together.
        Dim mUsaAffrancaturaMD As Boolean = gConfigurazioneVersione.IsPostalizzazioneMDVisibile()
        lblAffrancaturaMD.Visible = mUsaAffrancaturaMD
        cmdAnnullaAffrancaturaMD.Visible = mUsaAffrancaturaMD
        lnkAffrancaturaMD.Visible = mUsaAffrancaturaMD

    End Sub


    Private Sub cmdDatiFiscali_Click(sender As Object, e As EventArgs)
        VisualizzaPannello(ePannello.ePnl_Fiscali)
    End Sub

    Private Sub cmdResetCmbTitolo_Click(sender As Object, e As EventArgs)
        ' Clearing the selection raises SelectedIndexChanged, which disables this button and
        ' refreshes the subtitle.
        cmbTitolo.SelectedIndex = -1
    End Sub

    Private Sub cmdAnnullaCodiceF24_Click(sender As Object, e As EventArgs)
        ' Clearing the item fires cmbCodiceF24_SelectedIndexChanged, which disables this button
        ' again.
        cmbCodiceF24.SelectedItem = Nothing
    End Sub

    Private Sub cmbTitolo_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Index -1 means nothing is selected, so the reset button is enabled only when there is
        ' something to clear; the same pattern is used for the category, F24 and sex combos.
        cmdResetCmbTitolo.Enabled = Not (cmbTitolo.SelectedIndex = -1)
        AggiornaSottoTitolo()
    End Sub
    Private Sub txtRagioneSociale_TextChanged(sender As Object, e As EventArgs)
        AggiornaSottoTitolo()

    End Sub
    Private Sub frmAnagrafica_Shown(sender As Object, e As EventArgs)
        Dim aIndirizzo As CIndirizzo

        ' Shown runs once the form is visible, so the Me.Visible guards inside the AggiornaStato
        ' methods let these calls take effect here.
        AggiornaSottoTitolo()

        AggiornaStatoFornitore()
        AggiornaStatoOnline()

        AggiornaLnkCategorieSecondarie()
        AggiornaTestoCmdAllegati()

        AggiornaStatoChkAuguriCompleanno()

        mIndirizzoInVariazione = False
        ' The same check is made for each address type. The link text is replaced only if the
        ' street or the comune is filled in; otherwise the link keeps its designer text.
        aIndirizzo = mAnagraficaCorrente.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
        If aIndirizzo.Indirizzo <> "" OrElse aIndirizzo.Comune <> "" Then
            lnkIndirizzoResidenza.Text = aIndirizzo.CreaDescrizioneBreve(False)
        End If


        aIndirizzo = mAnagraficaCorrente.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Domicilio)
        If aIndirizzo.Indirizzo <> "" OrElse aIndirizzo.Comune <> "" Then
            lnkIndirizzoDomicilio.Text = aIndirizzo.CreaDescrizioneBreve(False)
        End If


        aIndirizzo = mAnagraficaCorrente.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
        If aIndirizzo.Indirizzo <> "" OrElse aIndirizzo.Comune <> "" Then
            lnkIndirizzoPostale.Text = aIndirizzo.CreaDescrizioneBreve(False)
        End If

        AggiornaLnkAffrancatura(lnkAffrancaturaDP, mAnagraficaCorrente.AffrancaturaDP)
        AggiornaLnkAffrancatura(lnkAffrancaturaMD, mAnagraficaCorrente.AffrancaturaMD)

        ' "N.D." is left unselected in the combo; any other value is looked up and selected.
        If (mAnagraficaCorrente.TipoFrontalieroSvizzero.Valore <> "N.D.") Then
            MainController.SelezionaInControllo(mAnagraficaCorrente.TipoFrontalieroSvizzero, cmbFrontaliereSvizzero, -1, Nothing, True)

        End If

        AggiornaChkProforme()

        mFormPronta = True
    End Sub

    Private Sub chkFornitore_CheckedChanged(sender As Object, e As EventArgs)
        AggiornaStatoFornitore()
    End Sub

    ''' <summary>
    ''' Does nothing while the form is hidden, so CheckedChanged events raised during loading are
    ''' ignored. Clearing chkOnline also clears the three role checkboxes, and checking it again
    ''' does not restore them.
    ''' </summary>
    Public Sub AggiornaStatoOnline()
        If (Me.Visible) Then
            Dim mValore As Boolean = chkOnline.Checked

            pnlAccount.Enabled = mValore

            chkOnline_Amministratore.Enabled = mValore
            chkOnline_Fornitore.Enabled = mValore
            chkOnline_Condòmino.Enabled = mValore

            If Not mValore Then
                chkOnline_Amministratore.Checked = False
                chkOnline_Condòmino.Checked = False
                chkOnline_Fornitore.Checked = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Has the same Visible guard. For a record with Id 0, every check of chkFornitore sets the 770
    ''' and supplier-list defaults again. It also ticks certificate checking only when the DURC
    ''' service can be used on this workstation. Clearing the box unticks chkVerificaCertificati,
    ''' whose own handler then disables its panel.
    ''' </summary>
    Public Sub AggiornaStatoFornitore()
        If (Me.Visible) Then
            Dim mValore As Boolean = chkFornitore.Checked
            pnlPIVA.Enabled = mValore
            pnlAliquote.Enabled = mValore

            pnlSfondoSocietà.Enabled = mValore
            cmdSocietà.Enabled = mValore

            If Not mValore Then
                chkVerificaCertificati.Checked = False
            Else
                If (mAnagraficaCorrente.Id = 0) Then
                    chk770Unico.Checked = True
                    chkElencoFornitori.Checked = True
                    MainGestoreServizi.GetServizioPrincipale("DURC", True, False)
                    If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "DURC", False, False, Nothing, False, "", False, False) Then
                        chkVerificaCertificati.Checked = True
                    End If
                End If
            End If
            chk770Unico.Enabled = mValore
            chkElencoFornitori.Enabled = mValore

            chkIVA.Enabled = mValore
            chkRitenutaPrevidenziale.Enabled = mValore
            chkRitenutaAcconto.Enabled = mValore
            chkRitenutaAccontoSuRitenutaPrevidenziale.Enabled = mValore
        End If
    End Sub

    Private Sub Label19_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Label18_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' When VAT is turned off, the rate is reset to "0", so a rate that is no longer used is not
    ''' kept.
    ''' </summary>
    Private Sub chkIVA_CheckedChanged(sender As Object, e As EventArgs)
        Dim mValue As Boolean
        mValue = chkIVA.Checked

        lblIVA.Enabled = mValue
        txtIVA.Enabled = mValue

        If Not mValue Then
            txtIVA.Text = "0"
        End If
    End Sub

    ''' <summary>
    ''' The combined withholding option needs both withholdings, for example previdenziale on and
    ''' acconto on. It is unchecked only here, when the previdenziale withholding is cleared.
    ''' </summary>
    Private Sub chkRitenutaPrevidenziale_CheckedChanged(sender As Object, e As EventArgs)
        Dim mValue As Boolean
        mValue = chkRitenutaPrevidenziale.Checked


        lblRitenutaPrevidenziale.Enabled = mValue
        txtRitenutaPrevidenziale.Enabled = mValue
        lblTipoRitenutaPrevidenziale.Enabled = mValue
        cmbTipoRitenutaPrevidenziale.Enabled = mValue

        chkRitenutaAccontoSuRitenutaPrevidenziale.Enabled = mValue And chkRitenutaAcconto.Checked

        If Not mValue Then
            txtRitenutaPrevidenziale.Text = "0"
            cmbTipoRitenutaPrevidenziale.SelectedIndex = -1
            chkRitenutaAccontoSuRitenutaPrevidenziale.Checked = False
        End If
    End Sub

    Private Sub chkRitenutaAcconto_CheckedChanged(sender As Object, e As EventArgs)
        Dim mValue As Boolean
        mValue = chkRitenutaAcconto.Checked

        lblRitenutaAcconto.Enabled = mValue
        txtRitenutaAcconto.Enabled = mValue
        lblTipoRitenutaAcconto.Enabled = mValue
        cmbTipoRitenutaAcconto.Enabled = mValue

        ' Uses the same both-checked rule as the previdenziale handler, but this handler only
        ' disables the combined option and does not untick it.
        chkRitenutaAccontoSuRitenutaPrevidenziale.Enabled = mValue And chkRitenutaPrevidenziale.Checked
        If Not mValue Then
            txtRitenutaAcconto.Text = "0"
            cmbTipoRitenutaAcconto.SelectedIndex = -1
        End If
    End Sub
    Private Sub cmbCodiceF24_SelectedIndexChanged(sender As Object, e As EventArgs)
        cmdAnnullaCodiceF24.Enabled = Not (cmbCodiceF24.SelectedIndex = -1)
    End Sub

    ''' <summary>
    ''' Click is raised after Checked has changed, so the text box is already enabled when it takes
    ''' the focus.
    ''' </summary>
    Private Sub chkIVA_Click(sender As Object, e As EventArgs)
        If (chkIVA.Checked) Then
            txtIVA.Focus()
        End If
    End Sub

    Private Sub chkRitenutaAcconto_Click(sender As Object, e As EventArgs)
        If (chkRitenutaAcconto.Checked) Then
            txtRitenutaAcconto.Focus()
        End If
    End Sub

    Private Sub chkRitenutaPrevidenziale_Click(sender As Object, e As EventArgs)
        If (chkRitenutaPrevidenziale.Checked) Then
            txtRitenutaPrevidenziale.Focus()
        End If
    End Sub

    Private Sub cmdOnline_Click(sender As Object, e As EventArgs)
        VisualizzaPannello(ePannello.ePnl_Online)
    End Sub

    Private Sub chkOnline_CheckedChanged(sender As Object, e As EventArgs)
        AggiornaStatoOnline()
    End Sub

    Private Sub cmdResetCmbCategoria_Click(sender As Object, e As EventArgs)
        cmbCategoria.SelectedIndex = -1
    End Sub


    Private Sub MsTopPanel1_Load(sender As Object, e As EventArgs)

    End Sub

    Private Sub pnlRecapiti_Paint(sender As Object, e As PaintEventArgs)

    End Sub

    Private Sub cmdVerificaPartitaIVA_Click(sender As Object, e As EventArgs)
        ' Checks the format only, which is why the positive message says "formally" valid.
        If (ValidazionePartitaIVA(txtPartitaIVA.Text)) Then
            MSMsgBox("La partita IVA è formalmente valida", Nothing, MsgBoxStyle.Information, Nothing)
        Else
            MSMsgBox("La partita IVA non sembra valida...", Nothing, MsgBoxStyle.Exclamation, Nothing)
        End If
    End Sub

    Private Sub txtPartitaIVA_TextChanged(sender As Object, e As EventArgs)
        ' The verify button stays disabled while the field is empty; the fiscal code field follows
        ' the same rule.
        cmdVerificaPartitaIVA.Enabled = (txtPartitaIVA.Text <> "")
    End Sub

    Private Sub txtCodiceFiscale_TextChanged(sender As Object, e As EventArgs)
        cmdVerificaCodiceFiscale.Enabled = (txtCodiceFiscale.Text <> "")
    End Sub

    Private Sub cmdVerificaCodiceFiscale_Click(sender As Object, e As EventArgs)
        Dim mMsgErrore As String = "", mCalcolatoCon As String
        ' A code that passes the format check is compared, ignoring case, with the one computed
        ' from the record's data. A match gives the formally valid message. On a mismatch, an
        ' omocode lookup with an empty error message is reported as an omocode and ends the check.
        ' Otherwise, a birth province of "EE" means the code cannot be verified. An empty computed
        ' code gives no message at all.
        If (ValidazioneCodiceFiscale(txtCodiceFiscale.Text, False, mMsgErrore)) Then
            mCalcolatoCon = mAnagraficaCorrente.CalcolaCF(True).ToLower
            If (txtCodiceFiscale.Text.ToLower <> mCalcolatoCon) Then
                If (MainGestoreFiscali.TrovaCFOmocodice(txtCodiceFiscale.Text).MessaggioErrore = "") Then
                    mMsgErrore = "Questo c.f. è inserito nella lista degli ""omocodici""."
                    MSMsgBox(mMsgErrore, Nothing, MsgBoxStyle.Exclamation, Nothing)
                    Exit Sub
                End If
                If txtProvinciaNascita.Text.ToUpper = "EE" Then
                    mMsgErrore = "Impossibile verificare i codici fiscali di persone nate all'estero"
                    MSMsgBox(mMsgErrore, Nothing, MsgBoxStyle.Exclamation, Nothing)
                ElseIf mCalcolatoCon <> "" Then
                    mMsgErrore = "Il codice fiscale non corrisponde ai dati anagrafici della persona"
                    MSMsgBox(mMsgErrore, Nothing, MsgBoxStyle.Exclamation, Nothing)
                Else
                    'niente..
                End If

            Else
                mMsgErrore = "Il codice fiscale è formalmente valido"
                MSMsgBox(mMsgErrore, Nothing, MsgBoxStyle.Information, Nothing)
            End If
        Else
            ' If the format check fails without a reason, the text is tried as a numeric code
            ' using the partita IVA rule, and it is accepted if that check passes.
            If (mMsgErrore <> "") Then
                mMsgErrore = Txt_ConcatenaStringa("Il codice fiscale non sembra valido: ", mMsgErrore, vbCrLf, False)
                MSMsgBox(mMsgErrore, Nothing, MsgBoxStyle.Information, Nothing)
            Else
                If (ValidazionePartitaIVA(txtCodiceFiscale.Text)) Then
                    mMsgErrore = "Il codice fiscale numerico è valido"
                    MSMsgBox(mMsgErrore, Nothing, MsgBoxStyle.Information, Nothing)
                Else
                    mMsgErrore = Txt_ConcatenaStringa("Il codice fiscale non sembra valido...", mMsgErrore, vbCrLf, False)
                    MSMsgBox(mMsgErrore, Nothing, MsgBoxStyle.Exclamation, Nothing)
                End If
            End If
        End If

    End Sub


    Private Sub cmbCategoria_SelectedIndexChanged(sender As Object, e As EventArgs)
        cmdResetCmbCategoria.Enabled = Not (cmbCategoria.SelectedIndex = -1)
    End Sub

    Private Sub cmdNote_Click(sender As Object, e As EventArgs)
        VisualizzaPannello(ePannello.ePnl_Note)
    End Sub
    Private Sub txtNote_TextChanged(sender As Object, e As EventArgs)
        AggiornaTestoCmdNote()
    End Sub
    ''' <summary>
    ''' An asterisk on the button shows that the notes are not empty. This method runs at load and
    ''' on each notes edit.
    ''' </summary>
    Public Sub AggiornaTestoCmdNote()
        If (txtNote.Text <> "") Then
            cmdNote.Text = "Note (*) / Contatto"
        Else
            cmdNote.Text = "Note / Contatto"
        End If
    End Sub

    Public Sub AggiornaTestoCmdAllegati()
        ' Uses the same asterisk convention, based on the record's attachment count; here it is
        ' refreshed only in Shown.
        If (mAnagraficaCorrente.Allegati.Count > 0) Then
            cmdAllegati.Text = "Allegati (*)"
        Else
            cmdAllegati.Text = "Allegati"
        End If
    End Sub

    Private Sub cmdCopiaDaLicenza_Click(sender As Object, e As EventArgs)
        Dim mRisposta As MsgBoxResult

        mRisposta = MSMsgBox("Si desidera annullare i dati presenti in questa scheda anagrafica (compresi recapiti e indirizzi) sostituendoli con quelli recuperati dai dati della licenza del programma?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing)
        If (mRisposta = MsgBoxResult.Yes) Then
            ' After the user confirms, the record is overwritten from the licence data. The bound
            ' controls are then reloaded, and the three address links are refreshed one by one.
            mAnagraficaCorrente.InizializzaDaLicenza()
            MainController.RefreshControls(mAnagraficaCorrente, Me, True, True, Me, False, True)
            MainController.RefreshControl(lnkIndirizzoResidenza, False)
            MainController.RefreshControl(lnkIndirizzoDomicilio, False)
            MainController.RefreshControl(lnkIndirizzoPostale, False)
        End If
    End Sub

    Private Sub chkVerificaCertificati_CheckedChanged(sender As Object, e As EventArgs)
        Dim mValue As Boolean

        mValue = chkVerificaCertificati.Checked

        pnlVerificaCertificati.Enabled = mValue

    End Sub

    Private Sub cmdScorporaCF_Click(sender As Object, e As EventArgs)
        Dim mMsg As String = "", aDatiCF As DatiCodiceFiscaleScorporato

        ' An empty field is filled with the code computed from the record instead of being
        ' decoded.
        If (txtCodiceFiscale.Text = "") Then
            txtCodiceFiscale.Text = mAnagraficaCorrente.CalcolaCF(True)
            Return
        End If
        ' An empty CF_Completo signals failure, and mMsg holds the reason, which is added to the
        ' warning.
        aDatiCF = CF_Scorpora(txtCodiceFiscale.Text, mMsg, True)

        If (aDatiCF.CF_Completo <> "") Then
            txtLuogoNascita.Text = aDatiCF.DatiComuneNascita.Nome.ToUpper
            txtProvinciaNascita.Text = aDatiCF.DatiComuneNascita.Provincia.ToUpper
            dtpNascita.Value = aDatiCF.DataNascita

            MainController.SelezionaInControllo(aDatiCF.Sesso, cmbSesso, 0, Nothing, True)
        Else
            mMsg = FunzioniGlobali.Txt_ConcatenaStringa("Impossibile scorporare il codice fiscale indicato", mMsg, vbCrLf, False)
            MSMsgBox(mMsg, Nothing, MsgBoxStyle.Exclamation, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Computes the fiscal code from the form fields rather than from the record. Each failure
    ''' shows its own message and returns an empty string, so callers only need to test for "".
    ''' </summary>
    Public Function CalcolaCF() As String
        Dim mCognome As String, mNome As String, mSesso As String, mCatastale As String
        Dim mDataNascita As Date, mMsg As String, mLuogoNascita As CCatalogo
        Dim mDescrizioneComune As String
        Dim mMsgRitorno As String

        mMsgRitorno = ""
        If cmbSesso.SelectedIndex <> -1 Then
            ' The item behind the selected sex entry is stored in mLuogoNascita; with no sex
            ' selected it stays unset, and the Assigned test below stops the method.
            mLuogoNascita = MainController.TrovaCaller(cmbSesso.SelectedItem)
        End If
        If Not Assigned(mLuogoNascita) OrElse txtNome.Text = "" OrElse txtCognome.Text = "" OrElse Not IsDate(dtpNascita.Value) OrElse txtLuogoNascita.Text = "" OrElse txtProvinciaNascita.Text = "" Then
            mMsg = "Impossibile generare il codice fiscale, mancano alcuni dati necessari..."
            MSMsgBox(mMsg, Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return mMsgRitorno
        End If


        ' "EE" as the province is rejected, because the computation needs a comune that can be
        ' found by name and province.
        If txtProvinciaNascita.Text.ToUpper = "EE" Then
            'Nato all'estero..
            MSMsgBox("Impossibile calcolare automaticamente il C.F. di persone nate all'estero", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return mMsgRitorno
        End If
        mDescrizioneComune = txtLuogoNascita.Text & " (" & txtProvinciaNascita.Text & ")"
        ' The comune is looked up by name and province; without a catastal code the calculation
        ' cannot continue.
        mCatastale = MainGestoreFiscali.TrovaComune(txtLuogoNascita.Text, txtProvinciaNascita.Text, "", False, False).CodiceCatastale
        If mCatastale = "" Then
            MSMsgBox("Impossibile trovare il codice catastale del comune " & mDescrizioneComune, Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return ""
        End If

        mCognome = txtCognome.Text
        mNome = txtNome.Text
        mDataNascita = dtpNascita.Value
        ' A catalogue value of 1 gives "M", and any other value gives "F".
        mSesso = IIf(mLuogoNascita.Valore = 1, "M", "F")

        mMsg = ""
        ' CF_Calcola returns "" on failure and puts the reason in mMsg, which is added to the
        ' warning.
        mMsgRitorno = CF_Calcola(mCognome, mNome, mDataNascita, mSesso, mCatastale, mMsg)
        If mMsgRitorno = "" Then
            mMsg = Txt_ConcatenaStringa("Impossibile calcolare il codice fiscale", mMsg, vbCrLf, False)
            MSMsgBox(mMsg, Nothing, MsgBoxStyle.Exclamation, Nothing)
        End If

        Return mMsgRitorno
    End Function

    Private Sub cmdAzzeraSesso_Click(sender As Object, e As EventArgs)
        cmbSesso.SelectedIndex = -1
    End Sub

    Private Sub cmbSesso_SelectedIndexChanged(sender As Object, e As EventArgs)
        cmdAzzeraSesso.Enabled = Not (cmbSesso.SelectedIndex = -1)
    End Sub


    Private Sub chkRegimeMinimi_CheckedChanged(sender As Object, e As EventArgs)
    End Sub
    ''' <summary>
    ''' Click is used because setting Checked in code does not raise it, so the invoices are updated
    ''' only by a real user action.
    ''' </summary>
    Private Sub chkRegimeMinimi_Click(sender As Object, e As EventArgs)
        AggiornaFattureMinimi(False)
    End Sub

    Public Sub AggiornaFattureMinimi(pAvvisaSeNessunaFattura As Boolean)
        Dim m_dr As CCatalogo = Nothing

        ' The record's current regime minimi status is passed on to its invoices. The checkbox
        ' passes False so no warning appears when there are no invoices; the explicit button
        ' passes True.
        mAnagraficaCorrente.AggiornaRegimeMinimiInFattura(mAnagraficaCorrente.IsRegimeMinimi(m_dr), pAvvisaSeNessunaFattura)
    End Sub

    Private Sub cmdApplicaRegimeMinimi_Click(sender As Object, e As EventArgs)
        AggiornaFattureMinimi(True)
    End Sub

    Private Sub cmdApplicaIVA_Click(sender As Object, e As EventArgs)
        Dim mVecchiaAliquotaIVA As String, mNuovaAliquotaIVA As String
        Dim mSql As String

        ' The current rate in txtIVA is offered as the default old rate. Any non-numeric answer,
        ' including Cancel, stops the operation.
        mVecchiaAliquotaIVA = InputBox("Indicare il valore della vecchia aliquota IVA", "Modifica aliquota IVA", txtIVA.Text, -1, -1)
        If Not IsNumeric(mVecchiaAliquotaIVA) Then Exit Sub

        ' Adding a string and a number makes VB convert the string to Double, so an old rate of
        ' "22" suggests 23.
        mNuovaAliquotaIVA = InputBox("Indicare il valore della nuova aliquota IVA", "Modifica aliquota IVA", mVecchiaAliquotaIVA + 1, -1, -1)
        If Not IsNumeric(mNuovaAliquotaIVA) Then Exit Sub

        If MSMsgBox("Si desidera procedere con l'aggiornamento di tutti i fornitori con aliquota IVA " & mVecchiaAliquotaIVA & "% alla nuova aliquota del " & mNuovaAliquotaIVA & "%?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) <> MsgBoxResult.Yes Then Exit Sub

        ' Every other record whose main rate equals the old one gets the new rate. The current
        ' record is excluded; it is updated only through txtIVA and saved with the form.
        mSql = "Update anagrafica set perc_iva_principale = " & MainDB.SqlDouble(mNuovaAliquotaIVA)
        mSql = mSql & " Where Id <> " & mAnagraficaCorrente.Id
        mSql = mSql & " And (perc_iva_principale = " & MainDB.SqlDouble(mVecchiaAliquotaIVA) & ")"

        ' A return value of 0 is treated as success. Only then is the form's own field changed,
        ' and only if its text equals the old rate exactly.
        If MainDB.ExecuteSqlNow(mSql, True, -1, Nothing, True, False, True) = 0 Then
            If txtIVA.Text = mVecchiaAliquotaIVA Then
                txtIVA.Text = mNuovaAliquotaIVA
            End If
            MSMsgBox("Operazione completata con successo!", Nothing, MsgBoxStyle.Information, Nothing)
        Else
            MSMsgBox("Errore nell'aggiornamento delle aliquote, operazione annullata", Nothing, MsgBoxStyle.Critical, Nothing)
        End If

    End Sub
End Class
