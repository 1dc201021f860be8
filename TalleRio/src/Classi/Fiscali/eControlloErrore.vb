''' <summary>
''' Outcome of a data check, on the same scale as eFiscali_RisultatoVerificaDati: anything above
''' CorrettoConWarning blocks.
''' </summary>
Public Enum eControlloErrore
    NonVerificato = 0
    Corretto = 1
    CorrettoConWarning = 2
    ProbabileErrore = 3
    Errore = 4
End Enum
