''' <summary>
''' The data of a mouse-up on one of the library's controls. frmResidui imports it; no member of
''' its own is used.
''' </summary>
Public Class TMaxMouseUpEventArgs
    Inherits MouseEventArgs

    Public Sub New(ByVal pPulsante As MouseButtons, ByVal pClic As Integer, ByVal pX As Integer, ByVal pY As Integer, ByVal pRotella As Integer)
        MyBase.New(pPulsante, pClic, pX, pY, pRotella)
    End Sub

End Class
