''' <summary>Diritto dell'utente con cui si carica una collezione.</summary>
Public Enum UserGrant
    UNKNOWN = 0
    READ = 1
    WRITE = 2
End Enum
