''' <summary>Outcome of a save (Persisti) as the importers compare it: 0 is success, like SqlRisultato.srOk.</summary>
Public Enum ErrorCodes
    NO_ERROR = 0
    Ok = 0
    NonEseguito = 1
    ErroreGenerico = 2
End Enum
