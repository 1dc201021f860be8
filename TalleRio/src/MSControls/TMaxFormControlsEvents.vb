''' <summary>
''' The events raised by the library's controls to their window. frmResidui imports it; no
''' member of it is used.
''' </summary>
Public NotInheritable Class TMaxFormControlsEvents
    Private Sub New()
    End Sub
End Class
