''' <summary>Esito di un'operazione sul database: dbrOk vale come SqlRisultato.srOk.</summary>
Public Enum eDBResult
    dbrOk = 0
End Enum
