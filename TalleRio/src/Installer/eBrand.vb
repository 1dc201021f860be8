''' <summary>Edition of the program named by the "Versione" field of the JSON configuration file.</summary>
Public Enum eBrand
    Nessuno = 0
    GeCoMAX = 1
    QuiCondominio = 2
End Enum
