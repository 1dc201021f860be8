' Older names of the TipiRegistrazione catalogue values, used by the data patches. ConsuntivoNegativo is the
' type of the entries of a negative budget, whose amounts the patches store with a -1 accounting multiplier.
Public Enum TipoRegistrazione
    Incasso = 1
    Consuntivo = 2
    ConsuntivoNegativo = 4
End Enum
