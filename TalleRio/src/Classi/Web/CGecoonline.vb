Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Il sito condominiale (MainGecoonline): servizio e licenza ONL, opzioni, indirizzi, accesso al
''' sito, invio e ricezione dei dati, cartelle e documenti pubblicati. Il log delle operazioni
''' sta in LOG. L'indirizzo del sito viene da URL_SitoOnlineCondominio della configurazione.
''' </summary>
Public Class CGecoonline

    Public Const CODICE_SERVIZIO As String = "ONL"

    Public LOG As New List(Of CMessaggio)

    Private mImpostazioniProgramma As CGecoonline_ImpostazioniProgramma
    Private mInviaRicevi As CGecoonline_InviaRicevi
    Private mCartelle As New List(Of CGecoonline_Cartella)
    Private mInterrompi As Boolean = False
    Private mFrmLog As frmAttesa

    Public Property SincronizzazioneInCorso As Boolean = False

#Region "Servizio e opzioni"

    Public ReadOnly Property Servizio As CGestoreServizi_GeCoonline
        Get
            Return CType(MainGestoreServizi.GetServizioPrincipale(CODICE_SERVIZIO, True, False), CGestoreServizi_GeCoonline)
        End Get
    End Property

    Public ReadOnly Property ImpostazioniProgramma As CGecoonline_ImpostazioniProgramma
        Get
            If mImpostazioniProgramma Is Nothing Then
                mImpostazioniProgramma = New CGecoonline_ImpostazioniProgramma
                mImpostazioniProgramma.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
            End If
            Return mImpostazioniProgramma
        End Get
    End Property

    Public ReadOnly Property InviaRicevi As CGecoonline_InviaRicevi
        Get
            If mInviaRicevi Is Nothing Then mInviaRicevi = New CGecoonline_InviaRicevi
            Return mInviaRicevi
        End Get
    End Property

    ''' <summary>Ricomincia lo scambio dati da zero (dati ricevuti e log).</summary>
    Public Sub ResettaInviaRicevi()
        mInviaRicevi = New CGecoonline_InviaRicevi
        LOG.Clear()
        mInterrompi = False
    End Sub

    ''' <summary>
    ''' Il servizio si può usare su questa postazione (licenza ONL) e, con un condominio, è
    ''' attivo per quel condominio. Con pMostraLog i motivi vengono mostrati.
    ''' </summary>
    Public Function VerificaServizio(Optional pCondominio As CCondominio = Nothing, Optional pMostraLog As Boolean = True, Optional pSoloLicenza As Boolean = False) As Boolean
        If Not MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, CODICE_SERVIZIO, pMostraLog, pSoloLicenza) Then Return False
        If AssignedAndSet(pCondominio) Then
            Dim vServizio As Object = Servizio
            Dim vCondominio As Object = Nothing
            Try
                vCondominio = vServizio.GetServizioCondominio(pCondominio, False, True)
            Catch ex As MissingMemberException
                Return True
            End Try
            If vCondominio Is Nothing Then
                If pMostraLog Then MSMsgBox("Il sito condominiale non è attivo per il condominio " & pCondominio.SysDescrizioneBreve, , MsgBoxStyle.Exclamation)
                Return False
            End If
        End If
        Return True
    End Function

#End Region

#Region "Indirizzi"

    ''' <summary>
    ''' L'indirizzo del sito: URL_SitoOnlineCondominio della configurazione (con http:// se
    ''' manca lo schema), altrimenti quello dell'applicazione.
    ''' </summary>
    Public Function GetURL_Gecoonline(pServerTest As Boolean) As String
        Dim sUrl As String = If(gConfigurazioneVersione.File.URL_SitoOnlineCondominio, "").Trim.TrimEnd("/"c)
        If sUrl = "" Then Return MainInstaller.Applicazione_GetURLGestioneOnline(False)
        If Not sUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso Not sUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then sUrl = "http://" & sUrl
        Return sUrl
    End Function

    ''' <summary>L'indirizzo dei servizi del sito: quello delle opzioni, altrimenti quello del sito.</summary>
    Public Function GetURL_Servizio() As String
        Dim sUrl As String = ImpostazioniProgramma.URL_Servizio
        If sUrl = "" Then sUrl = GetURL_Gecoonline(MainGestoreServizi.ServerTest)
        Return sUrl.TrimEnd("/"c)
    End Function

    ''' <summary>Apre il sito già autenticato con l'utente online dell'anagrafica.</summary>
    Public Function DoLogin(pAnagrafica As CAnagrafica, pMostraErrori As Boolean) As Boolean
        If Not VerificaServizio(Nothing, pMostraErrori) Then Return False
        If pAnagrafica.UtenteOnline = "" Then
            If pMostraErrori Then MSMsgBox(pAnagrafica.RagioneSociale & " non ha un utente per il sito condominiale", , MsgBoxStyle.Exclamation)
            Return False
        End If
        Dim sLogin As String = If(ImpostazioniProgramma.URL_Login <> "", ImpostazioniProgramma.URL_Login.TrimEnd("/"c), GetURL_Servizio())
        sLogin &= "/index.php?cod=" & Uri.EscapeDataString(MainInstaller.AnagraficaStudio.CodiceCliente) & "&username=" & Uri.EscapeDataString(pAnagrafica.UtenteOnline) & "&password=" & Uri.EscapeDataString(pAnagrafica.PasswordOnline)
        Return Web_OpenURL(sLogin, LOG, CGecoonline_InviaRicevi.GRUPPO_LOG)
    End Function

