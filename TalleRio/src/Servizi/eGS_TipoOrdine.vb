''' <summary>What a service's order form is printed for.</summary>
Public Enum eGS_TipoOrdine
    Attivazione = 0
    Rinnovo = 1
    Disattivazione = 2
    eGS_StampaModuloCessione = 3
    eGS_StampaModuloAcquisizione = 4
End Enum
