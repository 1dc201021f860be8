''' <summary>A period from DataI to DataF (both included), with the catalogue item it belongs to (e.g. the role).</summary>
Public Class CIntervalloData

    Public Property DataI As Date
    Public Property DataF As Date
    Public Property Catalogo As CCatalogo

    Public Sub New()
    End Sub

    Public Sub New(ByVal pDataI As Date, ByVal pDataF As Date, Optional ByVal pCatalogo As CCatalogo = Nothing)
        DataI = pDataI
        DataF = pDataF
        Catalogo = pCatalogo
    End Sub

    ''' <summary>True when pData falls within the period.</summary>
    Public Function Contiene(ByVal pData As Date) As Boolean
        Return pData.Date >= DataI.Date AndAlso pData.Date <= DataF.Date
    End Function

    Public Overrides Function ToString() As String
        Return Data_TestoPeriodo(DataI, DataF)
    End Function

End Class
