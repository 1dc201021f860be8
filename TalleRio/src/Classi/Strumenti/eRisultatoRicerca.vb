''' <summary>How a search of the importer for an archive element went.</summary>
Public Enum eRisultatoRicerca
    NonDefinito = 0
    Trovato = 1
    NonTrovato = 2
    TrovatiDuplicati = 3
End Enum
