''' <summary>
''' Esito della copia o del salvataggio di un oggetto legato a una stampa: None (0) se riuscito.
''' </summary>
Public Enum eCRCloneObjectError
    None = 0
    Errore = 1
End Enum
