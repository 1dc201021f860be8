''' <summary>Esito di un salvataggio: ERRORE_NO vale come SqlRisultato.srOk.</summary>
Public Enum ePerErrore
    ERRORE_NO = 0
End Enum
