' What the collections picker selects.
Public Enum eTipoSceltaIncassi
    Registrazione = 0
End Enum
