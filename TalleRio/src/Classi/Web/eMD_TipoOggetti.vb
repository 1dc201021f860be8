''' <summary>
''' Il tipo di un gruppo di oggetti di un flusso di postalizzazione (allegati, testo email, testo
''' SMS) e l'ambito dei destinatari in cui cercare.
''' </summary>
Public Enum eMD_TipoOggetti
    NonDefinito = 0
    Allegati = 1
    TestoEmail = 2
    Sms = 3
    Destinatari = 4
    TUTTI = 10
    SOLO_CONDOMINIO = 11
    SOLO_UNITA_IMMOBILIARI = 12
End Enum
