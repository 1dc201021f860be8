''' <summary>Outcome of writing an imported entry (Persisti): Ok (0) is success, like SqlRisultato.srOk.</summary>
Public Enum EScrivi
    Ok = 0
    NonEseguito = 1
    Errore = 2
End Enum
