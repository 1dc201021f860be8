' A withholding line of a supplier invoice: a normal one, or a "minimi" regime invoice (no withholding).
Public Enum eTipoDettaglioRitenutaOperata
    eNormale = 0
    eMinimo = 1
End Enum
