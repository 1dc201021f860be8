''' <summary>
''' I tipi di scadenza dell'agenda (Valore del catalogo "TipiAgenda"), come CMSGestoreAgenda.eTipoAgenda.
''' </summary>
Public Enum eTipoAgenda As Integer
    eTA_Generico = 0
    eTA_Assicurazioni = 1
    eTA_SchedaLavoro_Incarico = 2
    eTA_Esercizi = 3
    eTA_Assemblea = 4
    eTA_GruppoRate_Scadenza = 5
    eTA_Durc = 6
    eTA_Visura = 7
    eTA_RegistroSolleciti = 8
    eTA_Ascensori_Contratto = 9
    eTA_Ascensori_Revisione = 10
    eTA_PagamentoFattura = 11
    eTA_CPI = 12
    eTA_Spurghi = 13
    eTA_AllegatoNonConformita = 14
    eTA_VerificaMessaTerra2 = 15
    eTA_VerificaMessaTerra5 = 16
    VerificaMessaATerraBiennali = 15
    VerificaMessaATerraQuinquennali = 16
End Enum
