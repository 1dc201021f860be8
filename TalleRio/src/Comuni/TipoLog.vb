''' <summary>Kind of line written to the program log (MainController.ScriviLog).</summary>
Public Enum TipoLog
    Notifica = 0
    Errore = 1
End Enum
