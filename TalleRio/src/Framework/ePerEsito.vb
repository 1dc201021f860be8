''' <summary>Esito di un salvataggio: Ok vale come SqlRisultato.srOk.</summary>
Public Enum ePerEsito
    Ok = 0
End Enum
