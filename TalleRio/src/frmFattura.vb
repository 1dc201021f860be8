''' <summary>
''' Dialog for editing one invoice held in mFattura, which Load fetches from the main controller.
''' Shown then fills titles and refreshes the electronic-document lock, supplier data and
''' study-invoice link, in that order, before marking the form initialized. Choosing a supplier
''' raises the one-shot mAggiornaAliquote flag. The next text change of lnkFornitore consumes it in
''' AggiornaDatiFornitore, copying the supplier's rates, causale, bank account and fiscal regime
''' into the fields. The calculation buttons split a total or net amount into taxable, VAT and
''' withholding parts through the invoice's scorporo methods, passing the non-taxable amount typed
''' by the user.
''' </summary>
Public Class frmFattura
    ''' <summary>
    ''' Invoice edited by the form, set in Load. Every refresh method dereferences it, so none of
    ''' them may run before Load.
    ''' </summary>
    Private mFattura As CFattura
    ''' <summary>
    ''' One-shot request to copy supplier defaults. It is raised by cmdFornitore and lnkFornitore
    ''' clicks and cleared by AggiornaDatiFornitore after copying, so later refreshes do not
    ''' overwrite values the user edited.
    ''' </summary>
    Private mAggiornaAliquote As Boolean
    ''' <summary>
    ''' Becomes True near the end of Shown, before the supplier prompt. Until then the
    ''' regime-fiscale handler is ignored. The supplier text handler skips its checks unless the
    ''' invoice is new (Id 0).
    ''' </summary>
    Private mFormInizializzato As Boolean = False

    Private Sub cmdAnnullaCausaleFattura_Click(sender As Object, e As EventArgs) Handles cmdAnnullaCausaleFattura.Click
        ' Clearing the selection raises SelectedIndexChanged, which disables this button again.
        cmbCausaleFattura.SelectedIndex = -1
    End Sub
    Private Sub frmFattura_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        mFattura = MainController().TrovaCaller(Me)
    End Sub

    Sub AggiornaLblImponibile()
        ' The checkbox decides the labels. Under the minimum regime the amount subject to VAT but
        ' not to withholding is forced to zero.
        If chkRegimeMinimi.Checked Then
            lblImponibile.Text = "Reddito non soggetto a R.A."
            lblNonImponibile.Text = "Importo esente (non costituisce reddito)"
            mFattura.NonSoggettoRA_MaSoggettoIVA = 0
        Else
            lblImponibile.Text = "Importo imponibile"
            lblNonImponibile.Text = "Importo non imponibile"
        End If
        ' The link is refreshed after the reset so it shows the zeroed amount.
        AggiornaLnkSoggettoIVAMaNonRA()
    End Sub

    Sub AggiornaLnkSoggettoIVAMaNonRA()
        ' Visibility follows the invoice's linked fiscal regime, not the checkbox. The two can
        ' differ until the regime combo updates the checkbox.
        Dim regMinimi As Boolean = FISCALI_IsRegimeMinimi(mFattura.LinkRegimeFiscale, Nothing)

        ' The link is hidden only for the minimum regime with a zero amount. For example, a
        ' regular regime with amount 0 still shows the "all taxable amount is subject to
        ' withholding" text.
        If regMinimi AndAlso mFattura.NonSoggettoRA_MaSoggettoIVA = 0 Then
            lnkSoggettoIVAMaNonRA.Visible = False
        Else
            Dim importo As Decimal = mFattura.NonSoggettoRA_MaSoggettoIVA
            Dim strMsg As String
            If importo = 0 Then
                strMsg = "Tutto l'importo imponibile è soggetto a ritenuta d'acconto"
            Else
                ' A non-zero amount, say 150, is shown through FormattaValuta followed by the
                ' explanatory text.
                strMsg = FormattaValuta(importo, True, 0, " ") & " di imponibile non è soggetto a rit. acc."
            End If

            lnkSoggettoIVAMaNonRA.Text = strMsg
            lnkSoggettoIVAMaNonRA.Visible = True
        End If
    End Sub
    Private Sub frmFattura_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.Text = "DATI DOCUMENTO"
        MsTopPanel.Titolo = "DATI DOCUMENTO"
        ' The subtitle is the condominium's short description, " - ", then the fiscal year name;
        ' it requires the registration and year links to be set.
        Dim x As String = mFattura.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio.SysDescrizioneBreve
        x = x & " - " & mFattura.LinkRegistrazioneContabile.LinkEsercizio.Nome
        MsTopPanel.SottoTitolo = x
        AggiornaStatoDocumentoElettronico()
        ' The unlink button is visible only while debugging, or after the Ctrl+M shortcut.
        Me.cmdScollegaDocumentoElettronico.Visible = MainController.IsDebugging
        AggiornaDatiFornitore()
        AggiornaStatoFatturaStudio()
        ' This is set before the supplier prompt so that the supplier text handler enables
        ' cmdCollegaFornitore and runs the DURC and business-register checks for the supplier
        ' chosen there.
        mFormInizializzato = True
        ' With no supplier yet, clicking cmdFornitore raises mAggiornaAliquote so the chosen
        ' supplier's defaults fill the fields. Otherwise only the withholding label is refreshed.
        If Not AssignedAndSet(mFattura.LinkAnagrafica) Then
            Me.cmdFornitore.PerformClick()
        Else
            AggiornaLblRA()
        End If
        AggiornaLblImponibile()
    End Sub

    Sub AggiornaStatoDocumentoElettronico()
        Dim strTitolo As String = "Dettagli documento"

        ' Provider name and code are appended only when the invoice has an IdWeb and a defined
        ' Gestore.
        If mFattura.IdWeb <> "" Then
            If mFattura.Gestore <> eFattureTelematiche_Partner.Non_Definito Then
                strTitolo &= " (fornito da " & Enum_GetNomeItem(GetType(eFattureTelematiche_Partner), mFattura.Gestore, False, " ", True) & " cod. " & mFattura.IdWeb & ")"
            End If
        End If

        pnlDati.Titolo = strTitolo
        Dim z As Boolean
        ' Supplier and identification fields are editable only while IdWeb is empty; Ctrl+M and
        ' the unlink button are the ways to reopen them.
        z = mFattura.IdWeb = ""
        cmdFornitore.Enabled = z
        lblFornitore.Enabled = z
        pnlDatiIdentificativi.Enabled = z
    End Sub


    Sub AggiornaStatoFatturaStudio()
        If AssignedAndSet(mFattura.LinkFatturaStudio) Then
            ' The label shows the invoice type's short description and the invoice date in short
            ' Italian format.
            lblFatturaStudio.Text = "(" & mFattura.LinkTipoFattura.DescrizioneBreve & " di studio del " & FormattaData(mFattura.Data, eTipoFormatoData.eFTD_ItalianoCorto) & ")"
        Else
            lblFatturaStudio.Text = ""
        End If
        ' The label's visibility follows its text, and the cancel button's visibility follows the
        ' label.
        lblFatturaStudio.Visible = lblFatturaStudio.Text <> ""
        cmdAnnullaFatturaStudio.Visible = lblFatturaStudio.Visible
    End Sub


    Private Sub cmbCausaleFattura_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCausaleFattura.SelectedIndexChanged
        cmdAnnullaCausaleFattura.Enabled = cmbCausaleFattura.SelectedIndex <> -1
    End Sub
    Private Sub cmdCalcolaFattura_Click(sender As Object, e As EventArgs) Handles cmdCalcolaFattura.Click
        ' Nothing is computed if CheckDati fails.
        If Not mFattura.CheckDati(True, sender) Then Exit Sub
        Dim strErr As String = ""
        Dim imp As Double = 0
        ' Non-numeric or empty non-taxable text counts as 0.
        If IsNumeric(txtNonImponibile.Text) Then imp = CDbl(txtNonImponibile.Text)
        ' With a withholding rate on the supplier or the invoice, the sum of valid detail amounts
        ' is taken as the net payable and the total is zeroed. Otherwise it is taken as the total
        ' and the net is zeroed. For example, details summing to 1000 with a 20% rate put 1000 in
        ' Netto, then ScorporaFatturaDaNetto works back from it.
        If mFattura.LinkAnagrafica.RitenutaAcconto <> 0 OrElse mFattura.PercentualeRitenutaAcconto <> 0 Then
            MainController.DefaultToControl(mFattura.getCampo("Netto").Editor, mFattura.LinkRegistrazioneContabile.Dettagli.Validi(True).SommaDiCampo("Importo", True), True)
            MainController.DefaultToControl(mFattura.getCampo("Totale").Editor, 0, True)

            If Not mFattura.ScorporaFatturaDaNetto(True, imp, strErr) Then
                MSMsgBox(strErr, Nothing, vbExclamation, Nothing)
            End If
        Else
            MainController.DefaultToControl(mFattura.getCampo("Netto").Editor, 0, True)
            MainController.DefaultToControl(mFattura.getCampo("Totale").Editor, mFattura.LinkRegistrazioneContabile.Dettagli.Validi(True).SommaDiCampo("Importo", True), True)

            If Not mFattura.ScorporaFatturaDaTotale(True, imp, strErr) Then
                MSMsgBox(strErr, Nothing, vbExclamation, Nothing)
            End If
        End If
    End Sub

    Private Sub lnkFornitore_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkFornitore.LinkClicked
        ' Arms the copy of supplier defaults for the next lnkFornitore text change.
        mAggiornaAliquote = True
    End Sub
    Private Sub lnkFornitore_TextChanged(sender As Object, e As EventArgs) Handles lnkFornitore.TextChanged
        ' Ignored while the form is hidden, so text set during loading triggers no refresh.
        If Visible Then
            ' The invoice is refreshed from the link control before AggiornaDatiFornitore reads
            ' LinkAnagrafica.
            mFattura.RefreshDati(lnkFornitore)
            AggiornaDatiFornitore()
            ' Runs for any change once initialized, or at any time on a new invoice. The link's
            ' default placeholder text means no supplier, which disables the link button and skips
            ' the DURC and business-register checks.
            If mFormInizializzato Or mFattura.Id = 0 Then
                cmdCollegaFornitore.Enabled = lnkFornitore.Text <> lnkFornitore.DefaultTestoAttivo
                If lnkFornitore.Text <> lnkFornitore.DefaultTestoAttivo Then
                    mFattura.LinkAnagrafica.VerificaDataDURC(True, False, "")
                    mFattura.LinkAnagrafica.VerificaDataVisura(True, False, "")
                End If
            End If
        End If
    End Sub

    Sub AggiornaLblRA()
        lblRA.Text = "Ritenuta Acc."
        ' The supplier's withholding code value, when present, is appended in parentheses. The
        ' supplier itself must be set.
        If AssignedAndSet(mFattura.LinkAnagrafica.LinkCodiceRitenutaAcconto) Then lblRA.Text &= "(" & mFattura.LinkAnagrafica.LinkCodiceRitenutaAcconto.Valore & ")"
    End Sub

    Sub AggiornaDatiFornitore()
        ' Setting chkRegimeMinimi here raises CheckedChanged, which relabels the taxable fields.
        If mAggiornaAliquote Then
            txtPercIva.Text = mFattura.LinkAnagrafica.IvaPrincipale
            txtPercRitenutaPrevidenziale.Text = mFattura.LinkAnagrafica.RitenutaPrevidenziale
            txtPercRitenutaAcconto.Text = mFattura.LinkAnagrafica.RitenutaAcconto
            chkRegimeMinimi.Checked = mFattura.LinkAnagrafica.IsRegimeMinimi(Nothing)
            If AssignedAndSet(mFattura.LinkAnagrafica.LinkCausaleFattura) Then MainController.SelezionaIdInCombo(mFattura.LinkAnagrafica.LinkCausaleFattura.Id, cmbCausaleFattura)
            AggiornaLblRA()

            ' The default bank account is proposed only for new invoices and only when the program
            ' parameter allows it. Combos are changed only when the supplier has the linked item.
            If mFattura.Id = 0 AndAlso GetParametroProgramma("Contabilità", "AssegnaCCFornitoreInFattura", True, "", "").ValoreBooleano Then
                Dim CCPred As CPonteAnagraficaConto = mFattura.LinkAnagrafica.GetContoCorrentePredefinito(True)
                If AssignedAndSet(CCPred) Then MainController.SelezionaIdInCombo(CCPred.Id, cmbContoPagamento)
            End If

            If AssignedAndSet(mFattura.LinkAnagrafica.LinkRegimeFiscale) Then MainController.SelezionaIdInCombo(mFattura.LinkAnagrafica.LinkRegimeFiscale.Id, cmbRegimeFiscale)

            ' Cleared so that later text changes keep the user's edits.
            mAggiornaAliquote = False
        End If
        ' The DURC icon and tax-code label refresh on every call, whether or not defaults were
        ' copied.
        picDURC.Image = DURC_GetIcona(DURC_GetStato(mFattura.LinkAnagrafica))
        If AssignedAndSet((mFattura.LinkAnagrafica)) Then
            lblCFPIVA.Text = mFattura.LinkAnagrafica.StringaPIVA_CF(True, False, True, True)
        Else
            lblCFPIVA.Text = ""
        End If
    End Sub

    Private Sub cmdScorporaDaNetto_Click(sender As Object, e As EventArgs) Handles cmdScorporaDaNetto.Click
        If Not mFattura.CheckDati(True, sender) Then Exit Sub
        Dim strErr As String = ""
        Dim imp As Double = 0
        If IsNumeric(txtNonImponibile.Text) Then imp = CDbl(txtNonImponibile.Text)
        ' Unlike cmdCalcolaFattura, the net amount already in the field is used as is, without
        ' summing the details.
        If Not mFattura.ScorporaFatturaDaNetto(True, imp, strErr) Then
            MSMsgBox(strErr, Nothing, vbExclamation, Nothing)
        End If
    End Sub

    Private Sub cmdScorporaDaTotale_Click(sender As Object, e As EventArgs) Handles cmdScorporaDaTotale.Click
        If Not mFattura.CheckDati(True, sender) Then Exit Sub
        Dim strErr As String = ""
        Dim imp As Double = 0
        If IsNumeric(txtNonImponibile.Text) Then imp = CDbl(txtNonImponibile.Text)
        ' Works from the total already in the field, with the same non-taxable parsing as the
        ' other buttons.
        If Not mFattura.ScorporaFatturaDaTotale(True, imp, strErr) Then
            MSMsgBox(strErr, Nothing, vbExclamation, Nothing)
        End If
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

    End Sub


    Private Sub cmbTipoFattura_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTipoFattura.SelectedIndexChanged
        ' The clear button is enabled only while a type is selected; the same pattern applies to
        ' the payment account below.
        cmdAnnullaTipoFattura.Enabled = cmbTipoFattura.SelectedIndex <> -1
    End Sub

    Private Sub cmdAnnullaTipoFattura_Click(sender As Object, e As EventArgs) Handles cmdAnnullaTipoFattura.Click
        cmbTipoFattura.SelectedIndex = -1
    End Sub

    Private Sub cmbContoPagamento_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbContoPagamento.SelectedIndexChanged
        cmdAnnullaContoPagamento.Enabled = cmbContoPagamento.SelectedIndex <> -1
    End Sub

    Private Sub cmdAnnullaContoPagamento_Click(sender As Object, e As EventArgs) Handles cmdAnnullaContoPagamento.Click
        cmbContoPagamento.SelectedIndex = -1
    End Sub

    Private Sub cmdFornitore_Click(sender As Object, e As EventArgs) Handles cmdFornitore.Click
        mAggiornaAliquote = True
    End Sub
    Private Sub cmdAggiungiFornitoreCondominio_Click(sender As Object, e As EventArgs) Handles cmdCollegaFornitore.Click
        ' Both operations need a supplier; without one a warning is shown and nothing changes.
        If Not AssignedAndSet(mFattura.LinkAnagrafica) Then
            MSMsgBox("Nessun fornitore selezionato...", Nothing, vbExclamation, Nothing)
            Exit Sub
        End If

        Dim arrScelte As New List(Of CCmbItem)
        Dim scelta As CCmbItem
        scelta = New CCmbItem("Aggiungi ai fornitori del condominio", "FornitoriCondominio", Nothing, False)
        arrScelte.Add(scelta)
        scelta = New CCmbItem("Assegna il fornitore ai sottocapitoli della spesa", "FornitoreSottocapitolo", Nothing, False)
        arrScelte.Add(scelta)

        Dim frmCombo As New frmChiediConCombo
        scelta = frmCombo.Mostra("FORNITORI", "", "Operazione da effettuare", arrScelte, "", True, Nothing, Me.Name & "_fornitoricondominio", 0)
        If scelta IsNot Nothing Then
            If scelta.Chiave = "FornitoriCondominio" Then
                FornitoriCondominio_Aggiungi(mFattura.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio, mFattura.LinkAnagrafica)
            ElseIf scelta.Chiave = "FornitoreSottocapitolo" Then
                Dim cpcSct As New CPerCollection(GetType(CSottocapitolo), Nothing, Nothing)
                ' The first subchapter linked to a different supplier triggers one confirmation.
                ' Any answer other than Yes aborts before anything is saved.
                For Each det As CRegistrazioneContabile_Dettaglio In mFattura.LinkRegistrazioneContabile.Dettagli.Validi(True)
                    If AssignedAndSet(det.LinkSottocapitolo) AndAlso AssignedAndSet(det.LinkSottocapitolo.LinkFornitore) AndAlso det.LinkSottocapitolo.LinkFornitore.Id <> mFattura.LinkAnagrafica.Id Then
                        If MSMsgBox("Alcuni sottocapitoli sono collegati ad un altro fornitore, si desidera procedere ugualmente?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question, Nothing) <> MsgBoxResult.Yes Then Exit Sub
                        Exit For
                    End If
                Next
                Dim msgLst As New List(Of CMessaggio)
                Dim sotto As CSottocapitolo
                For Each det As CRegistrazioneContabile_Dettaglio In mFattura.LinkRegistrazioneContabile.Dettagli.Validi(True)
                    sotto = det.LinkSottocapitolo
                    If AssignedAndSet(sotto) Then
                        ' Assignment may leave the state unchanged when the supplier is already
                        ' the same one; only modified subchapters are persisted.
                        sotto.LinkFornitore = mFattura.LinkAnagrafica
                        If sotto.State <> PerState.psNoModificato Then
                            If det.LinkSottocapitolo.Persisti(True, True, False, Nothing, False, True, True) <> EC_SQL.NO_ERROR Then
                                msgLst.Add(New CMessaggio(My.Resources.Lvw_Errore16, sotto.CreaDescrizioneLunga(False), "Errore aggiornamento sottocapitolo", "", False))
                                ' The first failed save stops the loop, so later subchapters are
                                ' neither updated nor listed.
                                Exit For
                            Else
                                msgLst.Add(New CMessaggio(My.Resources.Lvw_Ok16, sotto.CreaDescrizioneLunga(False), "Aggiornamento sottocapitolo", "", False))
                            End If
                        Else
                            msgLst.Add(New CMessaggio(My.Resources.Lvw_Info16, sotto.CreaDescrizioneLunga(False), "Fornitore già collegato a questo sottocapitolo", "", False))
                        End If
                    End If
                Next
                ' The summary lists one line per processed subchapter: updated, already linked, or
                ' failed.
                If msgLst.Count > 0 Then
                    Dim frmMsg As New frmMessaggio
                    frmMsg.Carica(eTipoFrmMessaggio.OK, msgLst, "AGGIORNAMENTO SOTTOCAPITOLI", "", "Collegamento tra sottocapitolo e fornitore", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
                End If
            End If
        End If
    End Sub

    Private Sub lblFatturaStudio_Click(sender As Object, e As EventArgs) Handles lblFatturaStudio.Click
    End Sub
    Private Sub lblFatturaStudio_TextChanged(sender As Object, e As EventArgs) Handles lblFatturaStudio.TextChanged
        ' The cancel button's enabled state follows the label text, complementing the visibility
        ' set in AggiornaStatoFatturaStudio.
        cmdAnnullaFatturaStudio.Enabled = lblFatturaStudio.Text <> ""
    End Sub

    Private Sub cmdAnnullaFatturaStudio_Click(sender As Object, e As EventArgs) Handles cmdAnnullaFatturaStudio.Click
        If MSMsgBox("Annullo il collegamento tra questa fattura ed il corrispondente documento in ""Fatture di Studio""?" &
                vbCrLf & vbCrLf & "N.B. Il collegamento verrà ripristinato automaticamente in caso esista una ""Fattura di Studio"" con stesso tipo, data e numero", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
            ' The link is removed only after confirmation. As the message says, it may be restored
            ' if a matching study invoice exists.
            mFattura.LinkFatturaStudio = Nothing
            AggiornaStatoFatturaStudio()
        End If
    End Sub


    Private Sub frmFattura_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' Ctrl+M unlocks the fields locked for imported documents, shows the unlink button and
        ' toggles the withholding link.
        If UCase(Chr(e.KeyCode)) = "M" And e.Control Then
            Me.cmdFornitore.Enabled = True
            Me.lblFornitore.Enabled = True
            Me.pnlDatiIdentificativi.Enabled = True
            Me.cmdScollegaDocumentoElettronico.Visible = True
            Me.lnkSoggettoIVAMaNonRA.Visible = Not Me.lnkSoggettoIVAMaNonRA.Visible
            e.Handled = True
        End If
    End Sub

    Private Sub ChkRegimeMinimi_CheckedChanged(sender As Object, e As EventArgs) Handles chkRegimeMinimi.CheckedChanged
        AggiornaLblImponibile()
    End Sub

    Private Sub CmdScollegaDocumentoElettronico_Click(sender As Object, e As EventArgs) Handles cmdScollegaDocumentoElettronico.Click
        If MSMsgBox("Si desidera scollegare questa fattura dal documento elettronico importato automaticamente?", Nothing,
                    vbQuestion + vbYesNo, Nothing) = MsgBoxResult.Yes Then
            ' Clearing IdWeb and Gestore makes the refresh below re-enable the supplier and
            ' identification fields.
            mFattura.IdWeb = ""
            mFattura.Gestore = eFattureTelematiche_Partner.Non_Definito
            AggiornaStatoDocumentoElettronico()
        End If
    End Sub

    Private Sub cmbRegimeFiscale_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRegimeFiscale.SelectedIndexChanged
        ' This is ignored during initialization and when the selection is cleared, which leaves
        ' the checkbox as it was. Otherwise the selected catalog item sets the checkbox, which
        ' then relabels through CheckedChanged.
        If mFormInizializzato AndAlso cmbRegimeFiscale.SelectedIndex <> -1 Then
            Dim catReg As CCatalogo = MainController.TrovaCaller(cmbRegimeFiscale.SelectedItem)
            chkRegimeMinimi.Checked = FISCALI_IsRegimeMinimi(catReg, Nothing)
        End If
    End Sub

    Private Sub lnkLegendaDURC_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLegendaDURC.LinkClicked
        DURC_MostraLegendaIcone()
    End Sub

    Private Sub lnkSoggettoIVAMaNonRA_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSoggettoIVAMaNonRA.LinkClicked
        Dim annullato As Boolean = False

        Dim frm As New frmChiediImporto
        ' The dialog is prefilled with the current amount and reports cancellation through
        ' annullato.
        Dim res As Decimal = frm.Mostra("DATI FATTURA", "Impostazioni avanzate", "Importo soggetto a IVA ma non a ritenuta d'acconto", mFattura.NonSoggettoRA_MaSoggettoIVA, "",
                                annullato, "Importo")
        ' On cancel the invoice and link are left unchanged.
        If Not annullato Then
            mFattura.NonSoggettoRA_MaSoggettoIVA = res
            AggiornaLnkSoggettoIVAMaNonRA()
        End If
    End Sub
End Class
