''' <summary>
''' Window that lists the progress lines of a background job; lines may be added from any
''' thread. frmMain closes it with the other transient windows.
''' </summary>
Public Class frmLogThread
    Inherits Form

    Private ReadOnly lstRighe As New ListBox

    Public Sub New()
        Me.Text = "Log elaborazione"
        Me.Size = New Size(640, 360)
        Me.StartPosition = FormStartPosition.CenterScreen
        lstRighe.Dock = DockStyle.Fill
        lstRighe.IntegralHeight = False
        lstRighe.HorizontalScrollbar = True
        Me.Controls.Add(lstRighe)
    End Sub

    ''' <summary>Adds a line (with the time) and scrolls to it; safe to call from a worker thread.</summary>
    Public Sub AggiungiRiga(ByVal pTesto As String)
        If Me.IsDisposed Then Exit Sub
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf AggiungiRiga), pTesto)
            Exit Sub
        End If
        lstRighe.Items.Add(Now.ToString("HH:mm:ss") & "  " & pTesto)
        lstRighe.TopIndex = lstRighe.Items.Count - 1
    End Sub

End Class
