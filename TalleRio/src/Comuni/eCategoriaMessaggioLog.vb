''' <summary>Category of a log message, read back to act on the listed items (e.g. invoices to register again).</summary>
Public Enum eCategoriaMessaggioLog
    Nessuna = 0
    FatturaNonTrovata
    FatturaDuplicata
    EFATT_FornitoreNonTrovato
    EFATT_FornitoreDuplicato
    EFATT_ErroreLetturaXML
    EFATT_DocumentoIgnorato
    EFATT_DocumentoGiàRegistrato
End Enum
