' Kind of withholding-tax line on a registration: the withholding itself, the interest or the
' late-payment charge paid with it, or something else.
Public Enum eTipoRitenutaAcconto
    eTRA_Ritenuta = 0
    eTRA_Interesse = 1
    eTRA_Mora = 2
    eTRA_Altro = 3
    ' Older name of eTRA_Ritenuta.
    RitenutaAcconto = 0
End Enum
