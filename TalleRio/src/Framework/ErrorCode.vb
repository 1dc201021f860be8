''' <summary>Esito di un salvataggio con cui alcuni chiamanti confrontano Persisti: NO_PROBLEM vale come SqlRisultato.srOk.</summary>
Public Enum ErrorCode
    NO_PROBLEM = 0
End Enum
