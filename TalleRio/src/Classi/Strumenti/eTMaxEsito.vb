''' <summary>Outcome of a save (Persisti) in the batch updates: eTME_OK (0) is success, like SqlRisultato.srOk.</summary>
Public Enum eTMaxEsito
    eTME_OK = 0
    eTME_NonEseguito = 1
    eTME_Errore = 2
End Enum
