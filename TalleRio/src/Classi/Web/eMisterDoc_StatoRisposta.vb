''' <summary>
''' Lo stato di una richiesta fatta sul sito MisterDoc. Gli stati dopo
''' InAttesaDiSincronizzazione hanno dati sul sito.
''' </summary>
Public Enum eMisterDoc_StatoRisposta
    NonDefinito = 0
    InLavorazione = 1
    InAttesaDiSincronizzazione = 2
    DisponibiliNuoviDati = 3
    DownloadBloccato = 4
    Sincronizzato = 5
End Enum
