' Which chart-of-accounts level an allocation keeps apart in its lines.
Public Enum eEvidenziaRipartizione
    eER_Nessuno = 0
    eER_Capitolo = 1
    eER_Sottocapitolo = 2
    eER_Entrambi = 3
    eER_Tabella = 4
End Enum
