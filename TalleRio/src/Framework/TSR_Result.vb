''' <summary>Esito di un salvataggio: Tsr_Ok vale come SqlRisultato.srOk.</summary>
Public Enum TSR_Result
    Tsr_Ok = 0
End Enum
