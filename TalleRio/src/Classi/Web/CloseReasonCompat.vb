''' <summary>
''' Il risultato con cui si chiude una maschera (valori di DialogResult).
''' </summary>
Public Enum CloseReasonCompat
    None = DialogResult.None
    Ok = DialogResult.OK
    Cancelled = DialogResult.Cancel
End Enum
