''' <summary>Esito di un salvataggio: OperazioneEseguita vale come SqlRisultato.srOk.</summary>
Public Enum EsitoPersistenza
    OperazioneEseguita = 0
End Enum
