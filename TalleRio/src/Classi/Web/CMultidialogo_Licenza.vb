Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports TalleRio.RestMultidialogoClient
Imports TalleRio.RestMultidialogoClient.MD_Dto

''' <summary>
''' Una licenza (utenza) del servizio di postalizzazione, tabella MultidialogoLicenze: il fornitore
''' (catalogo MD_FornitoreServizio, "MD" o "DP"), l'amministratore, le credenziali, la cartella in
''' cui archiviare i flussi e le opzioni di invio. Tiene in memoria il token delle API REST.
''' L'indirizzo del server REST e delle API di report e credito è Host_API (vuoto = indirizzo del fornitore).
''' </summary>
Public Class CMultidialogo_Licenza
    Inherits CPerElement

    ''' <summary>
    ''' The access token is kept only in memory. LeggiToken sets it after a successful login or
    ''' refresh. MD_Login clears it before each attempt, and VerificaPassword clears it when a new
    ''' password is typed.
    ''' </summary>
    Private mToken As String = ""
    ''' <summary>
    ''' Set together with mToken by LeggiToken. Any failed refresh clears it, and from then on
    ''' MD_LoginRefresh returns 401 at once without calling the server.
    ''' </summary>
    Private mRefreshToken As String = ""
    ''' <summary>
    ''' These caches are filled by MD_GetSMSAliases, MD_GetLoghi and MD_GetPhoneNumbers. Each call
    ''' assigns a new list object, so a reference taken earlier through the read-only properties
    ''' keeps the old contents.
    ''' </summary>
    Private mAliases As New List(Of MD_UserResponseSMSData)
    Private mLoghi As New List(Of MD_SenderLetterWatermarkPreferences)
    Private mPhoneNumbers As New List(Of MD_PhoneNumber)

    Public Sub New()
        MyBase.New()
        NomeTabella = "MultidialogoLicenze"
        DescrizioneTabella = "Postalizzazione - licenze"
        NomeSingolo = "Postalizzazione - licenza"
        ' The sequence name follows the table: "SeqMultidialogoLicenze".
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            ' The supplier item's Valore is later upper-cased into the service code by
            ' GetServizio. The supplier link also selects the URLs that MainPostalizzazione
            ' returns.
            .CreaEAggiungiCampoLinker("Id_Fornitore_Servizio", PerFieldType.ftInteger, GetType(CCatalogo), "Fornitore del servizio", 0, True, False, 0, "MD_FornitoreServizio", Nothing)
            .CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "Amministratore", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Utente", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
            .CreaEAggiungiCampo("Password", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            ' StrBool fields default to "N", except SMS_Verifica_Utilizzo_SMS and
            ' Auto_Intestatario_Fattura, which default to "S".
            .CreaEAggiungiCampo("Chiedi_Password", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Notify_Email", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Mittente_Email", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Cartella_Archivio", PerFieldType.ftString, 500, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Server_Test", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Host_API", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Email_Invia_Con_PEC", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Email_Usa_Posta_Se_Indirizzo_Errato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Email_Usare_Per_Scheda_Lavoro", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ignora_Contabilizzazione_Email", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ignora_Contabilizzazione_Email_No_PEC", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Mittente_Condominio_Presso_Amm", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("SMS_Verifica_Utilizzo_SMS", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Auto_Intestatario_Fattura", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Multinvio_Default", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With
    End Sub

#Region "Campi"

    Public Property LinkFornitoreServizio As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Fornitore_Servizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Fornitore_Servizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAmministratore As CAmministratore
        Get
            Return DirectCast(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Utente As String
        Get
            Return getCampo("Utente").AsString
        End Get
        Set(value As String)
            getCampo("Utente").AsString = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return getCampo("Password").AsString
        End Get
        Set(value As String)
            getCampo("Password").AsString = value
        End Set
    End Property

    ''' <summary>La password non viene salvata ma chiesta a ogni invio.</summary>
    Public Property ChiediPassword As Boolean
        Get
            Return getCampo("Chiedi_Password").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Chiedi_Password").AsBoolean = value
        End Set
    End Property

    Public Property NotifyEmail As String
        Get
            Return getCampo("Notify_Email").AsString
        End Get
        Set(value As String)
            getCampo("Notify_Email").AsString = value
        End Set
    End Property

    Public Property CartellaArchivio As String
        Get
            Return getCampo("Cartella_Archivio").AsString
        End Get
        Set(value As String)
            getCampo("Cartella_Archivio").AsString = value
        End Set
    End Property

    Public Property ServerTest As Boolean
        Get
            Return getCampo("Server_Test").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Server_Test").AsBoolean = value
        End Set
    End Property

    ''' <summary>L'indirizzo del server REST (es. http://127.0.0.1:18090); vuoto = quello del fornitore.</summary>
    Public Property HostAPI As String
        Get
            Return getCampo("Host_API").AsString
        End Get
        Set(value As String)
            getCampo("Host_API").AsString = value
        End Set
    End Property

    Public Property EMAIL_InviaConPEC As Boolean
        Get
            Return getCampo("Email_Invia_Con_PEC").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Email_Invia_Con_PEC").AsBoolean = value
        End Set
    End Property

    Public Property EMAIL_UsaPostaSeIndirizzoErrato As Boolean
        Get
            Return getCampo("Email_Usa_Posta_Se_Indirizzo_Errato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Email_Usa_Posta_Se_Indirizzo_Errato").AsBoolean = value
        End Set
    End Property

    Public Property EMAIL_UsarePerSchedaLavoro As Boolean
        Get
            Return getCampo("Email_Usare_Per_Scheda_Lavoro").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Email_Usare_Per_Scheda_Lavoro").AsBoolean = value
        End Set
    End Property

    Public Property IgnoraContabilizzazioneEmail As Boolean
        Get
            Return getCampo("Ignora_Contabilizzazione_Email").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Ignora_Contabilizzazione_Email").AsBoolean = value
        End Set
    End Property

    Public Property IgnoraContabilizzazioneEmailNoPEC As Boolean
        Get
            Return getCampo("Ignora_Contabilizzazione_Email_No_PEC").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Ignora_Contabilizzazione_Email_No_PEC").AsBoolean = value
        End Set
    End Property

    ''' <summary>Sulla busta il mittente è il condominio presso l'amministratore.</summary>
    Public Property MittenteCondominioPressoAmministratore As Boolean
        Get
            Return getCampo("Mittente_Condominio_Presso_Amm").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Mittente_Condominio_Presso_Amm").AsBoolean = value
        End Set
    End Property

    ''' <summary>Gli SMS vanno solo a chi ha dato il consenso (UtilizzaSMS dell'anagrafica).</summary>
    Public Property SMS_VerificaUtilizzoSMS As Boolean
        Get
            Return getCampo("SMS_Verifica_Utilizzo_SMS").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("SMS_Verifica_Utilizzo_SMS").AsBoolean = value
        End Set
    End Property

    ''' <summary>Se proporre la fattura intestata al condominio.</summary>
    Public Property AutoInstestatarioFattura As Boolean
        Get
            Return getCampo("Auto_Intestatario_Fattura").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Auto_Intestatario_Fattura").AsBoolean = value
        End Set
    End Property

    Public Function GetMD_MultinvioDefault() As Boolean
        ' Multinvio_Default is read only through this function; no property wraps the field.
        Return getCampo("Multinvio_Default").AsBoolean
    End Function

    ''' <summary>
    ''' L'email del mittente: quella della licenza, altrimenti quella dell'amministratore.
    ''' </summary>
    Public Function GetMittenteEmail() As String
        ' A licence with its own Mittente_Email uses it as is. When it is empty, the
        ' administrator's default email contact is used. With no administrator or no registry
        ' record, the result stays "".
        Dim sEmail As String = getCampo("Mittente_Email").AsString
        If sEmail = "" AndAlso AssignedAndSet(LinkAmministratore) AndAlso AssignedAndSet(LinkAmministratore.LinkAnagrafica) Then
            sEmail = LinkAmministratore.LinkAnagrafica.GetStringaRecapitoEmailPredefinito(False, False, False)
        End If
        Return sEmail
    End Function

    ''' <summary>
    ''' Chi invia, per i testi: utente della licenza e ragione sociale dell'amministratore.
    ''' </summary>
    Public Function GetRiferimentoUtente() As String
        ' With user "studio01" and company name "Studio Alfa" the text is "studio01 (Studio
        ' Alfa)". Without an administrator's registry record it is just the user name.
        Dim sTesto As String = Utente
        If AssignedAndSet(LinkAmministratore) AndAlso AssignedAndSet(LinkAmministratore.LinkAnagrafica) Then
            sTesto = Txt_ConcatenaStringa(sTesto, "(" & LinkAmministratore.LinkAnagrafica.RagioneSociale & ")", " ", False)
        End If
        Return sTesto
    End Function

    Public ReadOnly Property Token As String
        Get
            Return mToken
        End Get
    End Property

    Public ReadOnly Property MD_Aliases As List(Of MD_UserResponseSMSData)
        Get
            Return mAliases
        End Get
    End Property

    Public ReadOnly Property MD_Loghi As List(Of MD_SenderLetterWatermarkPreferences)
        Get
            Return mLoghi
        End Get
    End Property

    Public ReadOnly Property MD_PhoneNubers As List(Of MD_PhoneNumber)
        Get
            Return mPhoneNumbers
        End Get
    End Property

#End Region

#Region "Servizio e verifiche"

    ''' <summary>
    ''' Il servizio del gestore servizi che abilita questa licenza: POSTMD o POSTDP secondo il
    ''' fornitore. Nothing se il fornitore non è impostato.
    ''' </summary>
    Public Function GetServizio() As CGestoreServizi_Principale
        ' With no supplier set, the user is warned with a message box and the caller gets Nothing.
        If Not AssignedAndSet(LinkFornitoreServizio) Then
            MSMsgBox("Fornitore del servizio di postalizzazione non impostato nella licenza " & Utente, , MsgBoxStyle.Exclamation)
            Return Nothing
        End If
        ' The service code is "POST" followed by the supplier's catalog value in upper case, so
        ' "md" becomes "POSTMD".
        Return MainGestoreServizi.GetServizioPrincipale("POST" & LinkFornitoreServizio.Valore.ToUpper, True, True)
    End Function

    ''' <summary>
    ''' Con ChiediPassword la password viene chiesta (e tenuta solo in memoria); False se non
    ''' viene data o se manca.
    ''' </summary>
    Public Function VerificaPassword() As Boolean
        ' With ChiediPassword, the typed password overwrites the Password field in memory. The
        ' token is also cleared, so the next request must log in again with the new password. An
        ' empty answer, as on cancel, returns False.
        If ChiediPassword Then
            Dim aFrm As New frmChiediTesto()
            Dim sPassword As String = aFrm.Mostra("POSTALIZZAZIONE", "Password", "Inserire la password dell'utente " & Utente)
            If sPassword = "" Then Return False
            getCampo("Password").AsString = sPassword
            mToken = ""
            Return True
        End If
        ' Without ChiediPassword, the only check is that a stored password exists.
        If Password = "" Then
            MSMsgBox("Password dell'utente " & Utente & " non indicata nella licenza di postalizzazione", , MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' La cartella in cui archiviare i file spediti deve essere indicata, con lettera di unità,
    ''' ed esistere (viene creata se manca).
    ''' </summary>
    Public Function VerificaCartellaArchivio(pUsaMessaggio As Boolean) As Boolean
        ' The checks run in order: empty path, then a UNC path starting with "\\" is rejected,
        ' then the folder is created if missing. pUsaMessaggio only decides whether messages are
        ' shown; the result is the same either way.
        Dim sCartella As String = CartellaArchivio
        If sCartella = "" Then
            If pUsaMessaggio Then MSMsgBox("Cartella di archivio dei flussi non indicata nella licenza " & Utente, , MsgBoxStyle.Exclamation)
            Return False
        End If
        If sCartella.StartsWith("\\") Then
            If pUsaMessaggio Then MainPostalizzazione.MostraAvvisoPercorsoNonValido(sCartella)
            Return False
        End If
        Try
            ' Any exception from the existence check or the creation, such as a missing drive or
            ' denied access, becomes False.
            If Not My.Computer.FileSystem.DirectoryExists(sCartella) Then My.Computer.FileSystem.CreateDirectory(sCartella)
        Catch ex As Exception
            If pUsaMessaggio Then MSMsgBox("Impossibile accedere alla cartella " & sCartella & ": " & ex.Message, , MsgBoxStyle.Exclamation)
            Return False
        End Try
        Return True
    End Function

    Public Function GetMultidialogoHost() As String
        ' A set HostAPI takes priority over the supplier's address. Trailing slashes are trimmed,
        ' so "host/" becomes "host" and appended paths such as "/users/login" get a single slash.
        If HostAPI <> "" Then Return HostAPI.TrimEnd("/"c)
        Return MainPostalizzazione.GetURL_Base(LinkFornitoreServizio, True, True, ServerTest, True)
    End Function

    ''' <summary>The address of the report/credit API (multisend: its own page): on Host_API when set, else the provider's.</summary>
    Public Function GetURL_API(Optional pMultisend As Boolean = False) As String
        ' With HostAPI set, a fixed path is appended: "/api/index_pref.php" for multisend,
        ' "/api/index.php" otherwise.
        If HostAPI <> "" Then Return HostAPI.TrimEnd("/"c) & If(pMultisend, "/api/index_pref.php", "/api/index.php")
        ' Without HostAPI, the multisend address does not depend on the supplier; only the test
        ' flag is passed.
        If pMultisend Then Return MainPostalizzazione.GetURL_MD_API_Multisend(True, True, ServerTest)
        Return MainPostalizzazione.GetURL_API(LinkFornitoreServizio, True, True, ServerTest)
    End Function

    ''' <summary>Le credenziali delle API report: {username, password}.</summary>
    Public Function MDJson_SetAuth() As Dictionary(Of String, String)
        ' The same username/password pair is built again by the DP_ functions and by MD_Login;
        ' keep the key names in step with those.
        Dim aAuth As New Dictionary(Of String, String)
        aAuth.Add("username", Utente)
        aAuth.Add("password", Password)
        Return aAuth
    End Function

    Public Function DP_API_CreaRichiestaLogin() As Dictionary(Of String, String)
        Dim aRichiesta As New Dictionary(Of String, String)
        aRichiesta.Add("username", Utente)
        aRichiesta.Add("password", Password)
        Return aRichiesta
    End Function

    Public Function DP_API_CreaRichiestaApiKey() As Dictionary(Of String, String)
        Dim aRichiesta As New Dictionary(Of String, String)
        aRichiesta.Add("username", Utente)
        aRichiesta.Add("password", Password)
        ' This request also carries the application name from MainInstaller, in addition to the
        ' login keys.
        aRichiesta.Add("applicazione", MainInstaller.Applicazione_GetNome)
        Return aRichiesta
    End Function

    ''' <summary>
    ''' Le registrazioni contabili dei costi di postalizzazione (quelle con MD_Send_Code).
    ''' </summary>
    Public Function GetRegistrazioniContabili() As CPerCollection
        Dim aColl As New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
        ' The only condition compares MD_Send_Code with the SQL literal '', so rows with an empty
        ' code are left out. No condition ties the rows to this licence.
        aColl.ListaCondizioni.AggiungiFiltro("", "MD_Send_Code", " <> ", "''", "", True, " AND ", "", "", Nothing, Nothing)
        aColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        Return aColl
    End Function

#End Region

#Region "Sito"

    ''' <summary>Apre il sito del fornitore alla pagina di accesso.</summary>
    Public Sub DoAutologin()
        ' The login page depends on the supplier and on the test-server flag.
        Web_OpenURL(MainPostalizzazione.GetURL_Login(LinkFornitoreServizio, True, True, ServerTest))
    End Sub

    ''' <summary>Apre il sito del fornitore alla pagina di ricarica del credito.</summary>
    Public Sub DoRicarica()
        Web_OpenURL(MainPostalizzazione.GetURL_Ricarica(LinkFornitoreServizio, True, True, ServerTest))
    End Sub

    ''' <summary>
    ''' Il credito residuo dell'utente (azione "credit" delle API). Con un condominio il credito
    ''' chiesto è quello del condominio.
    ''' </summary>
    Public Function GetInfoLicenzaMultidialogo(pCondominio As CCondominio) As MD_Json_Get
        Dim aRichiesta As New Dictionary(Of String, Object)
        ' The request is sent as "_args=" followed by JSON, e.g.
        ' {"action":"credit","auth":{"username":...,"password":...},"iomode":"json"}. "cf" is
        ' added only when a condominium is passed.
        aRichiesta.Add("action", "credit")
        aRichiesta.Add("auth", MDJson_SetAuth())
        aRichiesta.Add("iomode", "json")
        If AssignedAndSet(pCondominio) Then aRichiesta.Add("cf", pCondominio.CodiceFiscale)
        ' Always uses the non-multisend API address from GetURL_API.
        Dim sRisposta As String = MainPostalizzazione.ChiamaAPI(LinkFornitoreServizio, "_args=" & JsonConvert.SerializeObject(aRichiesta), GetURL_API())
        Dim aRisultato As MD_Json_Get = Nothing
        Try
            ' An empty reply or malformed JSON leaves aRisultato as Nothing, and it is then
            ' replaced by an empty MD_Json_Get, so callers never get Nothing. Only JsonException
            ' is caught here.
            If sRisposta <> "" Then aRisultato = JsonConvert.DeserializeObject(Of MD_Json_Get)(sRisposta)
        Catch ex As JsonException
        End Try
        If aRisultato Is Nothing Then aRisultato = New MD_Json_Get
        Return aRisultato
    End Function

    ''' <summary>
    ''' Chiede l'attivazione del servizio per i condomini indicati (pagina di attivazione del
    ''' fornitore, una per condominio).
    ''' </summary>
    Public Async Function ChiediAttivazioneCondomini(pCondomini As CPerCollection) As Task(Of Boolean)
        ' A missing or empty collection returns False. Otherwise the result is True whatever the
        ' activation calls do.
        If pCondomini Is Nothing OrElse pCondomini.Count = 0 Then Return False
        For Each aCondominio As CCondominio In pCondomini
            MainPostalizzazione.DoRichiestaAttivazione(LinkFornitoreServizio, Nothing)
        Next
        ' The loop runs synchronously, and this single yield makes the method finish
        ' asynchronously before returning True.
        Await Task.Yield()
        Return True
    End Function

#End Region

#Region "API REST"

    Private Function GetURLUtente() As String
        ' The user name is percent-escaped into the path, so "a b" becomes "a%20b".
        ' MD_PERCORSO_UTENTI sits between the host and the name.
        Return GetMultidialogoHost() & MD_PERCORSO_UTENTI & Uri.EscapeDataString(Utente)
    End Function

    Private Sub ScriviLog(pGruppoLog As String, pMessaggio As CMessaggio, pInvio As CMD_Invio, pLog As List(Of CMessaggio))
        ' The group is set on the message first. The message goes to the dispatch's own log when
        ' pInvio is given, and otherwise is added to pLog. With both Nothing it is dropped.
        pMessaggio.Gruppo = pGruppoLog
        If pInvio IsNot Nothing Then
            pInvio.ScriviLog(pMessaggio, Nothing)
        ElseIf pLog IsNot Nothing Then
            pLog.Add(pMessaggio)
        End If
    End Sub

    Private Async Function LeggiToken(pRisposta As HttpResponseMessage) As Task(Of Boolean)
        ' A missing response or a non-2xx status fails before the body is read. A body without a
        ' token also fails, and in that case both stored tokens stay as they were.
        If pRisposta Is Nothing OrElse Not pRisposta.IsSuccessStatusCode Then Return False
        Dim aLogin As MD_LoginResponse = JsonConvert.DeserializeObject(Of MD_LoginResponse)(Await pRisposta.Content.ReadAsStringAsync)
        If aLogin Is Nothing OrElse aLogin.data Is Nothing OrElse String.IsNullOrEmpty(aLogin.data.token) Then Return False
        mToken = aLogin.data.token
        ' A missing refresh token is stored as "", which later makes MD_LoginRefresh return 401
        ' without a request.
        mRefreshToken = If(aLogin.data.refreshToken, "")
        Return True
    End Function

    ''' <summary>
    ''' Accesso con utente e password: assegna il token. False (con il messaggio nel log) se il
    ''' server rifiuta o non risponde.
    ''' </summary>
    Public Async Function MD_Login(pGruppoLog As String, pInvio As CMD_Invio, pLog As List(Of CMessaggio)) As Task(Of Boolean)
        Dim aCorpo As New Dictionary(Of String, String)
        aCorpo.Add("username", Utente)
        aCorpo.Add("password", Password)
        ' Cleared before the attempt, so after a failed login Token is "" and not a stale value.
        mToken = ""
        Try
            Dim aRisposta As HttpResponseMessage = Await MainPostalizzazione.MD_Http.SendAsync(MD_Utils.CreateRequest(GetMultidialogoHost() & "/users/login", "", JsonConvert.SerializeObject(aCorpo), "POST"))
            If Await LeggiToken(aRisposta) Then Return True
            ' The rejection is logged with the numeric HTTP status, for example 401.
            ScriviLog(pGruppoLog, New CMessaggio(My.Resources.Lvw_Errore16, "Accesso dell'utente " & Utente & " rifiutato (" & CInt(aRisposta.StatusCode) & ")", pGruppoLog, "", False), pInvio, pLog)
        Catch ex As Exception
            ' Connection errors, and any other exception raised during the call, are logged with
            ' the host and the message, and the result is False.
            ScriviLog(pGruppoLog, New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile collegarsi a " & GetMultidialogoHost() & ": " & ex.Message, pGruppoLog, "", False), pInvio, pLog)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Rinnovo del token con il refresh token. Senza refresh token, o se il server non
    ''' risponde, la risposta è 401 così che il chiamante rifaccia l'accesso.
    ''' </summary>
    Public Async Function MD_LoginRefresh(pGruppoLog As String, pInvio As CMD_Invio, pLog As List(Of CMessaggio)) As Task(Of HttpResponseMessage)
        ' Without a refresh token no request is sent; a locally built 401 response is returned.
        If mRefreshToken = "" Then Return New HttpResponseMessage(HttpStatusCode.Unauthorized)
        Dim aCorpo As New Dictionary(Of String, String)
        aCorpo.Add("refreshToken", mRefreshToken)
        Try
            Dim aRisposta As HttpResponseMessage = Await MainPostalizzazione.MD_Http.SendAsync(MD_Utils.CreateRequest(GetMultidialogoHost() & "/users/refresh-token", "", JsonConvert.SerializeObject(aCorpo), "POST"))
            ' On success the server's own response is returned to the caller.
            If Await LeggiToken(aRisposta) Then Return aRisposta
            ' Clearing it here means every later refresh returns 401 immediately until a new login
            ' stores a fresh refresh token.
            mRefreshToken = ""
            Return New HttpResponseMessage(HttpStatusCode.Unauthorized)
        Catch ex As Exception
            mRefreshToken = ""
            Return New HttpResponseMessage(HttpStatusCode.Unauthorized)
        End Try
    End Function

    ''' <summary>Una lista "data" di una risposta dell'utente; lista vuota se la risposta non è OK.</summary>
    Private Async Function GetListaUtente(Of T)(pPercorso As String, pGruppoLog As String, pInvio As CMD_Invio, pLog As List(Of CMessaggio)) As Task(Of List(Of T))
        ' Every failure path returns this empty list, so callers always get a list and never
        ' Nothing.
        Dim aRisultato As New List(Of T)
        Dim aRisposta As HttpResponseMessage
        Try
            ' The request goes through MainPostalizzazione.SendRequest, which receives this
            ' licence along with the full user URL.
            aRisposta = Await MainPostalizzazione.SendRequest(Me, GetURLUtente() & pPercorso, Nothing, "Get", pGruppoLog, pInvio, pLog)
        Catch ex As Exception
            ScriviLog(pGruppoLog, New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile collegarsi a " & GetMultidialogoHost() & ": " & ex.Message, pGruppoLog, "", False), pInvio, pLog)
            Return aRisultato
        End Try
        ' With no response or no content, the raw response is logged under the request path and
        ' the empty list is returned.
        If aRisposta Is Nothing OrElse aRisposta.Content Is Nothing Then
            MainPostalizzazione.MD_ScriviRispostaInLog(pGruppoLog, pPercorso, aRisposta, Nothing, pInvio, pLog)
            Return aRisultato
        End If
        Dim sRisposta As String = Await aRisposta.Content.ReadAsStringAsync
        ' Success needs both a 2xx status and "OK" as the body status read by
        ' MD_Utils.GetResponseStatus; if either fails, the errors branch runs.
        If aRisposta.IsSuccessStatusCode AndAlso MD_Utils.GetResponseStatus(sRisposta) = "OK" Then
            Dim aLista As MD_RispostaLista(Of T) = JsonConvert.DeserializeObject(Of MD_RispostaLista(Of T))(sRisposta)
            ' A reply whose data is null keeps the empty list.
            If aLista IsNot Nothing AndAlso aLista.data IsNot Nothing Then aRisultato = aLista.data
        Else
            Try
                ' The error body is turned into log entries. If it is not valid JSON, the raw text
                ' is logged as a single error instead.
                MainPostalizzazione.MD_ScriviErroriInLog(pGruppoLog, pGruppoLog, sRisposta, Nothing, pInvio, pLog)
            Catch ex As JsonException
                ScriviLog(pGruppoLog, New CMessaggio(My.Resources.Lvw_Errore16, sRisposta, pGruppoLog, "", False), pInvio, pLog)
            End Try
        End If
        Return aRisultato
    End Function

    ''' <summary>
    ''' A minimal envelope: only status and data are mapped, and Json.NET ignores other JSON members
    ''' by default.
    ''' </summary>
    Private Class MD_RispostaLista(Of T)
        Public status As String
        Public data As List(Of T)
    End Class

    Public Async Function MD_GetSMSAliases(pGruppoLog As String, pInvio As CMD_Invio, pLog As List(Of CMessaggio)) As Task(Of List(Of MD_UserResponseSMSData))
        ' The cache is replaced even when the read fails, so a failure leaves the cached aliases
        ' empty.
        mAliases = Await GetListaUtente(Of MD_UserResponseSMSData)("/sms-aliases", pGruppoLog, pInvio, pLog)
        Return mAliases
    End Function

    Public Async Function MD_GetLoghi(pGruppoLog As String, pInvio As CMD_Invio, pLog As List(Of CMessaggio)) As Task(Of List(Of MD_SenderLetterWatermarkPreferences))
        ' Same pattern as the aliases: the cached list is replaced by the result, and is empty
        ' after a failure.
        mLoghi = Await GetListaUtente(Of MD_SenderLetterWatermarkPreferences)("/sender-letter-watermarks", pGruppoLog, pInvio, pLog)
        Return mLoghi
    End Function

    Public Async Function MD_GetPhoneNumbers(pGruppoLog As String, pInvio As CMD_Invio, pLog As List(Of CMessaggio)) As Task(Of List(Of MD_PhoneNumber))
        ' Same pattern: the cached phone numbers become the new result, or an empty list after a
        ' failure.
        mPhoneNumbers = Await GetListaUtente(Of MD_PhoneNumber)("/phone-numbers", pGruppoLog, pInvio, pLog)
        Return mPhoneNumbers
    End Function

    ''' <summary>
    ''' Le autorizzazioni alla stampa in proprio dei bollettini dell'utente; con un condominio,
    ''' solo quelle del suo codice fiscale.
    ''' </summary>
    Public Async Function MD_GetAutorizzazioniBollettini(pGruppoLog As String, Optional pInvio As CMD_Invio = Nothing, Optional pLog As List(Of CMessaggio) = Nothing, Optional pCondominio As CCondominio = Nothing) As Task(Of List(Of MD_AutorizzazioneBollettino))
        Dim sPercorso As String = "/postal-payment-authorizations"
        ' The filter is added only for a condominium with a non-empty fiscal code, which is
        ' percent-escaped into "?taxCode=".
        If AssignedAndSet(pCondominio) AndAlso pCondominio.CodiceFiscale <> "" Then sPercorso &= "?taxCode=" & Uri.EscapeDataString(pCondominio.CodiceFiscale)
        Return Await GetListaUtente(Of MD_AutorizzazioneBollettino)(sPercorso, pGruppoLog, pInvio, pLog)
    End Function

    ''' <summary>
    ''' Un token di servizio per aprire le pagine del sito già autenticati; "" se non dato.
    ''' </summary>
    Public Async Function MD_GetServiceToken(pGruppoLog As String, Optional pLog As List(Of CMessaggio) = Nothing) As Task(Of String)
        Dim aRisposta As HttpResponseMessage
        Try
            ' Sends an empty JSON object as the body. pInvio is passed as Nothing, so failures can
            ' only be logged into pLog.
            aRisposta = Await MainPostalizzazione.SendRequest(Me, GetURLUtente() & "/service-tokens", "{}", "Post", pGruppoLog, Nothing, pLog)
        Catch ex As Exception
            ScriviLog(pGruppoLog, New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile collegarsi a " & GetMultidialogoHost() & ": " & ex.Message, pGruppoLog, "", False), Nothing, pLog)
            Return ""
        End Try
        If aRisposta Is Nothing OrElse Not aRisposta.IsSuccessStatusCode Then
            ' Any missing or non-2xx response is logged under "Lettura service-token" and gives
            ' "".
            MainPostalizzazione.MD_ScriviRispostaInLog(pGruppoLog, "Lettura service-token", aRisposta, Nothing, Nothing, pLog)
            Return ""
        End If
        Dim aToken As MD_LoginResponse = JsonConvert.DeserializeObject(Of MD_LoginResponse)(Await aRisposta.Content.ReadAsStringAsync)
        ' A reply without data gives "", and so does one whose serviceToken is missing.
        If aToken Is Nothing OrElse aToken.data Is Nothing Then Return ""
        Return If(aToken.data.serviceToken, "")
    End Function

#End Region

End Class
