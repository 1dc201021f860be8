''' <summary>
''' The events raised by the library's controls. frmResidui imports it; no member of it is used.
''' </summary>
Public NotInheritable Class TMaxControlsEvents
    Private Sub New()
    End Sub
End Class
