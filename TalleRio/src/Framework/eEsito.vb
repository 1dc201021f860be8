''' <summary>Esito di un'operazione: eOK vale come SqlRisultato.srOk.</summary>
Public Enum eEsito
    eOK = 0
End Enum
