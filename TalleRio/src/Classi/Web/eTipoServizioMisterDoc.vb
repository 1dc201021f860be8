''' <summary>
''' I servizi che si possono richiedere sul sito MisterDoc.
''' </summary>
Public Enum eTipoServizioMisterDoc
    NonDefinito = 0
    VisuraFabbricato = 1
    VisuraUI = 2
    ControlloResidenza = 3
    DURC = 4
    VisuraCameraleSemplice = 5
    VisuraCatastaleNazionale = 6
    VerificaRegistroAnagrafe = 7
End Enum
