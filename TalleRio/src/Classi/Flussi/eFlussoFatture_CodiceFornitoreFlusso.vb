''' <summary>
''' Fornitore di utenze che ha prodotto un flusso di fatture.
''' </summary>
Public Enum eFlussoFatture_CodiceFornitoreFlusso
    Non_Definito = 0
    SingoloFornitore = 1
    ENEL = 2
    EON = 3
    UNOGAS = 4
    ERRECI = 5
    DOLOMITI = 6
    DUFERCO = 7
    ENERGRID = 8
    SIMECOM = 9
    GEONORDEST = 10
    AMCASALESE = 11
    MBS = 12
    TMAX = 13
End Enum
