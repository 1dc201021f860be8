''' <summary>Esito di una procedura standard: eFSR_OK vale come SqlRisultato.srOk.</summary>
Public Enum eProceduraStandardResult
    eFSR_OK = 0
End Enum
