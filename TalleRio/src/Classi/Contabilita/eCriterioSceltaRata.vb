' How the instalment a date belongs to is chosen.
Public Enum eCriterioSceltaRata
    PrimaRataDopoData = 0
    UltimaRataPrimaData = 1
End Enum
