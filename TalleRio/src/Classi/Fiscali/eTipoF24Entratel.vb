' Who sends the F24 telematic file: an intermediary for many taxpayers, or the taxpayer itself.
Public Enum eTipoF24Entratel
    Intermediario = 0
    Contribuente = 1
End Enum
