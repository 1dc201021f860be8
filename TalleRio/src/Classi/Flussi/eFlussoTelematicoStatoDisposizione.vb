''' <summary>
''' Stato di elaborazione di una disposizione di un flusso di rendicontazione.
''' </summary>
Public Enum eFlussoTelematicoStatoDisposizione
    Non_Definito = 0
    Elaborabile = 1
    Già_Elaborata = 2
    Scartata = 3
End Enum
