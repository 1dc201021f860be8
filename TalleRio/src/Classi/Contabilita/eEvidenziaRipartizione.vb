' Which chart-of-accounts level an allocation keeps apart in its lines.
Public Enum eEvidenziaRipartizione
    eER_Nessuno = 0
    eER_Capitolo = 1
    eER_Sottocapitolo = 2
    ' Chapter and sub-account both: the sub-account's lines carry their chapter too (the year's closing allocation asks
    ' for it and is split as by sub-account).
    eER_Entrambi = eER_Sottocapitolo
    eER_Tabella = 4
End Enum
