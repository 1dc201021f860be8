''' <summary>
''' Come è stata aperta una maschera; passato come risultato alla chiusura.
''' </summary>
Public Enum eTipoApertura
    NonDefinita = 0
    Modale = 1
    VoceMenu = 2
End Enum
