' How an amount is spread over the instalments of a group.
Public Enum eTipoSpalmaImportoSuRate
    eTSISR_Equamente = 0
    eTSISR_InPercentuale = 1
End Enum
