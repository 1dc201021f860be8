''' <summary>Outcome of a save (Persisti) in the CSV imports: EO_OK (0) is success, like SqlRisultato.srOk.</summary>
Public Enum TEsito
    EO_OK = 0
    EO_NonEseguito = 1
    EO_Errore = 2
End Enum
