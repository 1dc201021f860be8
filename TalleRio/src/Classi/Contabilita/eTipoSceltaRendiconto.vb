' What the statement picker (frmSceltaRendiconto) selects.
Public Enum eTipoSceltaRendiconto
    Registrazione = 0
End Enum
