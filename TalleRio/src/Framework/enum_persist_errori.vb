''' <summary>Esito di un salvataggio: peNoError vale come SqlRisultato.srOk.</summary>
Public Enum enum_persist_errori
    peNoError = 0
End Enum
