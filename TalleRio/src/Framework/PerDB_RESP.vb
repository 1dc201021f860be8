''' <summary>Esito di un'operazione sul database: RESP_OK vale come SqlRisultato.srOk.</summary>
Public Enum PerDB_RESP
    RESP_OK = 0
End Enum
