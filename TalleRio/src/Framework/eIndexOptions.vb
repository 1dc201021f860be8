''' <summary>Tipo di un indice letto (CPerIndice.Opzione), con gli stessi valori di OpzioneIndice.</summary>
Public Enum eIndexOptions
    None = 0
    chiavePrimaria = 1
    unico = 2
End Enum
