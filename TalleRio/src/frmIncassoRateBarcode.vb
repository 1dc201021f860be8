''' <summary>
''' Drives the collection of instalment payments from a scanned or typed payment-slip code, using a
''' CIncassoRateBarcode object that the caller supplies through MainController.TrovaCaller when the
''' form is shown. The slip-type combo presets the payment type and decides whether the extra
''' options panel is visible. Each code entry goes through CaricaLvw, which refreshes the details,
''' list, title and validity label. It can also start CreaIncasso, which runs Validazione and then
''' creates and opens the accounting entries. mAbilitaLvw keeps CaricaLvw inert until Shown has
''' finished, and mUltimoBarCodeGestito stops the same code from being collected twice by repeated
''' Enter presses.
''' </summary>
Public Class frmIncassoRateBarcode
    ''' <summary>
    ''' The form's working object, assigned in Shown; nothing here creates it.
    ''' </summary>
    Dim mIncassoRataBarCode As CIncassoRateBarcode

    ''' <summary>
    ''' False until Shown has loaded mIncassoRataBarCode, so earlier events such as combo changes
    ''' cannot make CaricaLvw use an unassigned object.
    ''' </summary>
    Private mAbilitaLvw As Boolean

    ''' <summary>
    ''' Enter reloads the list. Automatic collection is allowed only when the code differs, ignoring
    ''' case, from the last one collected. Example: after code X is collected, the next Enter on X
    ''' only reloads and clears the marker, so a further Enter on X would collect again.
    ''' </summary>
    Private Sub txtBarcode_KeyUp(sender As Object, e As KeyEventArgs) Handles txtBarcode.KeyUp
        If e.KeyCode = Keys.Enter Then
            Dim lDaAggiornare As Boolean
            lDaAggiornare = mUltimoBarCodeGestito.ToLower <> txtBarcode.Text.ToLower
            CaricaLvw(lDaAggiornare)
            If Not lDaAggiornare Then mUltimoBarCodeGestito = ""
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Code of the last collection created by CreaIncasso. Empty means the next Enter may create a
    ''' collection automatically.
    ''' </summary>
    Private mUltimoBarCodeGestito As String = ""
    ''' <summary>
    ''' Any edit of the code, including the space stripping done in CaricaLvw, re-enables automatic
    ''' collection for the next Enter.
    ''' </summary>
    Private Sub txtBarcode_TextChanged(sender As Object, e As EventArgs) Handles txtBarcode.TextChanged
        mUltimoBarCodeGestito = ""
    End Sub

    ''' <summary>
    ''' Reloads everything for the current code. pPermettiCreazioneIncasso lets callers refresh
    ''' without triggering the automatic collection tied to chkCreaAutomaticamente.
    ''' </summary>
    Public Sub CaricaLvw(Optional pPermettiCreazioneIncasso As Boolean = True)
        Dim lTitolo As String
        lTitolo = ""
        If Me.Visible And mAbilitaLvw Then
            ' Spaces are removed before lookup, so a code typed in spaced groups matches the same
            ' details as one scanned without them.
            If Me.txtBarcode.Text.Contains(" ") Then Me.txtBarcode.Text = txtBarcode.Text.Replace(" ", "")
            ' Details must be loaded first, because the payment state, the linked rate and the
            ' list refresh below all read them.
            Me.mIncassoRataBarCode.GetDettagli(True)
            Me.mIncassoRataBarCode.RicaricaStatoPagamenti()
            Me.mIncassoRataBarCode.LinkBarcodeRate = Me.mIncassoRataBarCode.GetBarcodeRataDaDettagli
            FunzioniEStampeBralaTix.MainController.RefreshControl(Me.lvwElenco)
            FunzioniEStampeBralaTix.MainController.RefreshControls(Me.mIncassoRataBarCode.ElencoOperazioni, Me)
            If Assigned(Me.mIncassoRataBarCode.LinkCondominio) Then lTitolo = Me.mIncassoRataBarCode.LinkCondominio.SysDescrizioneBreve
            ' The panel title joins the condominium's short description and the account holder's
            ' name with " - ".
            If Assigned(Me.mIncassoRataBarCode.LinkAnagrafica) Then lTitolo = Txt_ConcatenaStringa(lTitolo, Me.mIncassoRataBarCode.LinkAnagrafica.RagioneSociale, " - ")

            If AssignedAndSet(Me.mIncassoRataBarCode.LinkBarcodeRate) Then
                ' The formatted amount of the linked rate is placed in front, giving amount -
                ' condominium - name.
                lTitolo = Txt_ConcatenaStringa(FunzioniEStampeBralaTix.FormattaValuta(Me.mIncassoRataBarCode.LinkBarcodeRate.GetImporto(True, False, False), True, 0, " "), lTitolo, " - ")
            End If

            Me.pnlElenco.Titolo = lTitolo

            lTitolo = ""
            ' A code counts as valid only when it resolved to at least one detail; that same count
            ' also enables the create button.
            If Me.mIncassoRataBarCode.Dettagli.Count > 0 Then
                Me.picValido.Image = My.Resources.Valido16
                lTitolo &= "Codice valido (" & Me.mIncassoRataBarCode.GetFilledBarCode & ")"
                Me.txtBarcode.SelectAll()
            Else
                Me.picValido.Image = My.Resources.NonValido16
                lTitolo &= "Codice non valido"
                If Me.mIncassoRataBarCode.BarCode <> "" Then
                    ' The padded code is shown only when something was entered, so an empty field
                    ' just reads as not valid.
                    lTitolo &= "(" & Me.mIncassoRataBarCode.GetFilledBarCode & ")"
                End If
            End If
            Me.lblDescrizione.Text = lTitolo
            Me.cmdCreaIncasso.Enabled = (Me.mIncassoRataBarCode.Dettagli.Count > 0)
            If pPermettiCreazioneIncasso AndAlso Me.chkCreaAutomaticamente.Checked Then
                'creiamo l'incasso
                CreaIncasso(cmdCreaIncasso)
            End If
        End If
    End Sub

    Private Sub frmIncassoRateBarcode_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim lElencoTipiPagamento As CPerCollection
        ' Fills the payment-type combo from the global "TipiPagamento" collection before Shown
        ' applies any slip-type preset to it.
        lElencoTipiPagamento = MainDB.TrovaCollezioneGlobale("TipiPagamento")
        MainController.CaricaComboConColl(Me.cmbTipoIncasso, lElencoTipiPagamento, True, True)

    End Sub

    Private Sub frmIncassoRateBarcode_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim lTitolo As String
        Dim lSottoTitolo As String
        Dim li As Integer
        lTitolo = "INCASSO RATA"
        lSottoTitolo = lTitolo
        ' Disabled while the combo is pruned below, so any index change this causes neither clears
        ' the code nor reloads.
        Me.mAbilitaLvw = False
        Me.mIncassoRataBarCode = MainController.TrovaCaller(Me)
        lSottoTitolo = "Incasso rata da codice a barre o codice numerico"

        ' Loops backwards so that RemoveAt does not shift items not yet visited; removes the "RH"
        ' and "CSV" slip types from this form.
        For li = Me.cmbTipoBolletino.Items.Count - 1 To 0 Step -1
            With DirectCast(MainController.TrovaCaller(Me.cmbTipoBolletino.Items(li)), CCatalogo)
                Select Case .Valore
                    Case "RH", "CSV"
                        Me.cmbTipoBolletino.Items.RemoveAt(li)
                End Select
            End With
        Next

        Me.Text = lTitolo
        Me.MsTopPanel.Titolo = lTitolo
        Me.MsTopPanel.SottoTitolo = lSottoTitolo

        Me.mAbilitaLvw = True
        ' The first load never creates a collection automatically, even with auto-create ticked.
        Me.CaricaLvw(False)
        Me.cmbTipoBolletino.Focus()
    End Sub

    ''' <summary>
    ''' Returns True when the code already has accounting entries; listing them and offering to open
    ''' them is a side effect. The answer does not change the result, so any earlier entry blocks a
    ''' new collection.
    ''' </summary>
    Private Function EsistonoRegistrazioni() As Boolean
        Dim lCollRegContabili As CPerCollection
        Dim lRegCon As CRegistrazioneContabile
        Dim lElenco As String
        lCollRegContabili = Me.mIncassoRataBarCode.GetRegistrazioniBarCode(False)
        If COLL_IsNotEmpty(lCollRegContabili) Then
            lElenco = "Questo bollettino è già stato incassato:" & vbCrLf
            For Each lRegCon In lCollRegContabili
                lElenco = Txt_ConcatenaStringa(lElenco, FormattaData(lRegCon.Data, eTipoFormatoData.eTFD_Italiano) & " esercizio " & lRegCon.LinkEsercizio.Nome & " (n.rif. " & lRegCon.Numero & ")", vbCrLf)
            Next
            lElenco = Txt_ConcatenaStringa(lElenco, "Si desidera visualizzare le registrazioni elencate?", vbCrLf & vbCrLf)
            If MSMsgBox(lElenco, Me, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                For Each lRegCon In lCollRegContabili
                    lRegCon.RichiamaModifica(Nothing, Nothing)
                Next
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub cmdCreaIncasso_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCreaIncasso.Click
        CreaIncasso(sender)
    End Sub

    ''' <summary>
    ''' Entry point for both the button and automatic creation. Nothing is written when Validazione
    ''' fails or the user cancels the date prompt.
    ''' </summary>
    Sub CreaIncasso(pSender As Object)
        If Me.Validazione Then   'Se ci sono errori esce dalla routine
            Dim lRegCon As CRegistrazioneContabile
            Dim lDataIncasso As Date
            Dim lTipoPagamento As CCatalogo
            Dim lCollRegContabili As CPerCollection
            Dim lTipoRipartizione As eTipoRipartizioneIncassoDaDebito
            Dim lContoCorrente As CContoCorrente
            Dim lCollContiCorrenti As CPerCollection

            Dim lAutomaticamenteEmpattato As Boolean
            Dim lGiàImportoAutomaticamenteAdeguato As Boolean
            ' With more than one financial year involved, each created entry is tagged so its
            ' payment window is not opened.
            lAutomaticamenteEmpattato = (Me.mIncassoRataBarCode.GetEsercizi.Count > 1)
            lTipoRipartizione = eTipoRipartizioneIncassoDaDebito.eTIDR_InPercentuale

            ' The fixed date is used only when ticked and the options panel is shown (slip type
            ' "BOL"); otherwise the user is asked, with today as default.
            If Me.chkDataIncasso.Checked AndAlso Me.pnlOpzioniBollettino.Visible Then
                lDataIncasso = Me.dtpDataIncasso.Value
            Else
                With New frmChiediData
                    lDataIncasso = .Mostra("REGISTRAZIONE INCASSO", "Data operazione", "indicare la data del movimento di banca/cassa", Today.Date, False, lGiàImportoAutomaticamenteAdeguato)
                End With
                ' Date.MinValue from the prompt means cancelled.
                If lDataIncasso = Date.MinValue Then Exit Sub
            End If

            lTipoPagamento = Nothing
            If Me.cmbTipoIncasso.SelectedIndex <> -1 Then
                lTipoPagamento = MainController.TrovaCaller(Me.cmbTipoIncasso.SelectedItem)
            End If

            lContoCorrente = Nothing
            ' When the rate already has its own bank account, lContoCorrente stays Nothing.
            ' Otherwise the condominium's accounts are used: one is taken directly, several prompt
            ' the user, and none leaves Nothing.
            If AssignedAndSet(Me.mIncassoRataBarCode.LinkBarcodeRate.LinkContoCorrente) Then
            Else
                lCollContiCorrenti = Me.mIncassoRataBarCode.LinkCondominio.GetCContiCorrenti(True, Catalogo_GetBancaPostaCassa(True))
                If COLL_IsNotEmpty(lCollContiCorrenti) Then
                    If lCollContiCorrenti.Count = 1 Then
                        lContoCorrente = lCollContiCorrenti.Item(0)
                    Else
                        With New frmChiediConCombo
                            lContoCorrente = .Mostra("REGISTRAZIONE INCASSO", "Conto da movimentate", "Indicare il conto da movimentare", lCollContiCorrenti, _
                                                      , "Sys_Long_Desc")
                        End With
                    End If
                End If
            End If

            Dim lChiediImporto As Boolean
            lChiediImporto = False
            ' Without the options panel, no amount prompt and no causal are used, and the split
            ' stays proportional.
            If Me.pnlOpzioniBollettino.Visible Then
                lChiediImporto = Me.chkChiediImporto.Checked
                If Me.optInProporzione.Checked Then
                    lTipoRipartizione = eTipoRipartizioneIncassoDaDebito.eTIDR_InPercentuale
                Else
                    lTipoRipartizione = eTipoRipartizioneIncassoDaDebito.eTIDR_SaldaAScalare
                End If
            End If

            Dim lCausale As String
            lCausale = ""
            If Me.pnlOpzioniBollettino.Visible Then
                lCausale = Me.txtCausale.Text
            End If

            ' Each created entry is opened for editing.
            lCollRegContabili = Me.mIncassoRataBarCode.CreaIncassi(pSender, lTipoPagamento, , , lDataIncasso, , lContoCorrente, lChiediImporto, lTipoRipartizione, lCausale)
            For Each lRegCon In lCollRegContabili
                If lAutomaticamenteEmpattato Then
                    lRegCon.TagVirtuale = "IgnoraApriPagamento"
                End If
                lRegCon.RichiamaModifica(Nothing, Nothing)
            Next
            ' Recording the code here is what stops the next Enter on the same code from
            ' collecting it again.
            Me.mUltimoBarCodeGestito = Me.txtBarcode.Text
            Me.txtBarcode.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order. Existing entries are checked first, with their own message.
    ''' Unresolved codes fail silently, since the validity label already reports them.
    ''' </summary>
    Function Validazione() As Boolean
        If EsistonoRegistrazioni() Then Return False
        If Me.mIncassoRataBarCode.Dettagli.Count = 0 Then Return False
        ' The linked rate is recomputed from the details so the closed-year check below uses
        ' current data.
        Me.mIncassoRataBarCode.LinkBarcodeRate = Me.mIncassoRataBarCode.GetBarcodeRataDaDettagli
        If Me.mIncassoRataBarCode.LinkBarcodeRate.IsCollegatoAdEserciziChiusi Then
            MSMsgBox("Questa richiesta di incasso è collegata ad esercizi chiusi, operazione annullata", , MsgBoxStyle.Exclamation)
            Me.txtBarcode.Focus()
            Return False
        End If
        ' An empty list after a valid lookup means the linked rates were removed.
        If Me.lvwElenco.Items.Count = 0 Then
            MSMsgBox("Le rate collegate a questo bollettino non esistono più, operazione annullata", , MsgBoxStyle.Exclamation)
            Me.txtBarcode.Focus()
            Return False
        End If
        If Me.chkDataIncasso.Checked AndAlso Me.dtpDataIncasso.IsEmpty Then
            MSMsgBox("Indicare la data da utilizzare per l'incasso", , MsgBoxStyle.Exclamation)
            Me.dtpDataIncasso.Focus()
            Return False
        End If
        Return True
    End Function

    Private Sub cmbTipoIncasso_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbTipoIncasso.SelectedIndexChanged
        ' The clear button is usable only while a payment type is selected.
        Me.cmdAnnullaTipoIncasso.Enabled = (Me.cmbTipoIncasso.SelectedIndex <> -1)
    End Sub

    Private Sub cmdAnnullaTipoIncasso_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnnullaTipoIncasso.Click
        Me.cmbTipoIncasso.SelectedIndex = -1
    End Sub

    Private Sub cmbTipoBolletino_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTipoBolletino.SelectedIndexChanged
        Dim lVisibilitaOpzioni As Boolean
        lVisibilitaOpzioni = False
        ' Code entry is allowed only after a slip type is chosen. The code is cleared only after
        ' setup, so Shown keeps what is already there.
        Me.pnlCodice.Enabled = Me.cmbTipoBolletino.SelectedIndex <> -1
        If Me.mAbilitaLvw Then Me.txtBarcode.Text = ""
        If Me.pnlCodice.Enabled Then
            With DirectCast(MainController.TrovaCaller(Me.cmbTipoBolletino.SelectedItem), CCatalogo)
                Try
                    ' FR and BPP preset payment type "Boll", MAV presets "MP13" and PPA presets
                    ' "MP23". BOL and any other type apply the default payment type only when none
                    ' is selected, and only BOL shows the options panel.
                    Select Case .Valore
                        Case "FR"
                            MainController.SelezionaIdInCombo(MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "Boll").Id, Me.cmbTipoIncasso)
                        Case "MAV"
                            MainController.SelezionaIdInCombo(MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "MP13").Id, Me.cmbTipoIncasso)
                        Case "BPP"
                            MainController.SelezionaIdInCombo(MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "Boll").Id, Me.cmbTipoIncasso)
                        Case "PPA"
                            MainController.SelezionaIdInCombo(MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "MP23").Id, Me.cmbTipoIncasso)
                        Case "BOL"
                            Dim i As CCatalogo
                            i = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaPredefinito
                            If Me.cmbTipoIncasso.SelectedIndex = -1 AndAlso AssignedAndSet(i) Then
                                MainController.SelezionaIdInCombo(i.Id, Me.cmbTipoIncasso)
                            End If
                            lVisibilitaOpzioni = True
                        Case Else
                            Dim i As CCatalogo
                            i = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaPredefinito
                            If Me.cmbTipoIncasso.SelectedIndex = -1 AndAlso AssignedAndSet(i) Then
                                MainController.SelezionaIdInCombo(i.Id, Me.cmbTipoIncasso)
                            End If
                    End Select
                Catch ex As Exception
                End Try
            End With
        End If
        Me.pnlOpzioniBollettino.Visible = lVisibilitaOpzioni
        Me.CaricaLvw(True)
    End Sub

    Private Sub frmIncassoRateBarcode_Enter(sender As Object, e As EventArgs) Handles MyBase.Enter
        ' Refreshes on re-entry without creating a collection.
        Me.CaricaLvw(False)
    End Sub


    Private Sub frmIncassoRateBarcode_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        Me.txtBarcode.Focus()
    End Sub

    Private Sub chkDataIncasso_CheckedChanged(sender As Object, e As EventArgs) Handles chkDataIncasso.CheckedChanged
        Dim lAbilitato As Boolean
        lAbilitato = Me.chkDataIncasso.Checked
        Me.dtpDataIncasso.Enabled = lAbilitato
        ' Unticking empties the date, so a stale value is never reused. Ticking fills today only
        ' when the picker is empty, keeping any date already chosen.
        If Not lAbilitato Then
            Me.dtpDataIncasso.Value = ""
        Else
            If Me.dtpDataIncasso.IsEmpty Then Me.dtpDataIncasso.Value = Today.Date
        End If
    End Sub

End Class