#End Region

#Region "SQL"

    ''' <summary>
    ''' Gli Id delle anagrafiche gestite dal sito: i nominativi delle quote di esercizi pubblicati
    ''' e i fornitori; con pSoloAbilitate solo chi ha un utente online.
    ''' </summary>
    Public Function GetSQL_AnagraficheElaborabili(pSoloAbilitate As Boolean) As String
        Dim sSQL As String = "Select Distinct Anagrafica.Id From Anagrafica Left Join QuotePersona On QuotePersona.Id_Anagrafica = Anagrafica.Id" &
                             " Left Join Esercizi On Esercizi.Id = QuotePersona.Id_Esercizio" &
                             " Where (Esercizi.Sito_Gecoonline = 'S' Or Anagrafica.Fornitore = 'S')"
        If pSoloAbilitate Then sSQL &= " And Coalesce(Anagrafica.Utente_Online, '') <> ''"
        Return sSQL
    End Function

    ''' <summary>Gli Id delle quote degli esercizi pubblicati sul sito.</summary>
    Public Function GetSQL_QuotePersoneElaborabili() As String
        Return "Select QuotePersona.Id From QuotePersona Inner Join Esercizi On Esercizi.Id = QuotePersona.Id_Esercizio Where Esercizi.Sito_Gecoonline = 'S'"
    End Function

#End Region

#Region "Sincronizzazione"

    ''' <summary>Chiede di interrompere la sincronizzazione in corso; True se c'è da fermarsi.</summary>
    Public Function DoInterrompiSincronizzazioneSito() As Boolean
        Return mInterrompi
    End Function

    Public Sub InterrompiSincronizzazione()
        mInterrompi = True
    End Sub

    ''' <summary>
    ''' Invia al sito i dati da pubblicare (con pInviaDati), poi scarica i dati modificati sul
    ''' sito e, se ce ne sono da approvare (o con pMostraDatiRicevuti), li apre nella maschera
    ''' dei dati ricevuti. pInterrompi, se dato, viene chiesto fra un passo e l'altro.
    ''' False se il sito non è raggiungibile o rifiuta i dati (il motivo è nel LOG, mostrato).
    ''' </summary>
    Public Function SincronizzaGecoonline(Optional pInviaDati As Boolean = True, Optional pForm As Form = Nothing, Optional pMostraDatiRicevuti As Boolean = True, Optional pInterrompi As Func(Of Boolean) = Nothing, Optional pCondomini As CPerCollection = Nothing) As Boolean
        If SincronizzazioneInCorso Then Return False
        If Not VerificaServizio(Nothing, True) Then Return False

        Dim bOk As Boolean = True
        SincronizzazioneInCorso = True
        mInterrompi = False
        If pForm IsNot Nothing Then pForm.Cursor = Cursors.WaitCursor
        Try
            If pInviaDati Then bOk = InviaRicevi.Sincronizza_InviaDati(pCondomini)
            If bOk AndAlso (pInterrompi Is Nothing OrElse Not pInterrompi()) Then
                bOk = InviaRicevi.Sincronizza_ScaricaDatiModificati(True, False)
            End If
        Finally
            SincronizzazioneInCorso = False
            If pForm IsNot Nothing Then pForm.Cursor = Cursors.Default
        End Try

        If Not bOk OrElse (LOG.Count > 0 AndAlso Not ImpostazioniProgramma.InviaRicevi_ChiudiLogSeOK) Then
            Dim vFrm As New frmMessaggio
            vFrm.Carica(eTipoFrmMessaggio.ListaMessaggi, LOG, "SITO CONDOMINIALE", "", "Invio e ricezione dati", "Dettagli")
        End If

        If bOk AndAlso (InviaRicevi.DatiRicevuti.DaApprovare.Count > 0 OrElse pMostraDatiRicevuti) Then
            InviaRicevi.DatiRicevuti.RichiamaModifica()
        End If
        Return bOk
    End Function

    ''' <summary>Riporta nel nuovo sito i documenti del vecchio sito dalla data indicata.</summary>
    Public Function TravasaDocumentiDaVecchioGecoonline(pDataIniziale As Date) As Boolean
        Return Travasa("documenti", pDataIniziale)
    End Function

    ''' <summary>Riporta nel nuovo sito le notizie del vecchio sito dalla data indicata.</summary>
    Public Function TravasaNotizieDaVecchioGecoonline(pDataIniziale As Date) As Boolean
        Return Travasa("notizie", pDataIniziale)
    End Function

    Private Function Travasa(pCosa As String, pDataIniziale As Date) As Boolean
        If Not VerificaServizio(Nothing, True) Then Return False
        LOG.Clear()
        Dim sUrl As String = GetURL_Servizio() & "/sync/travasa.php?" & WEB_StringaLogin(Nothing) & "&cosa=" & pCosa
        If pDataIniziale <> Nothing Then sUrl &= "&data=" & FormattaData(pDataIniziale, eTipoFormatoData.eTFD_AnnoMeseGiorno)
        Dim vRisposta As JObject = ChiamaJSON(sUrl)
        If vRisposta IsNot Nothing Then
            LOG.Add(New CMessaggio(My.Resources.Lvw_Ok16, "Trasferimento " & pCosa & " completato: " & If(vRisposta.Value(Of String)("numero"), "0") & " elementi", CGecoonline_InviaRicevi.GRUPPO_LOG, "", False))
        End If
        Dim vFrm As New frmMessaggio
        vFrm.Carica(eTipoFrmMessaggio.ListaMessaggi, LOG, "SITO CONDOMINIALE", "", "Trasferimento " & pCosa, "Dettagli")
        Return vRisposta IsNot Nothing
    End Function

    Private Function ChiamaJSON(pURL As String) As JObject
        Try
            Using vClient As New WebClient
                vClient.Encoding = System.Text.Encoding.UTF8
                Dim vRisposta As JObject = JObject.Parse(vClient.DownloadString(pURL))
                Dim sEsito As String = If(vRisposta.Value(Of String)("esito"), "")
                If sEsito.ToLower = "ok" Then Return vRisposta
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Il sito ha risposto: " & sEsito, CGecoonline_InviaRicevi.GRUPPO_LOG, "", False))
            End Using
        Catch ex As Exception When TypeOf ex Is WebException OrElse TypeOf ex Is JsonException
            LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile collegarsi al sito " & GetURL_Servizio() & ": " & ex.Message, CGecoonline_InviaRicevi.GRUPPO_LOG, "", False))
        End Try
        Return Nothing
    End Function

