''' <summary>Come confrontare i valori di un campo nell'ordinamento di una collezione.</summary>
Public Enum eCPerElementCompareType
    Testo = 0
    Data = 1
    Numero = 2
End Enum
