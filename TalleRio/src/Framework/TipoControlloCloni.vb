''' <summary>Come riconoscere le righe duplicate.</summary>
Public Enum TipoControlloCloni
    GUID = 0
    GUID_E_PRIMARY = 1
End Enum
