''' <summary>
''' The rights a user can hold. CUtente keeps the active ones in its Diritti column
''' (AggiornaDiritto, IsDirittoAttivo).
''' </summary>
Public Enum eDirittiUtente
    Gestione_Utenti = 1
    Installa_ServicePack = 2
    Visione_Fatture_Studio = 3
End Enum
