''' <summary>Esito di un'operazione sul database: miteOK vale come SqlRisultato.srOk.</summary>
Public Enum MITDataError
    miteOK = 0
End Enum
