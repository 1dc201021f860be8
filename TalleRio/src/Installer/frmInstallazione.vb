''' <summary>Progress of the staged installation run at start-up (CBaseInstaller.CompletaInstallazione).</summary>
Public Class frmInstallazione
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Public and read-only so the installer can hand this list and lblFase to EseguiPatch, which
    ''' adds one item per patch and ticks it.
    ''' </summary>
    Public ReadOnly chkFasi As New CheckedListBox
    Public ReadOnly lblFase As New Label
    Public ReadOnly pbFasi As New ProgressBar

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Without a close box, the dialog cannot be dismissed while the stages run.
        Me.ControlBox = False
        Me.ShowInTaskbar = True
        Me.ClientSize = New Size(420, 300)
        lblFase.SetBounds(10, 10, 400, 20)
        chkFasi.SetBounds(10, 35, 400, 220)
        chkFasi.Enabled = True
        pbFasi.SetBounds(10, 265, 400, 22)
        Me.Controls.AddRange(New Control() {lblFase, chkFasi, pbFasi})
    End Sub
End Class
