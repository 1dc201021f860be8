''' <summary>
''' I valori (Valore del catalogo "TipiAgenda") dei tipi di scadenza creati dalla patch dell'agenda.
''' Gli stessi numeri valgono per eTipoAgenda, CMSGestoreAgenda.eTipoAgenda e TipoAgenda.
''' </summary>
Public Enum TipoElementoAgenda As Integer
    evGenerico = 0
    evPolizzaAssicurazione = 1
    evSinistro = 2
    evEsercizio = 3
    evAssemblea = 4
    evGruppoRate_Scadenza = 5
    evDurc = 6
    evVisura = 7
    evRegistroSolleciti = 8
    evAscensori = 9
    evAscensori_Ministero = 10
    evFattura_PagamentoPrevisto = 11
End Enum
