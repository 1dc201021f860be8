''' <summary>
''' Esito dell'abbinamento di una fattura di un flusso utenze.
''' </summary>
Public Enum eFlussoFatture_Stato
    NessunErrore = 0
    CondominioNonTrovato = 1
    UtenzaNonTrovata = 2
    UtenzaNonUnivoca = 3
    RegolaNonTrovata = 4
    FatturaGiàRegistrata = 5
    CodiceFlussoNonTrovato = 6
End Enum