#End Region

#Region "Cartelle e documenti"

    ''' <summary>Scarica dal sito l'elenco delle cartelle in cui pubblicare.</summary>
    Public Function ScaricaElencoCartelle() As Boolean
        Dim vRisposta As JObject = ChiamaJSON(GetURL_Servizio() & "/cartelle/elenco.php?" & WEB_StringaLogin(Nothing))
        If vRisposta Is Nothing Then Return False
        mCartelle.Clear()
        Dim vElenco As JArray = TryCast(vRisposta("cartelle"), JArray)
        If vElenco IsNot Nothing Then
            For Each vJ As JObject In vElenco
                Dim vCartella As New CGecoonline_Cartella
                vCartella.IdCartellaWeb = If(vJ.Value(Of String)("id"), "")
                vCartella.Nome = If(vJ.Value(Of String)("nome"), "")
                vCartella.Tipo = If(vJ.Value(Of String)("tipo") = "notizia", eGecoonline_TipoCartella.Notizia, eGecoonline_TipoCartella.Allegati)
                vCartella.CartellaDefault = CType(If(vJ.Value(Of Integer?)("default"), 0), eGecoonline_CartelleDefault)
                mCartelle.Add(vCartella)
            Next
        End If
        Return True
    End Function

    ''' <summary>Le cartelle del sito del tipo indicato (quelle dell'ultimo ScaricaElencoCartelle).</summary>
    Public Function GetCartelleWeb(pTipo As eGecoonline_TipoCartella) As List(Of CGecoonline_Cartella)
        Return mCartelle.FindAll(Function(c) c.Tipo = pTipo)
    End Function

    ''' <summary>
    ''' La cartella del sito per il tipo indicato: la predefinita richiesta se c'è, altrimenti
    ''' la prima di quel tipo; una cartella vuota (Id 0) se il sito non ne ha.
    ''' </summary>
    Public Function GetCartellaWeb(pTipo As eGecoonline_TipoCartella, pDefault As eGecoonline_CartelleDefault) As CGecoonline_Cartella
        Dim vTrovata As CGecoonline_Cartella = Nothing
        For Each vCartella As CGecoonline_Cartella In mCartelle
            If vCartella.Tipo <> pTipo Then Continue For
            If pDefault <> eGecoonline_CartelleDefault.NonDefinita AndAlso vCartella.CartellaDefault = pDefault Then Return vCartella
            If vTrovata Is Nothing Then vTrovata = vCartella
        Next
        If vTrovata Is Nothing Then
            vTrovata = New CGecoonline_Cartella
            vTrovata.Tipo = pTipo
            vTrovata.CartellaDefault = pDefault
        End If
        Return vTrovata
    End Function

    ''' <summary>
    ''' I documenti da pubblicare per un file esportato: uno, con l'allegato del file, la
    ''' descrizione, la data, la cartella e i diritti dei dati di pubblicazione.
    ''' </summary>
    Public Function CreaDocumenti(pFile As Object, pDati As CPubblica_ChiediDati) As CPerCollection
        Dim vRisultato As New CPerCollection(GetType(CGecoonline_Documento))
        Dim sPercorso As String = If(TypeOf pFile Is String, CStr(pFile), CStr(CallByName(pFile, "Percorso", CallType.Get)))
        If sPercorso = "" Then Return vRisultato
        Dim vDocumento As New CGecoonline_Documento
        vDocumento.getCampo("Descrizione").AsString = pDati.Descrizione
        vDocumento.getCampo("Data").AsDateTime = pDati.Data
        Dim vAllegato As CAllegato = vDocumento.Allegati.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        vAllegato.Descrizione = pDati.Descrizione
        vAllegato.Data = pDati.Data
        vAllegato.Percorso = sPercorso
        vAllegato.Gecoonline = True
        If pDati.LinkTipoAllegato IsNot Nothing Then vAllegato.LinkTipo = pDati.LinkTipoAllegato
        If pDati.LinkCartellaWeb IsNot Nothing Then vAllegato.getCampo("Id_Cartella_GeCoOnline").AsString = pDati.LinkCartellaWeb.IdCartellaWeb
        For Each vDiritto As CDiritto In pDati.DirittiGecoonline.Validi(True)
            vAllegato.DirittiGecoonline.AggiungiNuovo(vDiritto)
        Next
        vRisultato.AggiungiNuovo(vDocumento)
        Return vRisultato
    End Function

    ''' <summary>Scarica dal sito il documento con quell'identificativo in pPercorso.</summary>
    Public Function ScaricaDocumento(pIdEsterno As String, pPercorso As String, pTitolo As String, pSovrascriviSenzaChiedere As Boolean) As Boolean
        If pIdEsterno = "" Then
            LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, pTitolo & ": documento non presente sul sito", CGecoonline_InviaRicevi.GRUPPO_LOG, "", False))
            Return False
        End If
        If My.Computer.FileSystem.FileExists(pPercorso) AndAlso Not pSovrascriviSenzaChiedere Then
            If MSMsgBox("Il file " & pPercorso & " esiste già: sovrascriverlo?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Return False
        End If
        Try
            Using vClient As New WebClient
                vClient.DownloadFile(GetURL_Servizio() & "/documenti/scarica.php?" & WEB_StringaLogin(Nothing) & "&id=" & Uri.EscapeDataString(pIdEsterno), pPercorso)
            End Using
            Return True
        Catch ex As WebException
            LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, pTitolo & ": impossibile scaricare il documento (" & ex.Message & ")", CGecoonline_InviaRicevi.GRUPPO_LOG, "", False))
            Return False
        End Try
    End Function

    ''' <summary>Scarica il documento in un file temporaneo e lo apre.</summary>
    Public Function MostraDocumentoWeb(pIdEsterno As String, pEstensione As String, pTitolo As String) As Boolean
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath, "gecoonline_" & FILE_FixName(pIdEsterno) & pEstensione)
        If Not ScaricaDocumento(pIdEsterno, sFile, pTitolo, True) Then Return False
        Try
            Process.Start(sFile)
            Return True
        Catch ex As Exception
            LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, pTitolo & ": impossibile aprire " & sFile & " (" & ex.Message & ")", CGecoonline_InviaRicevi.GRUPPO_LOG, "", False))
            Return False
        End Try
    End Function

    ''' <summary>Apre la finestra di attesa delle operazioni col sito.</summary>
    Public Sub InizializzaFrmLog()
        LOG.Clear()
        TerminaFrmLog()
        mFrmLog = New frmAttesa
        mFrmLog.Mostra("Collegamento al sito condominiale...", "Sito condominiale")
    End Sub

    Public Sub TerminaFrmLog()
        If mFrmLog IsNot Nothing Then
            mFrmLog.Close()
            mFrmLog = Nothing
        End If
    End Sub

#End Region

End Class
