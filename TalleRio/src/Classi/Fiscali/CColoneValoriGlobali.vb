''' <summary>
''' A value of a global collection (catalogue entry) taken by one of its columns; an element of
''' the collection converts to it.
''' </summary>
Public Class CColoneValoriGlobali

    Public ReadOnly Property Elemento As CPerElement

    Public Sub New(ByVal pElemento As CPerElement)
        Elemento = pElemento
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            If Elemento Is Nothing Then Return 0
            Return Elemento.Id
        End Get
    End Property

    Public Shared Widening Operator CType(ByVal pElemento As CPerElement) As CColoneValoriGlobali
        If pElemento Is Nothing Then Return Nothing
        Return New CColoneValoriGlobali(pElemento)
    End Operator
End Class
