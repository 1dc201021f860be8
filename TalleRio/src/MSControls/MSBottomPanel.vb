''' <summary>
''' The band at the bottom of a window that holds its command buttons (OK, Annulla, ...) on a gradient background.
''' </summary>
Public Class MSBottomPanel
    Inherits MSPannelloGradiente

    Public Sub New()
        Me.Dock = DockStyle.Bottom
        Me.Height = 40
    End Sub

End Class
