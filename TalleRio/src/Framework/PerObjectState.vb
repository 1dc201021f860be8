''' <summary>Stato dell'oggetto, con gli stessi valori di PerState.</summary>
Public Enum PerObjectState
    posNuovo = PerState.psNuovo
    posCancellato = PerState.psCancellato
End Enum
