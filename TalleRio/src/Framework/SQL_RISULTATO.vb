''' <summary>Esito delle operazioni di persistenza, nella forma usata dalle patch: SR_OK vale come SqlRisultato.srOk.</summary>
Public Enum SQL_RISULTATO
    SR_OK = 0
End Enum
