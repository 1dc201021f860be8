''' <summary>
''' Il colore con cui evidenziare un dato di una stampa a campi incrociati.
''' </summary>
Public Enum eTipoColoreCI
    Nessuno = 0
    Rosso = 1
    Verde = 2
    Grigio = 3
End Enum
