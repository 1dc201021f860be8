''' <summary>
''' A link column of an exported row, rewritten by the import: IdElemento/TabellaElemento is the row holding it
''' (its id in the archive of origin; the row is imported at -IdElemento), IdEsterno/TabellaEsterna the row it
''' points at in the archive of origin, Campo the column, IsLinkerTestuale when it holds "id-ClassName".
''' The import sets IdEquivalente (the pointed row matched an existing one) or NuovoIdElemento (the id the
''' holding row got).
''' </summary>
Public Class CPassaggioConsegne_CampoModificato

    Public Property IdElemento As Integer
    Public Property TabellaElemento As String = ""
    Public Property IdEsterno As Integer
    Public Property TabellaEsterna As String = ""
    Public Property Campo As String = ""
    Public Property IsLinkerTestuale As Boolean
    Public Property IdEquivalente As Integer
    Public Property NuovoIdElemento As Integer

    ''' <summary>The key of the field in CPassaggioConsegne_CampiModificati.</summary>
    Public ReadOnly Property Identificativo As String
        Get
            Return (TabellaElemento & "|" & IdElemento & "|" & Campo).ToLowerInvariant
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return TabellaElemento & "(" & IdElemento & ")." & Campo & " -> " & TabellaEsterna & "(" & IdEsterno & ")"
    End Function

End Class
