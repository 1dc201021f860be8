''' <summary>
''' Tipo di tabella millesimale: è il Valore del catalogo "TipiTabelleMillesimale".
''' </summary>
Public Enum eTipoTabellaMillesimale
    eTTM_Millesimi = 1
    eTTM_Consumo = 2
End Enum
