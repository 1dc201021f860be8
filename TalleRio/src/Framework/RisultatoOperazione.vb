''' <summary>Esito di un salvataggio: Corretta vale come SqlRisultato.srOk.</summary>
Public Enum RisultatoOperazione
    Corretta = 0
End Enum
