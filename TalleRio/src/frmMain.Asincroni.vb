Imports TMaxCommon
Imports GecoWebScraping

Imports System.Threading.Tasks
Imports System.Threading

Imports MessaggiTrayGeco
Imports TalleRio.CCheckEsercizio
Imports GestioneEccezioni
Imports TMaxLabCommon.IMailProvider
Imports System.Windows.Forms
Imports System.Security.Cryptography

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates the shared pipe client and awaits its connection to the launcher. While the connect
    ''' is awaited, gConnessioneLauncherInCorso is True. The result is both stored in
    ''' gLauncherConnesso and returned. pNPClientID must be GUID text, or the Guid constructor
    ''' throws before any connection is tried.
    ''' </summary>
    Public Async Function ConfiguraNamedPipes(pNPName As String, pNPClientID As String) As Task(Of Boolean)
        'L'iniziaizzazione delle namedpipes prevede anche la connessione al launcher eseguita ad ogni connessione
        'Il main verificherà se è connesso o meno al launcher tramite la variabile booleana "gLauncherConnesso"
        FunzioniEStampeBralaTix.gLauncherConnesso = False
        FunzioniEStampeBralaTix.gConnessioneLauncherInCorso = True
        FunzioniEStampeBralaTix.gMainNamedPipes = New TMaxNamedPipes.CNamedPipesClient(pNPName, New Guid(pNPClientID))
        Dim lEsito As CEsitoOperazione = Await FunzioniEStampeBralaTix.gMainNamedPipes.Connetti()
        FunzioniEStampeBralaTix.gConnessioneLauncherInCorso = False
        If Not lEsito.IsOk Then
            ' Caption for the failure message, built from the launcher name in the version
            ' configuration.
            Dim lTest As String = "Collegamento " & FunzioniGlobali.gConfigurazioneVersione.File.NomeLauncher

            FunzioniEStampeBralaTix.Launcher_MostraEsitoGlobale_Old(lEsito, lTest, Nothing, "", True)
        End If
        ' Set only after any failure message has been shown, so the flag stays False while that
        ' message is on screen.
        FunzioniEStampeBralaTix.gLauncherConnesso = lEsito.IsOk
        Return FunzioniEStampeBralaTix.gLauncherConnesso
    End Function
    ''' <summary>
    ''' Loads the CMultidialogo_Licenza row whose numeric "id" is 2 and passes it to the
    ''' postalisation manager's postage query. Progress messages go into a local list.
    ''' </summary>
    Private Async Function MD_LeggiCapDisponibili() As Task
        Dim lConfig As CMultidialogo_Licenza = MainDB.CaricaOggettoDaCampoNumerico(GetType(CMultidialogo_Licenza), "id", 2, True)
        Dim lProgresso As New List(Of CMessaggio)
        Await MainPostalizzazione.MD_GetAvaiablePostages("test", lConfig, lProgresso)

    End Function

    ''' <summary>
    ''' When the launcher is not connected, no check runs and True is returned. Otherwise a False
    ''' result also ends the application, with EsecuzioneApplicazioneAnnullata set before
    ''' Application.Exit, the same pair frmMain_Load uses when start-up fails.
    ''' </summary>
    Public Async Function ChiediDatiLicenzaALauncher(pForzaAggiornamento As Boolean) As Task(Of Boolean)
        Dim lOK As Boolean = True
        If gLauncherConnesso Then
            ' Captured before any refresh, so a changed customer code can be detected afterwards.
            Dim lCodCliAttuale As String = FunzioniEStampeBralaTix.MainInstaller().AnagraficaStudio.CodiceCliente
            ' The launcher is asked for licence data only for a demo licence or a forced refresh.
            ' Otherwise lOK stays True and only the checks below run.
            If FunzioniEStampeBralaTix.MainInstaller().AnagraficaStudio.IsDemo() OrElse pForzaAggiornamento Then
                'Richiede al launcher i dati della licensa e aggiorna l'oggetto studio qualora non ci fosse modo di acquisirli dal DB
                'Esempio: non ho mai installato il programma, quindi non ho il DB, ma ho una licenza passata come parametro della chiamata del launcher
                'Se il launcher non conosce l'esito non è OK ma io come programma launcher sono stato chiamato con una licenza nei parametri, quella licenza viene caricata e posso entrare in modulita demo.
                lOK = Await FunzioniEStampeBralaTix.Launcher_AggiornaDatiLicenza()
            End If
            If lOK Then
                ' The QuiCondominio brand may not run on a demo licence. Still being demo after
                ' the refresh means no valid code, so access is refused.
                If FunzioniGlobali.gConfigurazioneVersione.File.Versione = eBrand.QuiCondominio AndAlso FunzioniEStampeBralaTix.MainInstaller().AnagraficaStudio.IsDemo Then
                    FunzioniGlobali.MSMsgBox("Codice licenza non presente: è necessario attivare un codice di licenza valido di " & FunzioniGlobali.gConfigurazioneVersione.File.Nome & ", impossibile accedere al programma.", Nothing, MsgBoxStyle.Critical, Nothing)
                    lOK = False
                ElseIf lCodCliAttuale <> FunzioniEStampeBralaTix.MainInstaller().AnagraficaStudio.CodiceCliente Then
                    FunzioniGlobali.MSMsgBox("I dati della licenza sono stati aggiornati." & vbCrLf & vbCrLf & "Riavviare il programma per rendere effettive le modifiche", Nothing, MsgBoxStyle.Information, Nothing)
                    lOK = False
                ElseIf lOK AndAlso pForzaAggiornamento Then
                    ' Reached only for a forced refresh with an unchanged code. It informs the
                    ' user and keeps lOK True.
                    FunzioniGlobali.MSMsgBox("I dati della licenza sono stati aggiornati.", Nothing, MsgBoxStyle.Information, Nothing)
                End If
            End If
            If Not lOK Then
                FunzioniEStampeBralaTix.MainInstaller().EsecuzioneApplicazioneAnnullata = True
                Application.Exit()
            End If
        End If
        Return lOK
    End Function
    Async Function FaiBackup() As Task(Of Boolean)
        Dim lEsitoBackup As Boolean = False
        Dim lMess As New CMessaggioRichiestaBackup

        ' Needs gMainNamedPipes, which ConfiguraNamedPipes creates. Waits up to NP_SECONDI_ATTESA
        ' for the typed reply, and the outcome is always shown.
        Dim lEsito As CEsitoOperazione(Of CMessaggioRichiestaBackup) = Await FunzioniEStampeBralaTix.gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioRichiestaBackup)(lMess, NP_SECONDI_ATTESA)
        Dim lTest As String = "Fai backup"

        FunzioniEStampeBralaTix.Launcher_MostraEsitoGlobale_Old(lEsito, lTest, Nothing, "", True)

        Return lEsitoBackup
    End Function
    ''' <summary>
    ''' Async Sub, so callers cannot await it. The end is marked by gScaricoRHBancoPostaInCorso
    ''' being cleared and by the result window. Builds one request with an entry per condominium and
    ''' a document per selected type per account, downloads it with a cancellable progress window,
    ''' then optionally merges files into cumulative ones.
    ''' </summary>
    Public Async Sub ScaricaBancoPostaAsync(pImpostazioni As CFlussiTelematici_ImpostazioniDownloadBancoPosta)
        Dim lMess As CMessaggio

        Dim lListaMess As New List(Of CMessaggio)
        Dim lNomeFilePoste = ""

        ' Cleared after the Try block, so it is reset even when the download throws.
        FunzioniEStampeBralaTix.gScaricoRHBancoPostaInCorso = True

        Dim lInfoSessione As New CGestoreGeCoWebScaping_Login
        lInfoSessione.Utente = pImpostazioni.LinkAmministratore.LinkAnagrafica.RagioneSociale
        lInfoSessione.TipoUtenza = GecoWebScraping.Classi.TipologiaUtenza_Enum.BancoPostaOnline
        ' The session is looked up by the administrator's business name with the BancoPosta online
        ' user type.
        Dim lSessione As CGestoreGeCoWebScaping_Sessione = MainGestoreGeCoWebScaping().GetSessione(lInfoSessione, True)

        Dim lRHBP As New GecoWebScraping.Classi.CBPIOLRichiesta
        Dim lListaOperazioniCondomini As New Dictionary(Of String, GecoWebScraping.Classi.CBPIOLRichiestaCondominio)
        Dim lOperazioneCondominio As GecoWebScraping.Classi.CBPIOLRichiestaCondominio = Nothing

        ' When the settings carry no account links, the administrator's are loaded, limited to
        ' active accounts and condominiums if SoloContiECondominiAttivi is set.
        Dim lPontiConti As CPerCollection = pImpostazioni.PontiConti
        If Not FunzioniEStampeBralaTix.COLL_IsNotEmpty(lPontiConti) Then
            lPontiConti = FunzioniEStampeBralaTix.MainGestoreFlussiTelematici().GetPontiContiCondominioPerBancoPosta(pImpostazioni.LinkAmministratore, pImpostazioni.SoloContiECondominiAttivi)
        End If

        For Each lPontoConto As CPonteCondominioConto In lPontiConti
            Dim lCodAziendaBP As String = lPontoConto.LinkCondominio.GetCodiceAziendaBP()
            Dim lNumeroConto As String = lPontoConto.LinkConto.GetIBANPulito()
            ' Keyed by the condominium's company code, so several accounts of one condominium
            ' share a single request entry. Only the first one creates it.
            If Not lListaOperazioniCondomini.TryGetValue(lCodAziendaBP, lOperazioneCondominio) Then
                lOperazioneCondominio = lRHBP.AggiungiCondominio(lCodAziendaBP, lPontoConto.LinkCondominio.CodiceFiscale, lPontoConto.LinkCondominio.Nome)
                lListaOperazioniCondomini.Add(lCodAziendaBP, lOperazioneCondominio)
            End If
            ' Example name: condominium "Alfa", account number 123 gives "Alfa_<start>_<end>_123"
            ' after FILE_FixName. The prefixes RH_, 896_ and MOV_ keep the three document types of
            ' one account apart.
            Dim lBaseNomeFile As String = lPontoConto.LinkCondominio.Nome & "_" & FunzioniGlobali.FormattaData(pImpostazioni.DataInizio, eTipoFormatoData.eFTD_CortaNoSimboli)
            lBaseNomeFile &= "_" & FunzioniGlobali.FormattaData(pImpostazioni.DataFine, eTipoFormatoData.eFTD_CortaNoSimboli)
            lBaseNomeFile &= "_" & lPontoConto.LinkConto.Numero
            lBaseNomeFile = FunzioniGlobali.FILE_FixName(lBaseNomeFile)
            ' lNomeFilePoste is overwritten by each queued file. After the loop it holds the last
            ' path, which the log and error messages below use.
            If pImpostazioni.ScaricaRH Then
                lNomeFilePoste = pImpostazioni.PathDownload & "\RH_" & lBaseNomeFile & ".txt"
                lOperazioneCondominio.AggiungiContoCorrente(lNumeroConto, GecoWebScraping.Classi.PosteBPIOLTipoDocumento.EstrattoDelConto, pImpostazioni.DataInizio, pImpostazioni.DataFine, lNomeFilePoste)
            End If
            If pImpostazioni.Scarica896 Then
                lNomeFilePoste = pImpostazioni.PathDownload & "\896_" & lBaseNomeFile & ".txt"
                ' Only the 896 document is given TipoDataListaMovimenti.
                lOperazioneCondominio.AggiungiContoCorrente896(lNumeroConto, GecoWebScraping.Classi.PosteBPIOLTipoDocumento.Mod896, pImpostazioni.DataInizio, pImpostazioni.DataFine, lNomeFilePoste, pImpostazioni.TipoDataListaMovimenti)
            End If
            If pImpostazioni.ScaricaListaMovimenti Then
                ' The movements list is saved as PDF. The other two types are text files.
                lNomeFilePoste = pImpostazioni.PathDownload & "\MOV_" & lBaseNomeFile & ".pdf"
                lOperazioneCondominio.AggiungiContoCorrente(lNumeroConto, GecoWebScraping.Classi.PosteBPIOLTipoDocumento.ListaMovimenti, pImpostazioni.DataInizio, pImpostazioni.DataFine, lNomeFilePoste)
            End If
        Next
        Try
            ' Progress(Of T) invokes MostraAvanzamentoBancoPosta on the synchronization context
            ' captured at creation, here the UI thread.
            Dim lProgressBP As New Progress(Of GecoWebScraping.Classi.CProgressoElaborazione)(AddressOf MostraAvanzamentoBancoPosta)
            ' Kept in fields, where the cancel handler passed to the progress window can reach the
            ' token source and the window.
            mCancellationTokenSourceBancoPosta = New CancellationTokenSource()
            mProgressoBancoPosta = New CProgressoOperazione
            mProgressoBancoPosta.Inizializza(True, 0, 0, 1, True, New CProgressoOperazione.DelegatoAnnullamentoProgressoOperazione(AddressOf DelegatoAnnullamentoBancoPosta), False, FunzioniEStampeBralaTix.MainController().MainForm, ContentAlignment.TopRight)
            mProgressoBancoPosta.Aggiorna(0, "", "")
            Dim lEsito As GecoWebScraping.Classi.CEsitoOperazione = Await lSessione.Form.DownloadDatiBPIOLAsync(lRHBP, mCancellationTokenSourceBancoPosta, FunzioniEStampeBralaTix.MainInstaller().AnagraficaStudio.CodiceCliente, FunzioniEStampeBralaTix.MainInstaller().AnagraficaStudio.CodiceControlloOnline, False, GecoWebScraping.Classi.TipoLoginEnum.BancoPostaOnline, True, FunzioniFrameWorkMS.GlobParametriComuniProgramma.AbilitaDebug, lProgressBP, 30)
            FunzioniEStampeBralaTix.MainGestoreGeCoWebScaping().AggiornaLogConEsito(lEsito, Nothing, lListaMess, lNomeFilePoste, "", 999)
            mProgressoBancoPosta.Termina()
            ' Stored on the settings, so the merge below and ScaricaBancoPosta_DopoDownload, which
            ' receives pImpostazioni, can read it.
            pImpostazioni.UltimaRispostaDownload = lEsito
        Catch ex As Exception
            ' An exception adds two error messages, a fixed one and the exception text, both tied
            ' to lNomeFilePoste.
            lMess = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante lo scaricamento dei dati da BancoPosta", lNomeFilePoste, "", False)
            lListaMess.Add(lMess)
            lMess = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, lNomeFilePoste, "", False)
            lListaMess.Add(lMess)
        End Try
        FunzioniEStampeBralaTix.gScaricoRHBancoPostaInCorso = False
        If Not pImpostazioni.UltimaRispostaDownload.datoAggiuntivo Is Nothing Then
            ' datoAggiuntivo is read as the BancoPosta reply. Merging runs only when it lists at
            ' least one condominium.
            Dim lRispostaBP As GecoWebScraping.Classi.CBPIOLRisposta = pImpostazioni.UltimaRispostaDownload.datoAggiuntivo
            If Not lRispostaBP.Condomini Is Nothing AndAlso lRispostaBP.Condomini.Count > 0 Then
                ' Gives, for example, "RH_000_Cumulativo_<start>.txt", which carries only the
                ' start date. A type is merged only when both its download flag and its merge flag
                ' are set. The movements list is never merged.
                Dim lBaseNomeFile As String = "000_Cumulativo_" & FunzioniGlobali.FormattaData(pImpostazioni.DataInizio, eTipoFormatoData.eFTD_CortaNoSimboli)
                If pImpostazioni.ScaricaRH AndAlso pImpostazioni.MergeRH Then
                    DoMergeFilePoste(lRispostaBP, GecoWebScraping.Classi.PosteBPIOLTipoDocumento.EstrattoDelConto, pImpostazioni.PathDownload & "\RH_" & lBaseNomeFile & ".txt")
                End If
                If pImpostazioni.Scarica896 AndAlso pImpostazioni.Merge896 Then
                    DoMergeFilePoste(lRispostaBP, GecoWebScraping.Classi.PosteBPIOLTipoDocumento.Mod896, pImpostazioni.PathDownload & "\896_" & lBaseNomeFile & ".txt")
                End If
            End If
        End If
        ' The result window opens only when messages exist. It receives
        ' ScaricaBancoPosta_DopoDownload as its callback, with pImpostazioni as the callback's
        ' argument.
        If lListaMess.Count > 0 Then
            Dim f As New frmMessaggio

            f.Carica(eTipoFrmMessaggio.Informazione, lListaMess, "SCARICO DATI BANCOPOSTA", "", "Risultato download", "", FunzioniEStampeBralaTix.MainController().MainForm, "", False, False, "", False, Nothing, Nothing, False, AddressOf ScaricaBancoPosta_DopoDownload, pImpostazioni)
        End If
    End Sub

End Class
