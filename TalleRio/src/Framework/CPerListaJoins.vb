''' <summary>I legami (CPerJoin) di un dettaglio col suo elemento padre.</summary>
Public Class CPerListaJoins
    Inherits List(Of CPerJoin)

    Public Sub New()
    End Sub

End Class
