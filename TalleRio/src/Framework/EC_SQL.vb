''' <summary>Esito di un'istruzione SQL: NO_ERROR vale come SqlRisultato.srOk.</summary>
Public Enum EC_SQL
    NO_ERROR = 0
End Enum
