''' <summary>Esito di un comando SQL o di un salvataggio: OK vale come SqlRisultato.srOk.</summary>
Public Enum esito
    OK = 0
End Enum
