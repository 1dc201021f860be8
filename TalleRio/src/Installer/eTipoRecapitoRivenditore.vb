''' <summary>Which of the reseller's contacts is wanted (GetRecapitoRivenditore tries the first, then the second).</summary>
Public Enum eTipoRecapitoRivenditore
    NonDefinito = 0
    CAF = 1
    Tecnica = 2
    Assistenza = 3
    Commerciale = 4
End Enum
