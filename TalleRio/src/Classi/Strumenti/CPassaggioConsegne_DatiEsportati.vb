''' <summary>The rows written by a handover export ("table|id"), so that none is written twice.</summary>
Public Class CPassaggioConsegne_DatiEsportati
    Inherits HashSet(Of String)

    Public Sub New()
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub

    Public Shared Function Chiave(pTabella As String, pId As Integer) As String
        Return pTabella & "|" & Math.Abs(pId)
    End Function

    Public Function IsEsportato(pTabella As String, pId As Integer) As Boolean
        Return Contains(Chiave(pTabella, pId))
    End Function

    Public Function Segna(pTabella As String, pId As Integer) As Boolean
        Return Add(Chiave(pTabella, pId))
    End Function

End Class
