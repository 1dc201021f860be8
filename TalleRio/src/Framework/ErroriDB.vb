''' <summary>Esito di un'operazione sul database: NessunErrore vale come SqlRisultato.srOk.</summary>
Public Enum ErroriDB
    NessunErrore = 0
End Enum
