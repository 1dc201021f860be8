''' <summary>
''' Causale di una disposizione di un flusso telematico: inviata (da incassare) o pagata.
''' </summary>
Public Enum eTipoCausaleDisposizione
    NonDefinito = 0
    Invio = 1
    Pagata = 2
End Enum
