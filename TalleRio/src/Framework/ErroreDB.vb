''' <summary>Esito di un'operazione sul database: NessunErrore e ERR_NESSUNO valgono come SqlRisultato.srOk.</summary>
Public Enum ErroreDB
    NessunErrore = 0
    ERR_NESSUNO = 0
End Enum
