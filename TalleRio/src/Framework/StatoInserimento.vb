''' <summary>Esito di CGestoreDB.CreaSequence: Inserito vale come SqlRisultato.srOk.</summary>
Public Enum StatoInserimento
    Inserito = 0
    NonInserito = 1
End Enum
