''' <summary>
''' Regime delle fatture emesse (per la certificazione unica).
''' </summary>
Public Enum eTipoFattureEmesse
    Indeterminato = 0
    Normali = 1
    Minimi = 2
    Miste = 3
End Enum
