''' <summary>
''' Il valore dell'opzione multisend delle richieste report.
''' </summary>
Public Enum eMultiSend
    EmailFirst = 1
    PostaEmail = 2
    All = 3
End Enum
