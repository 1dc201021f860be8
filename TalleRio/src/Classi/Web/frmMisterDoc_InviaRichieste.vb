''' <summary>
''' Invio di nuove richieste MisterDoc: il servizio e i nominativi (scelti con questa maschera
''' come chiamante della scelta delle anagrafiche) per cui chiederlo.
''' </summary>
Public Class frmMisterDoc_InviaRichieste
    Inherits Form

    Private ReadOnly cmbServizio As New ComboBox
    Private ReadOnly lvwNominativi As New ListView
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Private WithEvents cmdScegli As New Button
    Private WithEvents cmdInvia As New Button
    Private WithEvents cmdChiudi As New Button
    ''' <summary>
    ''' Holds the last selection from the chooser; each click of Scegli replaces it.
    ''' </summary>
    Private mNominativi As CPerCollection

    Public Sub New()
        Text = "RICHIESTA " & MainGestoreMisterDoc.GetNomeServizio.ToUpper
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(600, 420)

        cmbServizio.DropDownStyle = ComboBoxStyle.DropDownList
        cmbServizio.Dock = DockStyle.Top
        ' Only these four services are offered, in this order.
        For Each vTipo As eTipoServizioMisterDoc In New eTipoServizioMisterDoc() {eTipoServizioMisterDoc.ControlloResidenza, eTipoServizioMisterDoc.VisuraCameraleSemplice, eTipoServizioMisterDoc.VisuraCatastaleNazionale, eTipoServizioMisterDoc.DURC}
            ' Each item carries the enum value, which cmdInvia_Click casts back from Oggetto.
            cmbServizio.Items.Add(New CCmbItem(Enum_GetNomeItem(GetType(eTipoServizioMisterDoc), vTipo, False, , True), vTipo, vTipo, False))
        Next
        ' Selecting the first item means SelectedItem is never Nothing when sending.
        cmbServizio.SelectedIndex = 0

        lvwNominativi.View = View.Details
        lvwNominativi.Dock = DockStyle.Fill
        lvwNominativi.Columns.Add("Nominativo", 320)
        lvwNominativi.Columns.Add("Codice fiscale", 200)

        cmdScegli.Text = "Scegli nominativi..."
        cmdScegli.AutoSize = True
        cmdInvia.Text = "Invia richieste"
        cmdInvia.AutoSize = True
        cmdChiudi.Text = "Chiudi"
        cmdChiudi.DialogResult = DialogResult.Cancel
        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.Height = 36
        pnlPulsanti.FlowDirection = FlowDirection.RightToLeft
        pnlPulsanti.Controls.Add(cmdChiudi)
        pnlPulsanti.Controls.Add(cmdInvia)
        pnlPulsanti.Controls.Add(cmdScegli)
        CancelButton = cmdChiudi

        Controls.Add(lvwNominativi)
        Controls.Add(cmbServizio)
        Controls.Add(pnlPulsanti)
    End Sub

    Private Sub cmdScegli_Click(sender As Object, e As EventArgs) Handles cmdScegli.Click
        mNominativi = SelezionaAnagrafiche(Me, Nothing)
        ' The list is cleared before the Nothing check, so cancelling the chooser leaves an empty
        ' list and no names to send.
        lvwNominativi.Items.Clear()
        If mNominativi Is Nothing Then Exit Sub
        For Each vAnagrafica As CAnagrafica In mNominativi
            ' The fiscal code appears beside each name, so missing ones can be seen before
            ' sending.
            lvwNominativi.Items.Add(vAnagrafica.RagioneSociale).SubItems.Add(vAnagrafica.GetCF_IVA_PerFiscali)
        Next
    End Sub

    Private Sub cmdInvia_Click(sender As Object, e As EventArgs) Handles cmdInvia.Click
        ' Sending is blocked with a warning until at least one name has been chosen.
        If Not COLL_IsNotEmpty(mNominativi) Then
            MSMsgBox("Scegliere i nominativi per cui inviare la richiesta", , MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Dim vTipo As eTipoServizioMisterDoc = CType(CType(cmbServizio.SelectedItem, CCmbItem).Oggetto, eTipoServizioMisterDoc)
        ' The window closes with OK only when RichiediServizio returns True; otherwise it stays
        ' open with the same choices, so the user can retry.
        If MainGestoreMisterDoc.RichiediServizio(vTipo, mNominativi) Then
            ' DialogResult is set in code because cmdInvia has no DialogResult of its own.
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

End Class
