''' <summary>
''' State of a service. The order matters: a state up to AttivoConLimitazioni means the service can be used
''' (CGestoreServizi_LavoriSinistri compares with &lt;=).
''' </summary>
Public Enum eGestoreServizi_StatoServizio
    Attivo = 0
    AttivoInScadenza = 1
    AttivoConLimitazioni = 2
    Scaduto = 3
    NonAttivo = 4
End Enum
