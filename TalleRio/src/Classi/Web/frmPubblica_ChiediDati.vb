''' <summary>
''' Chiede i dati con cui pubblicare o allegare dei documenti (PUBBLICAZIONE_ChiediDati): data,
''' descrizione, se pubblicarli sul sito, la cartella del sito, il tipo di allegato; mostra a cosa
''' saranno allegati e chi potrà vederli.
''' </summary>
Public Class frmPubblica_ChiediDati
    Inherits Form

    ''' <summary>
    ''' Each row holds a label and a control, added by AggiungiRiga in the order of the calls in
    ''' New, so that order is the top-to-bottom order on screen.
    ''' </summary>
    Private ReadOnly tlpCampi As New TableLayoutPanel
    Private ReadOnly dtpData As New DateTimePicker
    Private ReadOnly txtDescrizione As New TextBox
    Private WithEvents chkGecoonline As New CheckBox
    Private ReadOnly cmbCartella As New ComboBox
    Private ReadOnly cmbTipo As New ComboBox
    Private ReadOnly lblAllegaA As New Label
    Private ReadOnly lblDiritti As New Label
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Private WithEvents cmdOk As New Button
    Private WithEvents cmdAnnulla As New Button

    ''' <summary>
    ''' mDati is the object given to Mostra; cmdOk_Click writes the confirmed values back into this
    ''' same instance, so the caller reads them from it. mChiediTipo tells cmdOk_Click whether a
    ''' type is required.
    ''' </summary>
    Private mDati As CPubblica_ChiediDati
    Private mChiediTipo As Boolean

    Public Sub New()
        Text = "DATI DEL DOCUMENTO"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        Size = New Size(560, 330)

        dtpData.Format = DateTimePickerFormat.Short
        txtDescrizione.Dock = DockStyle.Fill
        chkGecoonline.Text = "Pubblica sul sito condominiale"
        chkGecoonline.AutoSize = True
        cmbCartella.DropDownStyle = ComboBoxStyle.DropDownList
        cmbCartella.Dock = DockStyle.Fill
        cmbTipo.DropDownStyle = ComboBoxStyle.DropDownList
        cmbTipo.Dock = DockStyle.Fill
        lblAllegaA.AutoSize = True
        lblDiritti.AutoSize = True

        tlpCampi.Dock = DockStyle.Fill
        tlpCampi.ColumnCount = 2
        tlpCampi.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        tlpCampi.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        AggiungiRiga("Data", dtpData)
        AggiungiRiga("Descrizione", txtDescrizione)
        AggiungiRiga("Tipo allegato", cmbTipo)
        ' The checkbox gets an empty label so it stays in the second column with the other
        ' controls.
        AggiungiRiga("", chkGecoonline)
        AggiungiRiga("Cartella del sito", cmbCartella)
        AggiungiRiga("Allegato a", lblAllegaA)
        AggiungiRiga("Visibile a", lblDiritti)

        cmdOk.Text = "OK"
        cmdAnnulla.Text = "Annulla"
        ' Annulla closes the dialog with Cancel through its own DialogResult; OK has none and
        ' closes the dialog only from cmdOk_Click, after the checks pass.
        cmdAnnulla.DialogResult = DialogResult.Cancel
        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.FlowDirection = FlowDirection.RightToLeft
        pnlPulsanti.Height = 36
        ' With right-to-left flow the first control added sits at the right edge, so Annulla is
        ' rightmost and OK is to its left.
        pnlPulsanti.Controls.Add(cmdAnnulla)
        pnlPulsanti.Controls.Add(cmdOk)
        AcceptButton = cmdOk
        CancelButton = cmdAnnulla

        ' The Fill table is added before the bottom panel so that the panel is docked first and
        ' the table takes only the space above the buttons.
        Controls.Add(tlpCampi)
        Controls.Add(pnlPulsanti)
    End Sub

    Private Sub AggiungiRiga(pEtichetta As String, pControllo As Control)
        Dim vEtichetta As New Label
        vEtichetta.Text = pEtichetta
        vEtichetta.AutoSize = True
        vEtichetta.Anchor = AnchorStyles.Left
        ' Each call adds a new last row, sized to its content, with the label in column 0 and the
        ' control in column 1.
        tlpCampi.RowCount += 1
        tlpCampi.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tlpCampi.Controls.Add(vEtichetta, 0, tlpCampi.RowCount - 1)
        tlpCampi.Controls.Add(pControllo, 1, tlpCampi.RowCount - 1)
    End Sub

    ''' <summary>
    ''' Mostra pDati (data, descrizione, sito, cartella tra pCartelle, tipo, diritti) e li aggiorna
    ''' se l'utente conferma. Con pChiediTipo si sceglie anche il tipo di allegato; con
    ''' pSitoModificabile si può cambiare la scelta di pubblicare sul sito; con pPiùDocumenti
    ''' ogni documento va allegato al proprio oggetto. True se confermato.
    ''' </summary>
    Public Function Mostra(pOwner As IWin32Window, pDati As CPubblica_ChiediDati, pCartelle As List(Of CGecoonline_Cartella), pChiediTipo As Boolean,
                           pSitoModificabile As Boolean, pPiùDocumenti As Boolean) As Boolean
        mDati = pDati
        mChiediTipo = pChiediTipo

        ' An unset date (Date.MinValue) is shown as today's date.
        dtpData.Value = If(pDati.Data = Date.MinValue, Today.Date, pDati.Data)
        txtDescrizione.Text = pDati.Descrizione
        chkGecoonline.Checked = pDati.Gecoonline
        chkGecoonline.Enabled = pSitoModificabile

        ' The list is rebuilt on each call, and the folder whose IdCartellaWeb matches
        ' pDati.LinkCartellaWeb is selected as it is added.
        cmbCartella.Items.Clear()
        For Each vCartella As CGecoonline_Cartella In pCartelle
            cmbCartella.Items.Add(New CCmbItem(vCartella.Nome, vCartella.IdCartellaWeb, vCartella))
            If pDati.LinkCartellaWeb IsNot Nothing AndAlso vCartella.IdCartellaWeb = pDati.LinkCartellaWeb.IdCartellaWeb Then cmbCartella.SelectedIndex = cmbCartella.Items.Count - 1
        Next
        ' La cartella proposta resta selezionabile anche se non è nell'elenco del sito (elenco non
        ' scaricato o cartella predefinita vuota).
        If cmbCartella.SelectedIndex = -1 AndAlso pDati.LinkCartellaWeb IsNot Nothing Then
            cmbCartella.Items.Add(New CCmbItem(If(pDati.LinkCartellaWeb.Nome <> "", pDati.LinkCartellaWeb.Nome, "Cartella predefinita"), pDati.LinkCartellaWeb.IdCartellaWeb, pDati.LinkCartellaWeb))
            cmbCartella.SelectedIndex = cmbCartella.Items.Count - 1
        End If
        ' When neither rule picks a folder, the first one is proposed. With an empty list and no
        ' proposed folder nothing is selected, and cmdOk_Click then refuses to publish.
        If cmbCartella.SelectedIndex = -1 AndAlso cmbCartella.Items.Count > 0 Then cmbCartella.SelectedIndex = 0

        cmbTipo.Items.Clear()
        ' When pChiediTipo is False the list still shows and selects the type from pDati, but the
        ' user cannot change it.
        cmbTipo.Enabled = pChiediTipo
        Dim vTipi As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiAllegato")
        ' When the collection is not found the list stays empty, and with pChiediTipo the dialog
        ' cannot be confirmed.
        If vTipi IsNot Nothing Then
            For Each vTipo As CCatalogo In vTipi
                cmbTipo.Items.Add(New CCmbItem(vTipo.Descrizione, vTipo.Id, vTipo))
                If AssignedAndSet(pDati.LinkTipoAllegato) AndAlso vTipo.Id = pDati.LinkTipoAllegato.Id Then cmbTipo.SelectedIndex = cmbTipo.Items.Count - 1
            Next
        End If

        ' For several documents the fixed text is shown, even when pDati.LinkAllegaA is set.
        If pPiùDocumenti Then
            lblAllegaA.Text = "ciascun documento al proprio condominio / esercizio"
        ElseIf AssignedAndSet(pDati.LinkAllegaA) Then
            lblAllegaA.Text = ALLEGATI_StringaRiferimentoAllegatoA(pDati.LinkAllegaA, pDati.AllegaConPrecedenzaAllaPersona, False)
        Else
            lblAllegaA.Text = "-"
        End If
        ' The rights are only shown here; this form does not change them and checks them only when
        ' OK is pressed.
        lblDiritti.Text = DIRITTI_CalcolaDescrizione(pDati.DirittiGecoonline, False)

        ' An explicit call is needed because assigning Checked its current value raises no
        ' CheckedChanged.
        AggiornaAbilitazioni()
        ' Returns True only when cmdOk_Click has set DialogResult.OK; Annulla, Esc or closing the
        ' window give False.
        Return ShowDialog(pOwner) = DialogResult.OK
    End Function

    Private Sub AggiornaAbilitazioni()
        ' The folder and the rights matter only when publishing to the site, so they follow the
        ' checkbox.
        cmbCartella.Enabled = chkGecoonline.Checked
        lblDiritti.Enabled = chkGecoonline.Checked
    End Sub

    Private Sub chkGecoonline_CheckedChanged(sender As Object, e As EventArgs) Handles chkGecoonline.CheckedChanged
        AggiornaAbilitazioni()
    End Sub

    ''' <summary>
    ''' Conferma: serve una descrizione; per il sito una cartella e diritti che facciano vedere il
    ''' documento a qualcuno.
    ''' </summary>
    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        Dim vDettagli As String = ""

        ' The checks stop at the first failure and leave the dialog open with mDati unchanged. A
        ' description made only of spaces counts as missing.
        If txtDescrizione.Text.Trim = "" Then
            MSMsgBox("Indicare la descrizione del documento", Me, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If mChiediTipo AndAlso cmbTipo.SelectedItem Is Nothing Then
            MSMsgBox("Indicare il tipo di allegato", Me, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If chkGecoonline.Checked Then
            If cmbCartella.SelectedItem Is Nothing Then
                MSMsgBox("Nessuna cartella del sito in cui pubblicare", Me, MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            ' The rights are checked against the trimmed description; a False result keeps the
            ' dialog open.
            If Not DIRITTI_Verifica(txtDescrizione.Text.Trim, mDati.DirittiGecoonline, True, vDettagli) Then Exit Sub
        End If

        ' Only the date part is stored, and only after every check has passed.
        mDati.Data = dtpData.Value.Date
        mDati.Descrizione = txtDescrizione.Text.Trim
        mDati.Gecoonline = chkGecoonline.Checked
        ' Whenever an item is selected, the folder and the type are copied back even when not
        ' publishing or when the type was not asked. With nothing selected, the previous link in
        ' mDati is kept.
        If cmbCartella.SelectedItem IsNot Nothing Then mDati.LinkCartellaWeb = CType(CType(cmbCartella.SelectedItem, CCmbItem).Oggetto, CGecoonline_Cartella)
        If cmbTipo.SelectedItem IsNot Nothing Then mDati.LinkTipoAllegato = CType(CType(cmbTipo.SelectedItem, CCmbItem).Oggetto, CCatalogo)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
