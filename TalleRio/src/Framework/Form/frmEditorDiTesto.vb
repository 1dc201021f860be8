''' <summary>
''' A plain rich-text editor (MainController.ModificaInEditorDiTesto): the text, bold, italic
''' and underline, OK and Annulla. Testo takes a plain or RTF text and gives back RTF.
''' </summary>
Public Class frmEditorDiTesto
    Inherits Form

    Private ReadOnly rtbTesto As New RichTextBox
    Private ReadOnly tlsFormato As New ToolStrip
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Private ReadOnly cmdOk As New Button
    Private ReadOnly cmdAnnulla As New Button

    Public Sub New()
        Me.Size = New Size(700, 500)
        Me.StartPosition = FormStartPosition.CenterParent
        rtbTesto.Dock = DockStyle.Fill
        ' The three buttons toggle bold, italic and underline of the selection through
        ' CambiaStile.
        tlsFormato.Items.Add(New ToolStripButton("G", Nothing, Sub() CambiaStile(FontStyle.Bold)))
        tlsFormato.Items.Add(New ToolStripButton("C", Nothing, Sub() CambiaStile(FontStyle.Italic)))
        tlsFormato.Items.Add(New ToolStripButton("S", Nothing, Sub() CambiaStile(FontStyle.Underline)))
        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.Height = 38
        pnlPulsanti.FlowDirection = FlowDirection.RightToLeft
        cmdAnnulla.Text = "Annulla"
        cmdAnnulla.DialogResult = DialogResult.Cancel
        cmdOk.Text = "OK"
        cmdOk.DialogResult = DialogResult.OK
        pnlPulsanti.Controls.Add(cmdAnnulla)
        pnlPulsanti.Controls.Add(cmdOk)
        Me.Controls.Add(rtbTesto)
        Me.Controls.Add(tlsFormato)
        Me.Controls.Add(pnlPulsanti)
        Me.CancelButton = cmdAnnulla
    End Sub

    Private Sub CambiaStile(pStile As FontStyle)
        ' SelectionFont is Nothing when the selection mixes fonts; the box's own font is then the
        ' base, so the whole selection takes that font with the style toggled.
        Dim vFont As Font = If(rtbTesto.SelectionFont, rtbTesto.Font)
        ' Xor flips only the chosen bit: Bold applied to a Bold and Italic font leaves Italic.
        rtbTesto.SelectionFont = New Font(vFont, vFont.Style Xor pStile)
    End Sub

    Public Property Testo As String
        Get
            Return rtbTesto.Rtf
        End Get
        Set(value As String)
            ' Text starting with "{\rtf" after any leading blanks is loaded as RTF; anything else,
            ' and Nothing as "", goes in as plain text, so Get always gives back RTF.
            If value IsNot Nothing AndAlso value.TrimStart.StartsWith("{\rtf") Then
                rtbTesto.Rtf = value
            Else
                rtbTesto.Text = If(value, "")
            End If
        End Set
    End Property

End Class
