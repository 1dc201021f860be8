' How a collection is split over the debts it pays.
Public Enum eTipoRipartizioneIncassoDaDebito
    eTIDR_SaldaAScalare = 0
    eTIDR_InPercentuale = 1
End Enum
