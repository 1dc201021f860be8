''' <summary>A condition of an importer's query: a filter (CPerFiltro) on a table's column.</summary>
Public Class CFiltroCondizione
    Inherits CPerFiltro

    Public Sub New(pTabella As String, pCampo As String, pOperatore As String, pValore As Object)
        MyBase.New(pTabella, pCampo, pOperatore, pValore)
    End Sub

End Class
