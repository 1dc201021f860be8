' Kind of an instalment due date, a set of bits (the callers test it with And): a normal one or the one that carries
' the previous year's balance.
Public Enum eTipoScadenzaRata
    eTSR_Normale = 1
    eTSR_SaldoPrecDebito = 2
    eTSR_SaldoPrecCredito = 4
End Enum
