''' <summary>Whether a setting is read (Carica) or written (Salva).</summary>
Public Enum eGestioneParametri
    Carica = 0
    Salva = 1
End Enum
