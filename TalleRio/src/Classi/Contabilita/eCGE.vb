' Result of persisting an accounting entry; OK is the framework's success code (0).
Public Enum eCGE
    OK = 0
    Errore = 1
End Enum
