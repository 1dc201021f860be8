''' <summary>Confronto di due elementi sul valore di un campo (anche calcolato), per CPerCollection.Sort.</summary>
Public Class CPerElementItemComparer
    Implements IComparer(Of CPerElement), IComparer

    Private ReadOnly fCampo As String
    Private ReadOnly fOrdine As SortOrder
    Private ReadOnly fTipo As eCPerElementCompareType
    Private ReadOnly fIgnoraMaiuscole As Boolean

    Public Sub New(vCampo As String, Optional vOrdine As SortOrder = SortOrder.Ascending, Optional vTipo As eCPerElementCompareType = eCPerElementCompareType.Testo,
                   Optional vIgnoraMaiuscole As Boolean = False)
        fCampo = vCampo
        fOrdine = vOrdine
        fTipo = vTipo
        fIgnoraMaiuscole = vIgnoraMaiuscole
    End Sub

    Public Function Compare(x As CPerElement, y As CPerElement) As Integer Implements IComparer(Of CPerElement).Compare
        Dim vRis As Integer
        ' A null element and an element without the named field are treated alike, since both give
        ' Nothing here and take the missing-value branch below.
        Dim cx As CField = If(x Is Nothing, Nothing, x.getCampo(fCampo))
        Dim cy As CField = If(y Is Nothing, Nothing, y.getCampo(fCampo))
        If cx Is Nothing OrElse cy Is Nothing Then
            ' Missing values sort first. If only cx is missing the result is -1, if both are
            ' missing it is 0, and if only cy is missing it is 1. Descending order flips this too,
            ' so missing values then come last.
            vRis = If(cx Is Nothing, If(cy Is Nothing, 0, -1), 1)
        Else
            Select Case fTipo
                Case eCPerElementCompareType.Numero
                    vRis = cx.AsDouble.CompareTo(cy.AsDouble)
                Case eCPerElementCompareType.Data
                    vRis = cx.AsDateTime.CompareTo(cy.AsDateTime)
                Case Else
                    ' Every type other than Numero and Data, Testo included, compares the text
                    ' forms under the current culture. The comparison ignores case only when the
                    ' constructor flag asks for it.
                    vRis = String.Compare(cx.AsString, cy.AsString, If(fIgnoraMaiuscole, StringComparison.CurrentCultureIgnoreCase, StringComparison.CurrentCulture))
            End Select
        End If
        ' Negating at this single point reverses every branch for descending order, including the
        ' ordering of missing values.
        If fOrdine = SortOrder.Descending Then vRis = -vRis
        Return vRis
    End Function

    Private Function Compare1(x As Object, y As Object) As Integer Implements IComparer.Compare
        ' For the non-generic interface, any argument that is not a CPerElement becomes Nothing
        ' and so sorts as a missing value.
        Return Compare(TryCast(x, CPerElement), TryCast(y, CPerElement))
    End Function

End Class
