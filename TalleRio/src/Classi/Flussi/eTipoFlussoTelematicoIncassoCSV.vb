''' <summary>
''' Tracciato di una lista incassi CSV.
''' </summary>
Public Enum eTipoFlussoTelematicoIncassoCSV
    Generico = 0
End Enum
