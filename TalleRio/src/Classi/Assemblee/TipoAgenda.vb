''' <summary>I valori dei tipi di agenda aggiunti dopo i primi (catalogo "TipiAgenda").</summary>
Public Enum TipoAgenda As Integer
    CPI = 12
    Spurghi = 13
    ALLCONF = 14
End Enum
