''' <summary>
''' Dimensione dell'immagine della firma dell'amministratore da usare nelle stampe.
''' </summary>
Public Enum eDimensioneFirmaAmministratore
    Grande = 0
    Piccola = 1
    MoltoPiccola = 2
End Enum
