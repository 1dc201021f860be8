Imports System.IO
Imports System.Net

''' <summary>
''' The services and licence manager (MainGestoreServizi): the licence, its support fee, the workstations and the
''' services bought, as the licence server last reported them (ScaricaDatiOnline); the per-service checks
''' (PuòUsareServizioSuQuestaPostazione); the addresses of the services server (URL_Servizi of the configuration, or
''' the test server). Nothing is ever written as active unless the licence server answered so.
''' </summary>
Public Class CGestoreServizi

    Public Const PERCORSO_SCARICA_SERVIZI As String = "/servizi/licenza/scarica_servizi.php"
    Public Const PERCORSO_AGGIORNA_POSTAZIONE As String = "/servizi/licenza/aggiorna_postazione.php"
    Public Const PERCORSO_INVIA_CONDOMINI As String = "/servizi/licenza/invia_condomini.php"
    Public Const PERCORSO_PING As String = "/servizi/ping.php"
    Public Const GRUPPO_LOG As String = "Gestore servizi"
    Public Const SOTTOGRUPPO_PARAMETRI As String = "GestoreServizi"
    Public Const SECONDI_TIMEOUT_CONNESSIONE As Integer = 10

    ''' <summary>Messages of the last operations, shown by MostraLogStatoServizi and by the callers.</summary>
    Public LOG As New List(Of CMessaggio)

    ''' <summary>True when the test services server is used (IndirizzoServerTest) instead of URL_Servizi.</summary>
    Public ServerTest As Boolean = False

    ''' <summary>The customer's accounting position from the last download.</summary>
    Public SituazioneContabile As eLicenza_SituazioneContabile = eLicenza_SituazioneContabile.NonDefinita

    ''' <summary>The company the licence belongs to, when the licence server reported it.</summary>
    Public Società As CGestoreServizi_Rivenditore

    Private mServizi As CPerCollection
    Private mConnessioneVerificata As Boolean
    Private mEsisteConnessione As Boolean

#Region "Inizializzazione e servizi"
    Public Sub Inizializza()
        DimenticaServizi()
    End Sub

    ''' <summary>
    ''' Servizi > Resetta stato servizi: clears the stored activation and confirmation codes of every service as the archive
    ''' holds it, then forgets the loaded services; the licence server's answer at the next start records them again.
    ''' </summary>
    Public Sub ResetServizi()
        DimenticaServizi()
        RevocaConferme(True)
        DimenticaServizi()
    End Sub

    ''' <summary>Forgets the loaded services; they are read again from the archive on next use.</summary>
    Private Sub DimenticaServizi()
        mServizi = Nothing
        mConnessioneVerificata = False
    End Sub

    ''' <summary>Every studio-wide service recorded in the archive.</summary>
    Public ReadOnly Property Servizi As CPerCollection
        Get
            If mServizi Is Nothing Then
                mServizi = New CPerCollection(True, Me, MainDB)
                mServizi.ListaCondizioni.AggiungiFiltro("", "Id_Servizio_Principale", "=", "0", "", True, " AND ", "", "", Nothing, Nothing)
                mServizi.CaricaElementi(GetType(CGestoreServizi_Principale), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            End If
            Return mServizi
        End Get
    End Property

    ''' <summary>The catalogue entry ("ServiziGeCo") of the service with code pCodice.</summary>
    Public Function GetCatalogoServizio(pCodice As String) As CCatalogo
        Dim lCatalogo As CPerCollection = MainDB.TrovaCollezioneGlobale("ServiziGeCo")
        If lCatalogo Is Nothing Then Return Nothing
        Return lCatalogo.TrovaIlPrimoDalValoreDelCampo("Valore", pCodice)
    End Function

    ''' <summary>The class that handles the service with code pCodice.</summary>
    Public Shared Function GetClasseServizio(pCodice As String) As Type
        Select Case UCase(pCodice)
            Case CGestoreServizi_LicenzaGeCo.CODICE_LICENZA
                Return GetType(CGestoreServizi_LicenzaGeCo)
            Case CGestoreServizi_CanoneGeCo.CODICE_CANONE
                Return GetType(CGestoreServizi_CanoneGeCo)
            Case "770"
                Return GetType(CGestoreServizi_Fiscale_770)
            Case "CU"
                Return GetType(CGestoreServizi_Fiscale_CU)
            Case "CIR"
                Return GetType(CGestoreServizi_Fiscale_CIR)
            Case "CS"
                Return GetType(CGestoreServizi_Fiscale_CS)
            Case "CAFI", "ADECAFI"
                Return GetType(CGestoreServizi_CassettoFiscale)
            Case "ONL"
                Return GetType(CGestoreServizi_GeCoonline)
            Case "PRI", "PRVPLUS"
                Return GetType(CGestoreServizi_Privacy)
            Case "DURC"
                Return GetType(CGestoreServizi_DURC)
            Case "TBRD"
                Return GetType(CGestoreServizi_TBoard)
            Case "VDC"
                Return GetType(CGestoreServizi_VerificaDatiCatastali)
            Case "SIN"
                Return GetType(CGestoreServizi_LavoriSinistri)
            Case "EFATT", "ADEFT", "ADE", "MDEFATT", "ADEINC", "VARDATI"
                Return GetType(CGestoreServizi_Principale_Condominiale)
            Case Else
                Return GetType(CGestoreServizi_Principale)
        End Select
    End Function

    ''' <summary>
    ''' The studio-wide service with code pCodice. When the archive has none and pCreaSeMancante is set, a new record
    ''' (not active, not saved) of the right class is returned; with pMostraAvviso a missing one is reported.
    ''' </summary>
    Public Function GetServizioPrincipale(pCodice As String, Optional pCreaSeMancante As Boolean = True, Optional pMostraAvviso As Boolean = False) As CGestoreServizi_Principale
        For Each lServizio As CGestoreServizi_Principale In Servizi
            If String.Equals(lServizio.GetCodiceServizio(), pCodice, StringComparison.OrdinalIgnoreCase) Then
                If lServizio.GetType Is GetClasseServizio(pCodice) Then Return lServizio
                ' Loaded as a generic service: read it again as its own class.
                Dim lProprio As CGestoreServizi_Principale = MainDB.CaricaOggettoDaCampoNumerico(GetClasseServizio(pCodice), "id", lServizio.Id)
                If lProprio IsNot Nothing Then
                    Servizi.Remove(lServizio)
                    Servizi.AggiungiNuovo(lProprio)
                    Return lProprio
                End If
                Return lServizio
            End If
        Next
        If pMostraAvviso Then MSMsgBox("Il servizio " & pCodice & " non è presente nella licenza", Nothing, MsgBoxStyle.Exclamation, Nothing)
        If Not pCreaSeMancante Then Return Nothing
        Dim lNuovo As CGestoreServizi_Principale = Activator.CreateInstance(GetClasseServizio(pCodice))
        lNuovo.Codice = pCodice
        lNuovo.LinkTipo = GetCatalogoServizio(pCodice)
        Servizi.AggiungiNuovo(lNuovo)
        Return lNuovo
    End Function

    Public Function GetServizioPrincipale_Condominiale(pCodice As String, Optional pCreaSeMancante As Boolean = True, Optional pMostraAvviso As Boolean = False) As CGestoreServizi_Principale_Condominiale
        Return TryCast(GetServizioPrincipale(pCodice, pCreaSeMancante, pMostraAvviso), CGestoreServizi_Principale_Condominiale)
    End Function

    Public Function GetLicenzaGeCo() As CGestoreServizi_LicenzaGeCo
        Return GetServizioPrincipale(CGestoreServizi_LicenzaGeCo.CODICE_LICENZA, True, False)
    End Function

    Public Function GetCanoneGeCo() As CGestoreServizi_CanoneGeCo
        Return GetServizioPrincipale(CGestoreServizi_CanoneGeCo.CODICE_CANONE, True, False)
    End Function

    ''' <summary>The per-condominium records of every service for the condominiums in pCondomini.</summary>
    Public Function GetServiziSecondariCondominiali(pCondomini As CPerCollection, Optional pSoloUsabili As Boolean = False) As CPerCollection
        Dim lRisultato As New CPerCollection(GetType(CGestoreServizi_Secondario_Condominiale))
        For Each lServizio As CGestoreServizi_Principale In Servizi
            Dim lCondominiale As CGestoreServizi_Principale_Condominiale = GetServizioPrincipale_Condominiale(lServizio.GetCodiceServizio(), False)
            If lCondominiale Is Nothing Then Continue For
            For Each lCondominio As CCondominio In pCondomini
                Dim lDettaglio As CGestoreServizi_Secondario_Condominiale = lCondominiale.GetServizioCondominio(lCondominio, False, pSoloUsabili)
                If lDettaglio IsNot Nothing Then lRisultato.AggiungiNuovo(lDettaglio)
            Next
        Next
        Return lRisultato
    End Function
#End Region

#Region "Verifiche"
    ''' <summary>
    ''' The check in front of every service: the licence, its fee and this workstation (PuòUsareQuestaFunzione, demo
    ''' allowed only with pPermettiUsoConLaDemo), then the service pCodiceServizio, then, for a condominium, its record
    ''' of the service. With pMostraAvviso the first failing check is shown; with pAggiungiALog it is also added to LOG.
    ''' </summary>
    Public Function PuòUsareServizioSuQuestaPostazione(Optional pPermettiUsoConLaDemo As Boolean = False,
                                                       Optional pCodiceServizio As String = "",
                                                       Optional pMostraAvviso As Boolean = True,
                                                       Optional pSoloLicenza As Boolean = False,
                                                       Optional pCondominio As CCondominio = Nothing,
                                                       Optional pAggiungiALog As Boolean = False,
                                                       Optional pTitolo As String = "",
                                                       Optional pIgnoraPostazione As Boolean = False,
                                                       Optional pMostraLog As Boolean = False) As Boolean
        Dim lLicenza As CGestoreServizi_LicenzaGeCo = GetLicenzaGeCo()
        Dim lPostazione As CGestoreServizi_LicenzaGeCo_Postazione = lLicenza.GetPostazioneAttuale()
        If Not pIgnoraPostazione Then
            If Not lPostazione.PuòUsareQuestaFunzione(0, pMostraAvviso, pTitolo, pPermettiUsoConLaDemo) Then
                If pAggiungiALog Then LOG.Add(MostraLogStatoServizi_CreaMessaggioStato(lLicenza, If(pTitolo <> "", pTitolo, GRUPPO_LOG)))
                Return False
            End If
        ElseIf Not (pPermettiUsoConLaDemo AndAlso lLicenza.IsLicenzaDemo) AndAlso Not lLicenza.IsUsabile(Today, pMostraAvviso, pTitolo) Then
            Return False
        End If
        If pSoloLicenza OrElse pCodiceServizio = "" Then Return True
        If pPermettiUsoConLaDemo AndAlso lLicenza.IsLicenzaDemo Then Return True

        Dim lServizio As CGestoreServizi_Principale = GetServizioPrincipale(pCodiceServizio, True, False)
        Dim lOk As Boolean = lServizio.IsUsabile(Today, pMostraAvviso, pTitolo)
        If lOk AndAlso AssignedAndSet(pCondominio) Then
            Dim lCondominiale As CGestoreServizi_Principale_Condominiale = TryCast(lServizio, CGestoreServizi_Principale_Condominiale)
            If lCondominiale IsNot Nothing Then
                Dim lDettaglio As CGestoreServizi_Secondario_Condominiale = lCondominiale.GetServizioCondominio(pCondominio, False)
                lOk = lDettaglio IsNot Nothing AndAlso lDettaglio.IsUsabile(Today, pMostraAvviso, pTitolo)
                If Not lOk AndAlso lDettaglio Is Nothing AndAlso pMostraAvviso Then
                    MSMsgBox("Il servizio " & lServizio.GetDescrizioneServizio() & " non è attivo per il condominio " & pCondominio.SysDescrizioneBreve, Nothing, MsgBoxStyle.Exclamation, If(pTitolo <> "", pTitolo, Nothing))
                End If
                If Not lOk AndAlso pAggiungiALog AndAlso lDettaglio IsNot Nothing Then LOG.Add(MostraLogStatoServizi_CreaMessaggioStato(lDettaglio, If(pTitolo <> "", pTitolo, GRUPPO_LOG)))
                Return lOk
            End If
        End If
        If Not lOk AndAlso pAggiungiALog Then LOG.Add(MostraLogStatoServizi_CreaMessaggioStato(lServizio, If(pTitolo <> "", pTitolo, GRUPPO_LOG)))
        If Not lOk AndAlso pMostraLog Then MostraLogStatoServizi(lServizio)
        Return lOk
    End Function

    ''' <summary>The message that shows the state of pServizio (its text indented by pRientro).</summary>
    Public Function MostraLogStatoServizi_CreaMessaggioStato(pServizio As CLicenzaPDL, pGruppoLog As String, Optional pRientro As String = "",
                                                            Optional pIncludiNomeServizio As Boolean = True, Optional pSoloSeNonUsabile As Boolean = False) As CMessaggio
        If pServizio Is Nothing Then Return Nothing
        Dim lStato As Struct_InfoStatoServizio = pServizio.GetStatoServizio(pIncludiNomeServizio)
        If pSoloSeNonUsabile AndAlso lStato.Stato <= eGestoreServizi_StatoServizio.AttivoConLimitazioni Then Return Nothing
        Return New CMessaggio(lStato.Icona, pRientro & lStato.Descrizione, pGruppoLog, "", False)
    End Function

    ''' <summary>
    ''' Shows, with LOG, the state of pServizi (a service, or a collection of services with their details).
    ''' </summary>
    Public Sub MostraLogStatoServizi(pServizi As Object, Optional pTitolo As String = Nothing, Optional pIncludiDettagli As Boolean = True)
        Dim lMessaggi As New List(Of CMessaggio)(LOG)
        Dim lElenco As New List(Of Object)
        If TypeOf pServizi Is CLicenzaPDL Then
            lElenco.Add(pServizi)
        ElseIf pServizi IsNot Nothing Then
            For Each lServizio As Object In pServizi
                lElenco.Add(lServizio)
            Next
        End If
        For Each lServizio As CLicenzaPDL In lElenco
            Dim lGruppo As String = lServizio.GetDescrizioneServizio()
            lMessaggi.Add(MostraLogStatoServizi_CreaMessaggioStato(lServizio, lGruppo, "", False))
            Dim lPrincipale As CGestoreServizi_Principale = TryCast(lServizio, CGestoreServizi_Principale)
            If pIncludiDettagli AndAlso lPrincipale IsNot Nothing AndAlso lPrincipale.Id <> 0 Then
                For Each lDettaglio As CLicenzaPDL In lPrincipale.Dettagli
                    lMessaggi.Add(New CMessaggio(lDettaglio.GetStatoServizio(False).Icona, "    " & lDettaglio.CreaDescrizioneLunga(False), lGruppo, "", False))
                Next
            End If
        Next
        If lMessaggi.Count > 0 Then
            Dim lForm As New frmMessaggio
            lForm.Carica(eTipoFrmMessaggio.MsgConLista, lMessaggi, "SERVIZI", "", If(pTitolo, "Stato dei servizi"), "Dettagli", Nothing, "")
        End If
    End Sub

    ''' <summary>Shows the state of the service pCodice and offers its information page; a demo licence is refused.</summary>
    Public Sub ApriFormLicenzaServizio(pCodice As String)
        If GetLicenzaGeCo().IsLicenzaDemo Then
            MainInstaller.AnagraficaStudio.MostraAvvisoNoOperazioneConLicenzaDemo("")
            Exit Sub
        End If
        Dim lServizio As CGestoreServizi_Principale = GetServizioPrincipale(pCodice, True, False)
        Dim lStato As Struct_InfoStatoServizio = lServizio.GetStatoServizio(True)
        Dim lTesto As String = lStato.Descrizione
        Dim lUrl As String = lServizio.Informazioni_GetURL()
        If lUrl <> "" Then
            If MSMsgBox(lTesto & vbCrLf & vbCrLf & "Si desidera aprire la pagina informativa del servizio?", Nothing, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, lServizio.GetDescrizioneServizio()) = MsgBoxResult.Yes Then
                ApriIndirizzo(lUrl)
            End If
        Else
            MSMsgBox(lTesto, Nothing, MsgBoxStyle.Information, lServizio.GetDescrizioneServizio())
        End If
    End Sub

    Public Function GetParametroSituazioneContabile() As CParametroSistema
        Return FunzioniFrameWorkMS.GetParametroProgramma(SOTTOGRUPPO_PARAMETRI, "SituazioneContabile_DataInizioMorosita", True, "", "")
    End Function

    Public Function GetParametroPagoPA_UltimaVerificaStato() As CParametroSistema
        Return FunzioniFrameWorkMS.GetParametroProgramma(SOTTOGRUPPO_PARAMETRI, "PagoPA_UltimaVerificaStato", True, "", "")
    End Function

    Public Sub AggiornaParametroPagoPA_UltimaVerificaStato(pDataOra As Date)
        Dim lParametro As CParametroSistema = GetParametroPagoPA_UltimaVerificaStato()
        lParametro.ValoreData = pDataOra
        lParametro.Persisti(True, True, True, Nothing, False, True, True)
    End Sub

    Public Function GetParametroCondominiAggiornatiFinoal() As CParametroSistema
        Return FunzioniFrameWorkMS.GetParametroProgramma(SOTTOGRUPPO_PARAMETRI, "CondominiAggiornatiFinoAl", True, "", "")
    End Function

    ''' <summary>Reads (Carica) or writes (Salva) ServerTest in this computer's parameters.</summary>
    Public Sub GestisciStatoServerTest(pAzione As eGestioneParametri)
        Dim lParametro As CParametroSistema = MainInstaller.GetParametroLocale(SOTTOGRUPPO_PARAMETRI, "ServerTest", True, False)
        If lParametro Is Nothing Then Exit Sub
        If pAzione = eGestioneParametri.Carica Then
            ServerTest = lParametro.ValoreBooleano
        Else
            lParametro.ValoreBooleano = ServerTest
            lParametro.Persisti(True, False)
        End If
        mConnessioneVerificata = False
    End Sub
#End Region

#Region "Rivenditori"
    ''' <summary>The reseller's catalogue entry ("Rivenditori") whose Valore is pRivenditore; the licence's reseller by default.</summary>
    Public Function GetCatalogoRivenditore(Optional pRivenditore As eRivenditore = eRivenditore.NonDefinito, Optional pCreaSeMancante As Boolean = False) As CCatalogo
        Dim lCollezione As CPerCollection = MainDB.TrovaCollezioneGlobale("Rivenditori")
        Dim lValore As String = CStr(CInt(pRivenditore))
        Dim lCatalogo As CCatalogo = Nothing
        If lCollezione IsNot Nothing Then lCatalogo = lCollezione.TrovaIlPrimoDalValoreDelCampo("Valore", lValore)
        If lCatalogo Is Nothing AndAlso pCreaSeMancante Then
            lCatalogo = CatalogoGlobale_Crea("Rivenditori", lValore, pRivenditore.ToString, True, Nothing, True, False, lValore)
        End If
        Return lCatalogo
    End Function

    ''' <summary>The contacts of the reseller whose catalogue value is pValoreRivenditore (the licence's reseller by default).</summary>
    Public Function GetAnagraficaRivenditore(Optional pValoreRivenditore As String = "") As CGestoreServizi_Rivenditore
        If pValoreRivenditore = "" Then
            Dim lCatalogo As CCatalogo = GetLicenzaGeCo().LinkRivenditore
            If AssignedAndSet(lCatalogo) Then pValoreRivenditore = lCatalogo.Valore
        End If
        Return New CGestoreServizi_Rivenditore(pValoreRivenditore)
    End Function
#End Region

#Region "Indirizzi e server"
    ''' <summary>
    ''' Base address of the services server: URL_Servizi of the configuration (taken as it is when it already has
    ''' its scheme, e.g. "http://127.0.0.1:18080"), or the test server when ServerTest is set.
    ''' </summary>
    Public Function GetURLBase(Optional pIncludiHTTP As Boolean = True) As String
        If Not ServerTest Then
            Dim lUrl As String = If(gConfigurazioneVersione.File.URL_Servizi, "").Trim.TrimEnd("/"c)
            If lUrl = "" Then Return ""
            If lUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse lUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                If pIncludiHTTP Then Return lUrl
                Return lUrl.Substring(lUrl.IndexOf("//") + 2)
            End If
        End If
        Return MainInstaller.Applicazione_GetURLServizi(pIncludiHTTP, ServerTest)
    End Function

    Public Function GetURL_AggiornaPostazioneGeco(Optional pIncludiHTTP As Boolean = True) As String
        Return GetURLBase(pIncludiHTTP) & PERCORSO_AGGIORNA_POSTAZIONE
    End Function

    ''' <summary>
    ''' True when the services can be reached: through the launcher, or when the services server answers (checked
    ''' once, until the services are forgotten).
    ''' </summary>
    Public Function EsisteConnessioneConServer() As Boolean
        If gLauncherConnesso Then Return True
        If Not mConnessioneVerificata Then
            mConnessioneVerificata = True
            mEsisteConnessione = False
            Dim lBase As String = GetURLBase(True)
            If lBase <> "" Then
                Try
                    Dim lRichiesta As HttpWebRequest = WebRequest.Create(lBase & PERCORSO_PING)
                    lRichiesta.Timeout = SECONDI_TIMEOUT_CONNESSIONE * 1000
                    Using lRisposta As HttpWebResponse = lRichiesta.GetResponse()
                        mEsisteConnessione = (lRisposta.StatusCode = HttpStatusCode.OK)
                    End Using
                Catch ex As Exception
                    MainController.ScriviLog(TipoLog.Notifica, "EsisteConnessioneConServer", lBase & ": " & ex.Message)
                End Try
            End If
        End If
        Return mEsisteConnessione
    End Function

    ''' <summary>Folder Servizi\pSottoCartella of the program, created when missing ("" on error, logged in LOG).</summary>
    Public Function GetCartella(pGruppoLog As String, pSottoCartella As String) As String
        Dim lCartella As String = Path.Combine(MainInstaller.Applicazione_GetPath(), "Servizi")
        If pSottoCartella <> "" Then lCartella = Path.Combine(lCartella, pSottoCartella.Replace("\", Path.DirectorySeparatorChar))
        Try
            If Not Directory.Exists(lCartella) Then Directory.CreateDirectory(lCartella)
        Catch ex As Exception
            LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile creare la cartella " & lCartella & ": " & ex.Message, If(pGruppoLog <> "", pGruppoLog, GRUPPO_LOG), "", False))
            Return ""
        End Try
        Return lCartella
    End Function

    Private Sub ApriIndirizzo(pUrl As String)
        Try
            Process.Start(pUrl)
        Catch ex As Exception
            MSMsgBox("Impossibile aprire " & pUrl & ": " & ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
        End Try
    End Sub

    Private Function ConSchema(pIndirizzo As String) As String
        If pIndirizzo = "" Then Return ""
        If pIndirizzo.Contains("://") Then Return pIndirizzo
        Return "https://" & pIndirizzo
    End Function

    ''' <summary>Opens the customer's online panel (URL_PannelloUtente) with the licence's login; refused for a demo licence.</summary>
    Public Sub ApriPannelloCliente()
        If GetLicenzaGeCo().IsLicenzaDemo Then
            MainInstaller.AnagraficaStudio.MostraAvvisoNoOperazioneConLicenzaDemo("")
            Exit Sub
        End If
        Dim lUrl As String = ConSchema(gConfigurazioneVersione.File.URL_PannelloUtente)
        If lUrl <> "" Then ApriIndirizzo(lUrl & "?" & WEB_StringaLogin(Nothing))
    End Sub

    ''' <summary>Opens the support tickets page (URL_Ticket) with the licence's login.</summary>
    Public Sub ApriPannelloTicket()
        Dim lUrl As String = ConSchema(gConfigurazioneVersione.File.URL_Ticket)
        If lUrl <> "" Then ApriIndirizzo(lUrl & "?" & WEB_StringaLogin(Nothing))
    End Sub

    ''' <summary>Opens the price list of the product site for the services pSigle.</summary>
    Public Sub ApriSitoListino(pSigle As List(Of String))
        Dim lUrl As String = ConSchema(gConfigurazioneVersione.File.URL_SitoProdotto)
        If lUrl = "" Then Exit Sub
        lUrl &= "/listino.php"
        If pSigle IsNot Nothing AndAlso pSigle.Count > 0 Then lUrl &= "?servizi=" & Uri.EscapeDataString(String.Join(",", pSigle))
        ApriIndirizzo(lUrl)
    End Sub
#End Region

#Region "Scarico dal server"
    ''' <summary>Downloads the services again and reloads them.</summary>
    Public Function ScaricaDati() As Boolean
        Dim lOk As Boolean = ScaricaDatiOnline(False)
        DimenticaServizi()
        Return lOk
    End Function

    ''' <summary>
    ''' Asks the licence server the state of the licence and its services and records it. A demo licence asks nothing.
    ''' A refusal ("00|2|...") takes back the confirmation of every service, so none stays usable; an unreachable
    ''' server changes nothing. With pMostraLog the outcome is shown.
    ''' Reply rows: "02|code|description|expiry yyyy-MM-dd|activation code|in use 0/1|workstations|condominiums"
    ''' (studio services), "03|code|condominium id|expiry|activation code|in use" (per condominium),
    ''' "04|machine name|machine code|activation|last access|in use" (workstations), "05|accounting position",
    ''' "06|reseller|kind|item|value" (reseller contacts).
    ''' </summary>
    Public Function ScaricaDatiOnline(Optional pMostraLog As Boolean = False) As Boolean
        Const TITOLO As String = "Aggiornamento stato servizi"
        Dim lLicenza As CGestoreServizi_LicenzaGeCo = GetLicenzaGeCo()
        If lLicenza.IsLicenzaDemo Then
            LOG.Add(New CMessaggio(My.Resources.Lvw_Warning16, "Licenza DEMO: nessun servizio da scaricare", TITOLO, "", False))
            If pMostraLog Then MostraLogStatoServizi(lLicenza, TITOLO)
            Return False
        End If
        Dim lBase As String = GetURLBase(True)
        If lBase = "" Then
            LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Gestore dei servizi non configurato", TITOLO, "", False))
            If pMostraLog Then MostraLogStatoServizi(lLicenza, TITOLO)
            Return False
        End If

        Dim lTesto As String = WEBClient_OpenURL(lBase & PERCORSO_SCARICA_SERVIZI & "?" & WEB_StringaLogin(Nothing), LOG, TITOLO)
        Dim lRisposta As New CGestoreServizi_ElaboraRisposta
        Dim lEsito As GS_ElaboraRisposta_CodiciErrore = lRisposta.LeggiRisposta(lTesto, LOG, TITOLO, "Risposta del gestore dei servizi")
        Dim lOk As Boolean = False
        Select Case lEsito
            Case GS_ElaboraRisposta_CodiciErrore.NessunErrore
                lOk = RegistraServizi(lRisposta.RighePersonalizzate, TITOLO)
            Case GS_ElaboraRisposta_CodiciErrore.RispostaVuota
                ' Server not reached: the recorded state stays as it is.
            Case Else
                RevocaConferme()
        End Select
        DimenticaServizi()
        If pMostraLog Then MostraLogStatoServizi(Servizi, TITOLO)
        Return lOk
    End Function

    ''' <summary>
    ''' Takes back the server's confirmation of every recorded service and workstation; with pAncheAttivazione their
    ''' activation codes too.
    ''' </summary>
    Private Sub RevocaConferme(Optional pAncheAttivazione As Boolean = False)
        For Each lServizio As CGestoreServizi_Principale In Servizi
            If lServizio.Id = 0 Then Continue For
            If lServizio.CodiceVerifica <> "" OrElse (pAncheAttivazione AndAlso lServizio.CodiceAttivazione <> "") Then
                lServizio.CodiceVerifica = ""
                If pAncheAttivazione Then lServizio.CodiceAttivazione = ""
                lServizio.Persisti(True, False)
            End If
            For Each lDettaglio As CGestoreServizio In lServizio.Dettagli
                If lDettaglio.CodiceVerifica <> "" OrElse (pAncheAttivazione AndAlso lDettaglio.CodiceAttivazione <> "") Then
                    lDettaglio.CodiceVerifica = ""
                    If pAncheAttivazione Then lDettaglio.CodiceAttivazione = ""
                    lDettaglio.Persisti(True, False)
                End If
            Next
        Next
    End Sub

    Private Shared Function LeggiData(pTesto As String) As Date
        Dim lData As Date
        If Date.TryParseExact(pTesto, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, lData) Then Return lData
        Return Date.MinValue
    End Function

    Private Function RegistraServizi(pRighe As List(Of String), pTitolo As String) As Boolean
        Dim lOk As Boolean = True
        For Each lRiga As String In pRighe
            Dim lCampi() As String = lRiga.Split("|"c)
            Try
                Select Case lCampi(0)
                    Case "02"
                        Dim lServizio As CGestoreServizi_Principale = GetServizioPrincipale(lCampi(1), True, False)
                        lServizio.DescrizioneServizio = lCampi(2)
                        lServizio.DataScadenza = LeggiData(lCampi(3))
                        lServizio.CodiceAttivazione = lCampi(4)
                        lServizio.CodiceVerifica = lCampi(4)
                        lServizio.InUso = (lCampi(5) = "1")
                        lServizio.NumeroPostazioni = CInt(Val(lCampi(6)))
                        lServizio.NumeroCondomini = CInt(Val(lCampi(7)))
                        lServizio.DataUltimoAggiornamento = Now
                        If lServizio.Persisti(True, False) = SqlRisultato.srErroreGenerico Then lOk = False
                    Case "03"
                        Dim lServizio As CGestoreServizi_Principale_Condominiale = GetServizioPrincipale_Condominiale(lCampi(1), True, False)
                        Dim lCondominio As CCondominio = MainDB.CaricaOggettoDaCampoNumerico(GetType(CCondominio), "id", CInt(Val(lCampi(2))))
                        If lServizio Is Nothing OrElse lCondominio Is Nothing Then Continue For
                        If lServizio.Id = 0 Then lServizio.Persisti(True, False)
                        Dim lDettaglio As CGestoreServizi_Secondario_Condominiale = lServizio.GetServizioCondominio(lCondominio, True)
                        lDettaglio.DataScadenza = LeggiData(lCampi(3))
                        lDettaglio.CodiceAttivazione = lCampi(4)
                        lDettaglio.CodiceVerifica = lCampi(4)
                        lDettaglio.InUso = (lCampi(5) = "1")
                        If lDettaglio.Persisti(True, False) = SqlRisultato.srErroreGenerico Then lOk = False
                    Case "04"
                        Dim lLicenza As CGestoreServizi_LicenzaGeCo = GetLicenzaGeCo()
                        If lLicenza.Id = 0 Then lLicenza.Persisti(True, False)
                        Dim lPostazione As CGestoreServizi_LicenzaGeCo_Postazione = Nothing
                        For Each lEsistente As CGestoreServizi_LicenzaGeCo_Postazione In lLicenza.Dettagli
                            If lEsistente.CodiceMacchina = lCampi(2) Then lPostazione = lEsistente
                        Next
                        If lPostazione Is Nothing Then
                            lPostazione = lLicenza.Dettagli.AggiungiNuovo()
                            lPostazione.LinkServizioPrincipale = lLicenza
                            lPostazione.Codice = "PDL"
                        End If
                        lPostazione.NomeMacchina = lCampi(1)
                        lPostazione.CodiceMacchina = lCampi(2)
                        lPostazione.DataAttivazione = lCampi(3)
                        lPostazione.UltimoAccesso = lCampi(4)
                        lPostazione.InUso = (lCampi(5) = "1")
                        lPostazione.CodiceAttivazione = lLicenza.CodiceAttivazione
                        lPostazione.CodiceVerifica = lLicenza.CodiceVerifica
                        lPostazione.DataScadenza = lLicenza.DataScadenza
                        lPostazione.PresenteSuWeb = True
                        If lPostazione.Persisti(True, False) = SqlRisultato.srErroreGenerico Then lOk = False
                        lLicenza.AzzeraPostazioneAttuale()
                    Case "05"
                        SituazioneContabile = CType(CInt(Val(lCampi(1))), eLicenza_SituazioneContabile)
                    Case "06"
                        CGestoreServizi_Rivenditore.SalvaRecapito(lCampi(1), lCampi(2), lCampi(3), lCampi(4))
                End Select
            Catch ex As IndexOutOfRangeException
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Riga non valida: " & lRiga, pTitolo, "", False))
                lOk = False
            End Try
        Next
        Return lOk
    End Function

    ''' <summary>
    ''' Sends the list of the condominiums (id|name|fiscal code) to the customer's online panel; only for an active
    ''' licence on an active workstation.
    ''' </summary>
    Public Function DoInviaCondomini(pSilenzioso As Boolean, pMostraLog As Boolean, pSoloAttivi As Boolean, pEscludiCeduti As Boolean) As Boolean
        Const TITOLO As String = "Invio lista condomini"
        If Not PuòUsareServizioSuQuestaPostazione(False, "", Not pSilenzioso, True, Nothing, True, TITOLO) Then Return False
        Dim lCondomini As New CPerCollection(GetType(CCondominio))
        lCondomini.Carica(True, TipoCaricamentoFigli.Delegato)
        Dim lRighe As New List(Of String)
        For Each lCondominio As Object In lCondomini
            If pSoloAttivi AndAlso Not CBool(lCondominio.Attivo) Then Continue For
            If pEscludiCeduti AndAlso CBool(lCondominio.Ceduto) Then Continue For
            lRighe.Add(String.Join("|", {"01", CStr(lCondominio.Id), CStr(lCondominio.Nome), CStr(lCondominio.CodiceFiscale)}))
        Next
        Dim lCartella As String = GetCartella(TITOLO, "")
        If lCartella = "" Then Return False
        Dim lFile As String = Path.Combine(lCartella, "condomini.txt")
        File.WriteAllLines(lFile, lRighe)
        Dim lTesto As String = WEBClient_UploadFile(GetURLBase(True) & PERCORSO_INVIA_CONDOMINI & "?" & WEB_StringaLogin(Nothing), lFile, LOG, TITOLO)
        Dim lRisposta As New CGestoreServizi_ElaboraRisposta
        Dim lOk As Boolean = (lRisposta.LeggiRisposta(lTesto, LOG, TITOLO, TITOLO) = GS_ElaboraRisposta_CodiciErrore.NessunErrore)
        If Not lOk AndAlso pMostraLog Then MostraLogStatoServizi(GetLicenzaGeCo(), TITOLO, False)
        Return lOk
    End Function

    ''' <summary>Prints, for a handover of condominiums, the order form of every service active on them.</summary>
    Public Sub StampaPassaggioConsegne(pAzione As eGS_TipoOrdine, pCondomini As CPerCollection)
        Dim lStampati As New List(Of String)
        For Each lDettaglio As CGestoreServizi_Secondario_Condominiale In GetServiziSecondariCondominiali(pCondomini, True)
            Dim lPrincipale As CGestoreServizi_Principale = lDettaglio.GetServizioPrincipale()
            If lPrincipale Is Nothing OrElse lStampati.Contains(lPrincipale.GetCodiceServizio()) Then Continue For
            lStampati.Add(lPrincipale.GetCodiceServizio())
            lPrincipale.StampaModuloOrdine(pAzione)
        Next
        If lStampati.Count = 0 Then MSMsgBox("Nessun servizio attivo sui condomini indicati", Nothing, MsgBoxStyle.Information, Nothing)
    End Sub
#End Region

End Class
