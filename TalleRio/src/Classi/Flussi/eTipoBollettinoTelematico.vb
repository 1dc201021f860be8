''' <summary>
''' Tipo di flusso bollettini (catalogo TipiFlussiMAV: IN, CANC, RIT).
''' </summary>
Public Enum eTipoBollettinoTelematico
    NonDefinito = 0
    Invio = 1
    Cancellazione = 2
    Ritorno = 3
End Enum
