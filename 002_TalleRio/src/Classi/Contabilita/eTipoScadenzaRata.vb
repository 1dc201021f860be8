' Kind of an instalment due date: a normal one or the one that carries the previous year's balance.
Public Enum eTipoScadenzaRata
    eTSR_Normale = 0
    eTSR_SaldoPrecDebito = 1
    eTSR_SaldoPrecCredito = 2
End Enum
