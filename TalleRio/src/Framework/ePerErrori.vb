''' <summary>Esito di un salvataggio: Efalse (nessun errore) vale come SqlRisultato.srOk.</summary>
Public Enum ePerErrori
    Efalse = 0
End Enum
