''' <summary>
''' A comparer of elements that any CPerElementItemComparer converts to (it compares through it).
''' </summary>
Public Class itemsComparer
    Implements IComparer(Of CPerElement)

    Private ReadOnly fComparer As IComparer(Of CPerElement)

    Public Sub New(ByVal pComparer As IComparer(Of CPerElement))
        fComparer = pComparer
    End Sub

    Public Function Compare(x As CPerElement, y As CPerElement) As Integer Implements IComparer(Of CPerElement).Compare
        Return fComparer.Compare(x, y)
    End Function

    Public Shared Widening Operator CType(ByVal pComparer As CPerElementItemComparer) As itemsComparer
        If pComparer Is Nothing Then Return Nothing
        Return New itemsComparer(pComparer)
    End Operator
End Class
