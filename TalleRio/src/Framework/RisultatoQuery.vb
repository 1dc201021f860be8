''' <summary>Esito di una query: OK vale come SqlRisultato.srOk.</summary>
Public Enum RisultatoQuery
    OK = 0
End Enum
