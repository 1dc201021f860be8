''' <summary>
''' Small "please wait" window shown while a long operation runs on the UI thread. Mostra may
''' be called again to change the texts; Close ends it.
''' </summary>
Public Class frmAttesa
    Inherits Form

    Public ReadOnly lblAttesaSuperiore As New Label
    Public ReadOnly lblAttesaInferiore As New Label

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.Text = "Attendere..."
        Me.ClientSize = New Size(440, 96)
        lblAttesaSuperiore.SetBounds(12, 12, 416, 44)
        lblAttesaSuperiore.Font = New Font(Me.Font, FontStyle.Bold)
        lblAttesaSuperiore.TextAlign = ContentAlignment.MiddleCenter
        lblAttesaInferiore.SetBounds(12, 60, 416, 28)
        lblAttesaInferiore.TextAlign = ContentAlignment.MiddleCenter
        Me.Controls.Add(lblAttesaSuperiore)
        Me.Controls.Add(lblAttesaInferiore)
    End Sub

    ''' <summary>Shows the window (if hidden) with the main text and the secondary line, and repaints it at once.</summary>
    Public Sub Mostra(ByVal pTesto As String, Optional ByVal pTestoInferiore As String = "")
        lblAttesaSuperiore.Text = If(pTesto, "")
        lblAttesaInferiore.Text = If(pTestoInferiore, "")
        If Not Me.Visible Then Me.Show()
        Me.Refresh()
        Application.DoEvents()
    End Sub

End Class
