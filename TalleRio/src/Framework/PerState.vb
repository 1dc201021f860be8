''' <summary>Stato di un elemento o di una collezione. L'ordine conta: gli stati fino a psPersistente sono quelli di un oggetto ricaricabile.</summary>
Public Enum PerState
    psNuovo = 0
    psNoModificato = 1
    psPersistente = 2
    psModifica = 3
    psDettagliModificati = 4
    psInserimento = 5
    psEditing = 6
    psCancellazione = 7
    psCancellato = 8
End Enum
