Imports MessaggiTrayGeco
Imports TMaxCommon

''' <summary>
''' The program's side of the talk with its launcher over the named pipe: connection at start-up (NP_*), the demo
''' counter and the requests that go to the launcher instead of the services server when it is connected
''' (Launcher_*). Every request carries the studio's credentials through Launcher_InizializzaMessaggio.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

    Public Const NP_SECONDI_ATTESA As Integer = 15

    ''' <summary>
    ''' Connects to the launcher's pipe pNomePipe as client pIdClient and keeps the client in gMainNamedPipes.
    ''' Returns True, and sets gLauncherConnesso, only if the launcher accepted the connection.
    ''' </summary>
    Public Async Function NP_RichiediDatiServer(pNomePipe As String, pIdClient As String) As Task(Of Boolean)
        gLauncherConnesso = False
        gConnessioneLauncherInCorso = True
        Try
            Dim lIdClient As Guid
            If Not Guid.TryParse(pIdClient, lIdClient) Then
                MainController.ScriviLog(TipoLog.Errore, "NP_RichiediDatiServer", "Identificativo client non valido: " & pIdClient)
                Return False
            End If
            gMainNamedPipes = New TMaxNamedPipes.CNamedPipesClient(pNomePipe, lIdClient)
            Dim lEsito As CEsitoOperazione = Await gMainNamedPipes.Connetti()
            If Not lEsito.IsOk Then
                MainController.ScriviLog(TipoLog.Errore, "NP_RichiediDatiServer", Launcher_GetTestoEsito(lEsito))
            End If
            gLauncherConnesso = lEsito.IsOk
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "NP_RichiediDatiServer", ex.Message, ex.StackTrace, ex)
            gLauncherConnesso = False
        Finally
            gConnessioneLauncherInCorso = False
        End Try
        Return gLauncherConnesso
    End Function

    ''' <summary>Tells the launcher that the program has finished its start-up changes.</summary>
    Public Async Function NP_RichiediAggiornamentoModificheApplicazioneCompletate() As Task(Of CEsitoOperazione(Of CMessaggioAggiornaConfigurazione))
        Dim lRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioAggiornaConfigurazione)()
        lRichiesta.ModificheApplicazioneCompletate = True
        Dim lEsito = Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioAggiornaConfigurazione)(lRichiesta, NP_SECONDI_ATTESA)
        Launcher_MostraEsitoGlobale_Old(lEsito, "Aggiornamento configurazione", Nothing, "", True)
        Return lEsito
    End Function

    ''' <summary>Tells the launcher which archive (database, server, port) the program is connected to.</summary>
    Public Async Function Launcher_ComunicaConnessioneArchivio() As Task(Of CEsitoOperazione(Of CMessaggioAggiornaConfigurazione))
        Dim lRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioAggiornaConfigurazione)()
        lRichiesta.NomeArchivio = MainDB.DBName
        lRichiesta.ServerArchivio = MainDB.DbPath
        lRichiesta.PortaArchivio = MainDB.DBPort
        Dim lEsito = Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioAggiornaConfigurazione)(lRichiesta, NP_SECONDI_ATTESA)
        Launcher_MostraEsitoGlobale_Old(lEsito, "Connessione archivio", Nothing, "", True)
        Return lEsito
    End Function

    ''' <summary>
    ''' Counts one more start of the demo at the launcher. Returns True when the launcher counted it.
    ''' </summary>
    Public Async Function NumeratoreDemo_AggiornaNumero() As Task(Of Boolean)
        If Not gLauncherConnesso Then Return False
        Dim lRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioAggiornaNumeratoreDemo)()
        Dim lEsito = Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioAggiornaNumeratoreDemo)(lRichiesta, NP_SECONDI_ATTESA)
        If lEsito.IsOk Then
            MainController.ScriviLog(TipoLog.Notifica, "NumeratoreDemo_AggiornaNumero", "Avvio DEMO n. " & lEsito.GetdatoAggiuntivoTipizzato.Numero)
        End If
        Return lEsito.IsOk
    End Function

    ''' <summary>Asks the launcher to register this workstation on the licence.</summary>
    Public Async Function Launcher_RegistraPostazione() As Task(Of CEsitoOperazione(Of CMessaggioRegistraPostazione))
        Dim lRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioRegistraPostazione)()
        Dim lPostazione As CGestoreServizi_LicenzaGeCo_Postazione = MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale
        If lPostazione IsNot Nothing Then
            lRichiesta.NomeMacchina = lPostazione.NomeMacchina
            lRichiesta.CodiceMacchina = lPostazione.CodiceMacchina
            lRichiesta.DataAttivazione = lPostazione.DataAttivazione
            lRichiesta.SistemaOperativo = lPostazione.SistemaOperativo
            lRichiesta.VersioneProgramma = lPostazione.VersioneProgramma
            lRichiesta.VersioneDB = lPostazione.VersioneDB
        End If
        Return Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioRegistraPostazione)(lRichiesta, NP_SECONDI_ATTESA)
    End Function

    ''' <summary>Asks the state of the e-invoices described by the XML file pPercorsoXmlRicerca.</summary>
    Public Async Function Launcher_EFatt_GetStatoFatture(pPercorsoXmlRicerca As String, pCodiceSincronizzazione As Integer) As Task(Of CEsitoOperazione(Of CMessaggioRispostaSearchFattura))
        Dim lRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaSearchFattura)()
        lRichiesta.PercorsoXmlRicerca = pPercorsoXmlRicerca
        lRichiesta.cod_sinc = pCodiceSincronizzazione
        Return Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioRispostaSearchFattura)(lRichiesta, NP_SECONDI_ATTESA)
    End Function

    ''' <summary>Sends the privacy legend file pPercorsoFile to the services through the launcher.</summary>
    Public Async Function Launcher_Privacy_UploadDati(pPercorsoFile As String) As Task(Of CEsitoOperazione(Of CMessaggioRispostaUploadDatiPrivacy))
        Dim lRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaUploadDatiPrivacy)()
        lRichiesta.PercorsoFile = pPercorsoFile
        Return Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioRispostaUploadDatiPrivacy)(lRichiesta, NP_SECONDI_ATTESA)
    End Function

    ''' <summary>Asks the list of wrong fiscal codes through the launcher.</summary>
    Public Async Function Launcher_ScaricaCF_Errati() As Task(Of CEsitoOperazione(Of CMessaggioRispostaCFErrati))
        Dim lRichiesta = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaCFErrati)()
        Return Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioRispostaCFErrati)(lRichiesta, NP_SECONDI_ATTESA)
    End Function

    ''' <summary>
    ''' Sends pRichiesta to the launcher and returns its reply read as TRisposta; without a launcher the outcome is
    ''' an error.
    ''' </summary>
    Public Async Function EsegueComando(Of TRichiesta As CMessaggioNamedPipesBase, TRisposta)(pRichiesta As TRichiesta) As Task(Of CEsitoOperazione(Of TRisposta))
        If Not gLauncherConnesso OrElse gMainNamedPipes Is Nothing Then
            Dim lEsito As New CEsitoOperazione(Of TRisposta)
            lEsito.esito = EsitoOperazioneEnum.Errore
            lEsito.descrizione = "Funzione disponibile solo con " & gConfigurazioneVersione.File.NomeLauncher
            Return lEsito
        End If
        Return Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of TRisposta)(pRichiesta, NP_SECONDI_ATTESA)
    End Function

End Module
