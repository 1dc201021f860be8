''' <summary>Tipo di indice creato da CGestoreDB.IstanziaIndice.</summary>
Public Enum OpzioneIndice
    None = 0
    ChiavePrimaria = 1
    Unico = 2
End Enum
