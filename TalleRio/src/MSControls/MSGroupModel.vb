''' <summary>
''' One level of grouping of an MSListView: the rows are grouped by the value of the field
''' NomeCampo of their objects (e.g. "Calc_NomeCondominioEdificio").
''' </summary>
<Serializable>
Public Class MSGroupModel

    Public Sub New()
    End Sub

    Public Sub New(ByVal pNomeCampo As String)
        Me.NomeCampo = pNomeCampo
    End Sub

    Public Property NomeCampo() As String = ""

    Public Overrides Function ToString() As String
        Return Me.NomeCampo
    End Function

End Class
