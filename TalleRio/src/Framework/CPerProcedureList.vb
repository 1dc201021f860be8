''' <summary>Le procedure (CPerProcedura) di un elemento o di un dettaglio.</summary>
Public Class CPerProcedureList
    Inherits List(Of CPerProcedura)

    Public Sub New()
    End Sub

    Public Function TrovaDalNome(vNome As String) As CPerProcedura
        Return Find(Function(x) String.Equals(x.Nome, vNome, StringComparison.OrdinalIgnoreCase))
    End Function

End Class
