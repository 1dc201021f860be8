' Wraps requests to the launcher process that go over the named-pipe channel held in
' gMainNamedPipes. Each function builds a typed request with Launcher_InizializzaMessaggio, copies
' its arguments into the request's fields, and awaits the reply of the matching response type
' through InviaMessaggioEAttendiRisposta. The licence functions go further: they show the reply,
' save the licence to the local database, and then notify the launcher of the archive connection.
' The other functions hand back the outcome object untouched, so the caller must check it.
Imports MessaggiTrayGeco
Imports TMaxCommon

Partial Public Module FunzioniEStampeBralaTix
#Region "Funzioni Launcher"
    ''' <summary>
    ''' Returns True only if the reply is OK, the local licence update succeeds, and the archive
    ''' notification has no error. Any failure along the way gives False.
    ''' </summary>
    Public Async Function Launcher_AggiornaDatiLicenza() As Task(Of Boolean)
        Dim EsitoBool As Boolean = False

        Dim _mRichiestaDatiLicenza = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaDatiLicenza)()
        ' Waits 15 here, not NP_SECONDI_ATTESA as the other requests do.
        Dim _EsitoLanc = Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioDatiLicenza)(_mRichiestaDatiLicenza, 15)
        ' The outcome is shown before IsOk is checked, so the user sees failures as well as
        ' successes.
        Launcher_MostraEsitoGlobale_Old(_EsitoLanc, "Recupero dati licenza", Nothing, "", True)
        If _EsitoLanc.IsOk Then
            'Aggiornamento della licenza sul DB, solo per il Launcher, perché sul DB centrale i dati sono aggiornati a parte.
            EsitoBool = MainInstaller.AnagraficaStudio.AggiornaLicenzaDaLauncher(_EsitoLanc.GetdatoAggiuntivoTipizzato)
            ' Runs even when AggiornaLicenzaDaLauncher returned False, because the archive
            ' notification is independent of that result. An error from it only forces the result
            ' down to False.
            Dim EsitoConfiguraArch = Await Launcher_ComunicaConnessioneArchivio()
            If EsitoConfiguraArch.IsErrore Then EsitoBool = False
        End If
        Return EsitoBool
    End Function

    ''' <summary>
    ''' Follows the same steps and gives the same True/False result as Launcher_AggiornaDatiLicenza.
    ''' The difference is how the archive notification is awaited.
    ''' </summary>
    Public Async Function Launcher_AggiornaDatiLicenzaErrato() As Task(Of Boolean)
        Dim EsitoBool As Boolean = False

        Dim _mRichiestaDatiLicenza = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaDatiLicenza)()
        Dim _EsitoLanc = Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioDatiLicenza)(_mRichiestaDatiLicenza, 15)
        Launcher_MostraEsitoGlobale_Old(_EsitoLanc, "Recupero dati licenza", Nothing, "", True)

        If _EsitoLanc.IsOk Then
            'Aggiornamento della licenza sul DB, solo per il Launcher, perché sul DB centrale i dati sono aggiornati a parte.
            EsitoBool = MainInstaller.AnagraficaStudio.AggiornaLicenzaDaLauncher(_EsitoLanc.GetdatoAggiuntivoTipizzato)
            ' The archive notification runs on a thread-pool task, and .Result blocks the current
            ' thread until it finishes, instead of awaiting it.
            If Task.Run(Async Function() As Task(Of CEsitoOperazione(Of CMessaggioAggiornaConfigurazione))
                            Return Await Launcher_ComunicaConnessioneArchivio()
                        End Function).Result.IsErrore Then
                EsitoBool = False
            End If
        End If
        Return EsitoBool
    End Function

    ''' <summary>
    ''' The tax codes list is assigned by reference to the request.
    ''' </summary>
    Public Async Function Launcher_DURC_Download(pApplicativo As String, pCodiciFiscali As List(Of String)) As Task(Of CEsitoOperazione(Of CMessaggioRispostaDurc))
        Dim mRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaDurc)()
        mRichiesta.applicativo = pApplicativo
        mRichiesta.cod_fiscale = pCodiciFiscali

        Return Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioRispostaDurc)(mRichiesta, NP_SECONDI_ATTESA)
    End Function

    ''' <summary>
    ''' Each date defaults to #12:00:00 AM#, which is Date.MinValue. Omitted lists stay Nothing in
    ''' the request.
    ''' </summary>
    Public Async Function Launcher_EFatt_DownloadDatiFatture(Optional pDal As Date = #12:00:00 AM#, Optional pAl As Date = #12:00:00 AM#, Optional pCommittenti As List(Of String) = Nothing, Optional pPrestatori As List(Of String) = Nothing) As Task(Of CEsitoOperazione(Of CMessaggioRispostaElencoFatture))
        Dim mRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaElencoFatture)()
        mRichiesta.data_inizio = pDal
        mRichiesta.data_fine = pAl
        mRichiesta.committenti = pCommittenti
        mRichiesta.prestatori = pPrestatori

        Return Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioRispostaElencoFatture)(mRichiesta, NP_SECONDI_ATTESA)
    End Function
    ''' <summary>
    ''' Only the path of the XML file goes in the request, so the file must exist where the launcher
    ''' can read it.
    ''' </summary>
    Public Async Function Launcher_EFatt_SaveFattura(pPercorsoXML As String, pCodSync As String, pIsTest As Boolean, pCheckSchema As Boolean) As Task(Of CEsitoOperazione(Of CMessaggioRispostaSaveFattura))
        Dim mRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaSaveFattura)()
        mRichiesta.check_schema = pCheckSchema
        mRichiesta.cod_sinc = pCodSync
        mRichiesta.istest = pIsTest
        mRichiesta.PercorsoXmlFattura = pPercorsoXML

        Return Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioRispostaSaveFattura)(mRichiesta, NP_SECONDI_ATTESA)
    End Function

    Public Async Function Launcher_EFatt_DownloadListaFatture(pListaIdFatture As List(Of String), pDecodificaP7M As Boolean, pPercorsoFileRisultato As String) As Task(Of CEsitoOperazione(Of CMessaggioRispostaDownloadFatture))
        Dim mRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaDownloadFatture)()
        mRichiesta.DecodificaP7m = pDecodificaP7M
        ' The result path is stored in NomeFileZip.
        mRichiesta.NomeFileZip = pPercorsoFileRisultato
        mRichiesta.ListaIdFatture = pListaIdFatture

        Return Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioRispostaDownloadFatture)(mRichiesta, NP_SECONDI_ATTESA)
    End Function

#End Region

End Module
