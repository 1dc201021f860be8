''' <summary>Esito di un salvataggio: ERR_SAL_OK vale come SqlRisultato.srOk.</summary>
Public Enum ErrSalvataggio
    ERR_SAL_OK = 0
End Enum
