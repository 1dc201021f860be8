''' <summary>Esito di un salvataggio: OK vale come SqlRisultato.srOk.</summary>
Public Enum RisultatoPersistenza
    OK = 0
End Enum
