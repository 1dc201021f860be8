''' <summary>State of a DURC request as the DURC service returns it (the numbers are the service's codes).</summary>
Public Enum GS_CodiceRisultatoDURC
    MaiRichiesto = 0
    RichiestaNuova = 1
    RichiestaInLavorazione = 10
    RichiestaAnnullata = 20
    Valido = 40
    Evaso = 99
    FileMancante_Database = 50
    FileMancante_Fisicamente = 60
    NonEvadibile = 70
End Enum
