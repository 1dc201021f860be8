''' <summary>Result of IsVersioneArispettoAVersioneB: how version A stands to version B.</summary>
Public Enum StatoVersioneApplicazione
    Obsoleta = -1
    Uguale = 0
    Avanzata = 1
End Enum
