''' <summary>Esito di un'operazione sul database: EE_Ok vale come SqlRisultato.srOk.</summary>
Public Enum EEErrore
    EE_Ok = 0
End Enum
