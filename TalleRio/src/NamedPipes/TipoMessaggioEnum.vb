' Stand-in for the action enum of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>What a message asks its receiver to do.</summary>
    Public Enum TipoMessaggioEnum
        Nessuno = 0
        Connessione = 1
        RichiestaDatiLicenza = 2
        DatiLicenza = 3
        AggiornaConfigurazione = 4
        RegistraPostazione = 5
        AggiornaNumeratoreDemo = 6
        RichiestaBackup = 7
        Durc = 8
        ElencoFatture = 9
        SaveFattura = 10
        DownloadFatture = 11
        SearchFattura = 12
        UploadDatiPrivacy = 13
        ScaricaCFErrati = 14
        StatoPagoPA = 15
        AnnullaPagoPA = 16
        DownloadPdfPagoPA = 17
        InvioFlussoPagoPA = 18
        ''' <summary>Sent by the launcher: open the people named in Dati (a ClassiDati.CDatiRicezioneChiamataVoip).</summary>
        ApriListaAnagraficaUI = 100
    End Enum

End Namespace
