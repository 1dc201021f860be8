''' <summary>
''' The column on the left of a window that holds its side commands, on a gradient background.
''' </summary>
Public Class MSLeftPanel
    Inherits MSPannelloGradiente

    Public Sub New()
        Me.Dock = DockStyle.Left
        Me.Width = 200
    End Sub

End Class
