Imports System.Net.Http
Imports Newtonsoft.Json
Imports TalleRio.RestMultidialogoClient
Imports TalleRio.RestMultidialogoClient.MD_Dto

''' <summary>
''' L'invio di un flusso di postalizzazione: le opzioni scelte nella maschera di invio (salvate per
''' utente come set di parametri) e la spedizione vera e propria al servizio, una coda per canale
''' (posta, email, SMS). I codici delle code create vanno nel flusso; i messaggi nel log
''' dell'invio.
''' </summary>
Public Class CMD_Invio
    Inherits CSetDiParametri

    ''' <summary>
    ''' Every message in this class uses this group. ScriviLog also gives it to incoming messages
    ''' that have no group.
    ''' </summary>
    Public Const GRUPPO_LOG As String = "Invio flusso"

    ''' <summary>
    ''' Inizializza replaces this list, so a reference taken from Log before that call keeps
    ''' pointing at the old messages.
    ''' </summary>
    Private mLog As New List(Of CMessaggio)

    ''' <summary>
    ''' Raised at the end of TerminaInviaFlusso, whether the send succeeded or not.
    ''' </summary>
    Public Event InvioFlussoCompletato()

    ''' <summary>La chiave con cui salvare le opzioni: l'utente della licenza.</summary>
    Public Property UtentePerChiave As String = ""

    ''' <summary>
    ''' Inizializza must set this before InviaFlusso, CreaCoda or CreaCodaSMS is called; those
    ''' methods dereference it directly.
    ''' </summary>
    Public Property LinkFlusso As CMultidialogo_Flusso
    Public Property LinkEsercizioAddebito As CEsercizio
    ''' <summary>
    ''' The caller has to set this to True after checking the service credit. Otherwise InviaFlusso
    ''' stops before archiving anything.
    ''' </summary>
    Public Property CreditoAutorizzato As Boolean = False
    ''' <summary>
    ''' Holds the raw body of the last HTTP response, or the exception message when the request
    ''' could not be made.
    ''' </summary>
    Public Property UltimaRispostaAPI As String = ""

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Invio flusso"
        With ElencoCampi
            .CreaEAggiungiCampo("Memo", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Usa_PEC", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            ' Defaults to 900000 and is read and written only through API_TimeoutInvio.
            .CreaEAggiungiCampo("API_Timeout_Invio", PerFieldType.ftInteger, 0, False, True, 900000, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Delivery_Time", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Fast_Delivery", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Pinzatura_Posta", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ignora_Data_Allegati", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampoLinker("Vector", PerFieldType.ftInteger, GetType(CCatalogo), "Vettore", 0, True, False, 0, "MD_Vettore", Nothing)
            .CreaEAggiungiCampoLinker("Delivery_Type_Posta", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo di spedizione", 0, True, False, 0, "MD_Posta_DeliveryTipe", Nothing)
            .CreaEAggiungiCampoLinker("Page_Mode_Posta", PerFieldType.ftInteger, GetType(CCatalogo), "Stampa", 0, True, False, 0, "MD_Posta_PageMode", Nothing)
            .CreaEAggiungiCampoLinker("Print_Color_Posta", PerFieldType.ftInteger, GetType(CCatalogo), "Colore", 0, True, False, 0, "MD_Posta_PrintColor", Nothing)
            .CreaEAggiungiCampoLinker("Delivery_Type_SMS", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo SMS", 0, True, False, 0, "MD_SMS_DeliveryType", Nothing)
            .CreaEAggiungiCampoLinker("Fatturazione", PerFieldType.ftInteger, GetType(CCatalogo), "Fatturazione", 0, True, False, 0, "MD_Fatturazione", Nothing)
            ' The three service ids are exposed as read-only properties. The AssegnaMD* methods
            ' are the only members here that set them.
            .CreaEAggiungiCampo("MD_Id_Alias", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("MD_Id_Logo", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("MD_Id_Phone_Number", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Overrides Function GetValoreChiave() As String
        ' The key joins a fixed prefix with the user, for example "MD_Invio_u1", so each user
        ' keeps their own saved options.
        Return "MD_Invio_" & UtentePerChiave
    End Function

#Region "Opzioni"

    Public Property Memo As String
        Get
            Return getCampo("Memo").AsString
        End Get
        Set(value As String)
            getCampo("Memo").AsString = value
        End Set
    End Property

    Public Property API_TimeoutInvio As Integer
        Get
            Return getCampo("API_Timeout_Invio").AsInteger
        End Get
        Set(value As Integer)
            getCampo("API_Timeout_Invio").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' Inizializza copies this from the flow. After that it is read-only from outside.
    ''' </summary>
    Public ReadOnly Property UsaPEC As Boolean
        Get
            Return getCampo("Usa_PEC").AsBoolean
        End Get
    End Property

    Public ReadOnly Property DeliveryTime As Date
        Get
            Return getCampo("Delivery_Time").AsDateTime
        End Get
    End Property

    Public Property LinkVector As CCatalogo
        Get
            Return DirectCast(getCampo("Vector"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Vector"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkDeliveryTypePosta As CCatalogo
        Get
            Return DirectCast(getCampo("Delivery_Type_Posta"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Delivery_Type_Posta"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkPageModePosta As CCatalogo
        Get
            Return DirectCast(getCampo("Page_Mode_Posta"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Page_Mode_Posta"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkPrintColorPosta As CCatalogo
        Get
            Return DirectCast(getCampo("Print_Color_Posta"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Print_Color_Posta"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkDeliveryTypeSMS As CCatalogo
        Get
            Return DirectCast(getCampo("Delivery_Type_SMS"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Delivery_Type_SMS"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property MD_IdAlias As String
        Get
            Return getCampo("MD_Id_Alias").AsString
        End Get
    End Property

    Public ReadOnly Property MD_IdLogo As String
        Get
            Return getCampo("MD_Id_Logo").AsString
        End Get
    End Property

    Public ReadOnly Property MD_IdPhoneNumber As String
        Get
            Return getCampo("MD_Id_Phone_Number").AsString
        End Get
    End Property

    Public Sub AssegnaMDAliasSMS(pAlias As Object)
        ' TryCast turns any argument that is not an SMS alias, including Nothing, into an empty
        ' id, which clears the choice.
        Dim vAlias As MD_UserResponseSMSData = TryCast(pAlias, MD_UserResponseSMSData)
        getCampo("MD_Id_Alias").AsString = If(vAlias Is Nothing, "", vAlias.id)
    End Sub

    Public Sub AssegnaMDLogo(pLogo As Object)
        Dim vLogo As MD_SenderLetterWatermarkPreferences = TryCast(pLogo, MD_SenderLetterWatermarkPreferences)
        getCampo("MD_Id_Logo").AsString = If(vLogo Is Nothing, "", vLogo.id)
    End Sub

    Public Sub AssegnaMDPhoneNumber(pNumero As Object)
        Dim vNumero As MD_PhoneNumber = TryCast(pNumero, MD_PhoneNumber)
        ' Unlike the alias and the logo, the phone number is identified by its uuid, not by id.
        getCampo("MD_Id_Phone_Number").AsString = If(vNumero Is Nothing, "", vNumero.uuid)
    End Sub

    Public ReadOnly Property GetCondominio As CCondominio
        Get
            ' Returns Nothing when no flow is set, instead of reading through LinkFlusso.
            If LinkFlusso Is Nothing Then Return Nothing
            Return LinkFlusso.GetCondominio
        End Get
    End Property

    Public ReadOnly Property Log As List(Of CMessaggio)
        Get
            Return mLog
        End Get
    End Property

#End Region

    ''' <summary>Prepara l'invio del flusso: le opzioni partono da quelle del flusso.</summary>
    Public Sub Inizializza(pFlusso As CMultidialogo_Flusso)
        ' The log and the last response are reset for each new flow. The billing exercise is set
        ' only when the flow has an exercise and the license has AutoInstestatarioFattura;
        ' otherwise LinkEsercizioAddebito keeps its previous value.
        LinkFlusso = pFlusso
        mLog = New List(Of CMessaggio)
        UltimaRispostaAPI = ""
        getCampo("Usa_PEC").AsBoolean = pFlusso.UsaPEC
        If AssignedAndSet(pFlusso.LinkEsercizio) AndAlso pFlusso.LinkLicenza.AutoInstestatarioFattura Then LinkEsercizioAddebito = pFlusso.LinkEsercizio
    End Sub

    Public Sub ScriviLog(pMessaggio As CMessaggio, Optional pLog As List(Of CMessaggio) = Nothing)
        ' A Nothing message is ignored. Any other message always goes to mLog, and also to pLog
        ' when the caller passes one, so it is recorded in both lists.
        If pMessaggio Is Nothing Then Exit Sub
        If pMessaggio.Gruppo = "" Then pMessaggio.Gruppo = GRUPPO_LOG
        mLog.Add(pMessaggio)
        If pLog IsNot Nothing Then pLog.Add(pMessaggio)
    End Sub

#Region "Spedizione"

    ''' <summary>
    ''' Spedisce il flusso: archivia i file, poi crea una coda per ogni canale che ha destinatari.
    ''' True se tutte le code sono state accettate (anche solo in parte); i codici vanno nel
    ''' flusso.
    ''' </summary>
    Public Async Function InviaFlusso() As Task(Of Boolean)
        ' bOk starts True and turns False as soon as any channel is rejected. iCode counts only
        ' the channels that returned a code.
        Dim bOk As Boolean = True
        Dim iCode As Integer = 0

        ' The credit check comes before archiving, so a refused send leaves the flow's files
        ' untouched.
        If Not CreditoAutorizzato Then
            ScriviLog(New CMessaggio(My.Resources.Lvw_Errore16, "Credito del servizio non verificato: invio annullato", GRUPPO_LOG, "", False))
            Return False
        End If
        ' Files are archived once, before any queue is built. CreaCoda then prefers each
        ' document's archived path.
        If Not LinkFlusso.ArchiviaFilePerInvio() Then
            ScriviLog(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile archiviare i file del flusso: invio annullato", GRUPPO_LOG, "", False))
            Return False
        End If

        ' Channels are always tried in the order post, email, SMS. A channel with no recipients is
        ' skipped and does not affect bOk.
        For Each vTipo As eMD_TipoInvio In New eMD_TipoInvio() {eMD_TipoInvio.Posta, eMD_TipoInvio.Email, eMD_TipoInvio.Sms}
            Dim vDestinatari As CPerCollection = LinkFlusso.GetDestinatari(Nothing, vTipo, eMD_TipoOggetti.NonDefinito, "", Nothing, Nothing)
            If vDestinatari.Count = 0 Then Continue For
            Dim sCodice As String = Await InviaCoda(vTipo, vDestinatari)
            ' A rejected channel does not stop the others. For example, if post is accepted and
            ' email is rejected, SendCodePosta is set but the function returns False.
            If sCodice = "" Then
                bOk = False
                Continue For
            End If
            iCode += 1
            Select Case vTipo
                Case eMD_TipoInvio.Posta
                    LinkFlusso.SendCodePosta = sCodice
                Case eMD_TipoInvio.Email
                    LinkFlusso.SendCodeEmail = sCodice
                Case eMD_TipoInvio.Sms
                    LinkFlusso.SendCodeSMS = sCodice
            End Select
            ' SendCode keeps the first accepted code in channel order. A SendCode that is already
            ' set is not overwritten.
            If LinkFlusso.SendCode = "" Then LinkFlusso.SendCode = sCodice
        Next

        ' With no codes at all: if bOk is still True, no channel had recipients, so only a warning
        ' is logged. If bOk is False, the errors were already logged. Both cases return False.
        If iCode = 0 Then
            If bOk Then ScriviLog(New CMessaggio(My.Resources.Lvw_Warning16, "Il flusso non ha destinatari da spedire", GRUPPO_LOG, "", False))
            Return False
        End If
        Return bOk
    End Function

    ''' <summary>
    ''' Crea la coda di un canale; restituisce il codice della coda, "" se rifiutata. Una
    ''' risposta 423 con il codice della coda vale come invio parziale.
    ''' </summary>
    Private Async Function InviaCoda(pTipo As eMD_TipoInvio, pDestinatari As CPerCollection) As Task(Of String)
        Dim sNomeTipo As String = Enum_GetNomeItem(GetType(eMD_TipoInvio), pTipo, False, , True)
        Dim vDto As Object
        ' CreaCodaSMS always returns an object. Only CreaCoda can return Nothing, when a postal
        ' address is missing, and that case ends the channel with "".
        If pTipo = eMD_TipoInvio.Sms Then
            vDto = CreaCodaSMS(pDestinatari)
        Else
            vDto = CreaCoda(pTipo, pDestinatari)
            If vDto Is Nothing Then Return ""
        End If

        Dim sJson As String = JsonConvert.SerializeObject(vDto)
        ' The URL is built as host, MD_PERCORSO_UTENTI, the escaped license user, then
        ' "/sms-queues" for SMS or "/queues" for post and email.
        Dim sUrl As String = LinkFlusso.LinkLicenza.GetMultidialogoHost() & MD_PERCORSO_UTENTI & Uri.EscapeDataString(LinkFlusso.LinkLicenza.Utente) & If(pTipo = eMD_TipoInvio.Sms, "/sms-queues", "/queues")
        Dim vRisposta As HttpResponseMessage
        Try
            ' mLog and this object are passed to SendRequest as well, so it can write to the same
            ' send log.
            vRisposta = Await MainPostalizzazione.SendRequest(LinkFlusso.LinkLicenza, sUrl, sJson, "Post", GRUPPO_LOG, Me, mLog)
        Catch ex As Exception
            ScriviLog(New CMessaggio(My.Resources.Lvw_Errore16, "Invio " & sNomeTipo & ": impossibile collegarsi a " & LinkFlusso.LinkLicenza.GetMultidialogoHost() & " (" & ex.Message & ")", GRUPPO_LOG, "", False))
            UltimaRispostaAPI = ex.Message
            Return ""
        End Try

        ' A missing response or response body is logged together with the DTO that was sent, and
        ' the channel counts as rejected.
        If vRisposta Is Nothing OrElse vRisposta.Content Is Nothing Then
            MainPostalizzazione.MD_ScriviRispostaInLog(GRUPPO_LOG, "Invio " & sNomeTipo, vRisposta, vDto, Me, Nothing)
            Return ""
        End If
        Dim sRisposta As String = Await vRisposta.Content.ReadAsStringAsync
        ' The raw body is stored before it is parsed, so it is available even when the status is
        ' an error or the JSON cannot be read.
        UltimaRispostaAPI = sRisposta

        If vRisposta.IsSuccessStatusCode Then
            Dim vCoda As MD_PostQueueResponse = JsonConvert.DeserializeObject(Of MD_PostQueueResponse)(sRisposta)
            ' A success status alone is not enough: the response must also carry a non-empty
            ' data.uuid, or the channel counts as rejected.
            If vCoda IsNot Nothing AndAlso vCoda.data IsNot Nothing AndAlso Not String.IsNullOrEmpty(vCoda.data.uuid) Then
                ScriviLog(New CMessaggio(My.Resources.Lvw_Ok16, "Invio " & sNomeTipo & " accettato: " & pDestinatari.Count & " destinatari, codice " & vCoda.data.uuid, GRUPPO_LOG, "", False))
                Return vCoda.data.uuid
            End If
            ScriviLog(New CMessaggio(My.Resources.Lvw_Errore16, "Invio " & sNomeTipo & ": risposta senza codice dell'invio", GRUPPO_LOG, "", False))
            Return ""
        End If

        ' On an error status, whatever MD_ScriviErroriInLog leaves in sCodiceParziale is returned.
        ' This is how a partly accepted queue still yields a code, while "" means rejected.
        Dim sCodiceParziale As String = ""
        Try
            MainPostalizzazione.MD_ScriviErroriInLog(GRUPPO_LOG, "Invio " & sNomeTipo & " rifiutato (" & CInt(vRisposta.StatusCode) & ")", sRisposta, vDto, Me, Nothing, sCodiceParziale)
        Catch ex As JsonException
            ScriviLog(New CMessaggio(My.Resources.Lvw_Errore16, "Invio " & sNomeTipo & " rifiutato (" & CInt(vRisposta.StatusCode) & "): " & sRisposta, GRUPPO_LOG, "", False))
        End Try
        Return sCodiceParziale
    End Function

    ''' <summary>
    ''' La coda postale o email: mittente, opzioni, i documenti (una volta ciascuno) e per ogni
    ''' destinatario indirizzo o email, parole chiave e i documenti che riceve.
    ''' </summary>
    Public Function CreaCoda(pTipo As eMD_TipoInvio, pDestinatari As CPerCollection) As MD_PostQueueDto
        Dim vDto As New MD_PostQueueDto
        ' Documents are keyed by file name without regard to case, so each name is uploaded once
        ' per queue. For example, "Verbale.pdf" and "verbale.pdf" count as one file, and the first
        ' one's content is used.
        Dim vDocumentiAggiunti As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim vMittente As Struct_MDStringaMittente = LinkFlusso.GetMDStringaMittentePosta

        With vDto.data.attributes
            .channel = If(pTipo = eMD_TipoInvio.Posta, "letter", "email")
            .memo = Memo
            .notifyEmail = LinkFlusso.LinkLicenza.NotifyEmail
            .sender = New MD_Sender With {.name = vMittente.Riga1, .line2 = vMittente.Riga2}
            ' Email queues get the sender address, subject and body. Letter queues instead get the
            ' catalog values and the logo, each only when it is set.
            If pTipo = eMD_TipoInvio.Email Then
                .sender.email = LinkFlusso.LinkLicenza.GetMittenteEmail
                .subject = LinkFlusso.OggettoEmail
                .body = LinkFlusso.TestoEmail
            Else
                If AssignedAndSet(LinkVector) Then .vector = LinkVector.Valore
                If AssignedAndSet(LinkDeliveryTypePosta) Then .deliveryType = LinkDeliveryTypePosta.Valore
                If AssignedAndSet(LinkPageModePosta) Then .pageMode = LinkPageModePosta.Valore
                If AssignedAndSet(LinkPrintColorPosta) Then .printColor = LinkPrintColorPosta.Valore
                If MD_IdLogo <> "" Then .watermarkId = MD_IdLogo
            End If
            ' Billing goes to "condominium" when Inizializza, or a caller, has set a billing
            ' exercise, and to "user" otherwise.
            .invoiceHolder = If(AssignedAndSet(LinkEsercizioAddebito), "condominium", "user")
        End With

        Dim vGiàInseriti As New HashSet(Of String)
        For Each vDestinatario As CMultidialogo_Destinatario In pDestinatari
            ' HashSet.Add returns False for a key already seen, so a second row with the same
            ' anagrafica and "send to" value is skipped.
            If Not vGiàInseriti.Add(ChiaveDestinatario(vDestinatario)) Then Continue For
            Dim vRec As New MD_Recipient
            ' The label falls back to the recipient's short description when there is no
            ' anagrafica. The same text is also used as name.
            vRec.label = If(AssignedAndSet(vDestinatario.LinkAnagrafica), vDestinatario.LinkAnagrafica.RagioneSociale, vDestinatario.CreaDescrizioneBreve(False))
            vRec.name = vRec.label
            If pTipo = eMD_TipoInvio.Posta Then
                Dim vInd As CIndirizzo = vDestinatario.LinkIndirizzo
                ' One recipient without a postal address stops the whole postal queue. Nothing is
                ' returned, and InviaCoda treats that as a rejection.
                If Not AssignedAndSet(vInd) Then
                    ScriviLog(New CMessaggio(My.Resources.Lvw_Errore16, vRec.label & ": indirizzo postale mancante", GRUPPO_LOG, "", False))
                    Return Nothing
                End If
                ' Street and house number are joined with a space. The country is sent as the code
                ' returned by MainPostalizzazione.GetCodiceStato.
                vRec.address = Txt_ConcatenaStringa(vInd.Indirizzo, vInd.NumeroCivico, " ", False)
                vRec.zip = vInd.CAP
                vRec.city = vInd.Comune
                vRec.province = vInd.Provincia
                vRec.country = MainPostalizzazione.GetCodiceStato(vInd).Sigla
            Else
                ' For email, a recipient with no linked contact is still added, with no email
                ' value.
                If AssignedAndSet(vDestinatario.LinkRecapito) Then vRec.email = vDestinatario.LinkRecapito.ValoreVoce
            End If
            ' Keywords are converted only when the recipient has some. The last argument is True
            ' only for the email channel.
            If vDestinatario.KeyWords <> "" Then vRec.keywords = MainPostalizzazione.MD_Keywords_CreaListOf(LinkFlusso, vDestinatario.KeyWords, pTipo, pTipo = eMD_TipoInvio.Email)

            vRec.documents = New List(Of String)
            ' The attachments are chosen for each recipient, by anagrafica, send type and "send
            ' to" value. Documents without a path are skipped.
            For Each vDocumento As CMultidialogo_Oggetto In LinkFlusso.GetAllegati(vDestinatario.LinkAnagrafica, vDestinatario.LinkTipoInvio, vDestinatario.GetInviareA)
                If vDocumento.Percorso = "" Then Continue For
                Dim sNome As String = vDocumento.GetSoloNomeFile
                If Not vDocumentiAggiunti.ContainsKey(sNome) Then
                    Dim sFile As String = vDocumento.GetPercorsoDaSpedire
                    ' The archived copy is preferred. If it does not exist, the original path is
                    ' used.
                    If Not My.Computer.FileSystem.FileExists(sFile) Then sFile = vDocumento.Percorso
                    vDocumentiAggiunti.Add(sNome, sFile)
                    ' The whole file is read and embedded in base64 in the request. If the chosen
                    ' path does not exist, File.ReadAllBytes throws, and the exception leaves
                    ' CreaCoda.
                    vDto.data.attributes.documents.Add(New MD_Document With {.fileName = sNome, .content = Convert.ToBase64String(IO.File.ReadAllBytes(sFile))})
                End If
                ' Each recipient refers to its documents by file name only, matching the fileName
                ' entries uploaded once above.
                vRec.documents.Add(sNome)
            Next
            vDto.data.attributes.recipients.Add(vRec)
        Next
        Return vDto
    End Function

    ''' <summary>Un destinatario compare una volta per coda: stessa anagrafica e stesso "inviare a".</summary>
    Private Shared Function ChiaveDestinatario(pDestinatario As CMultidialogo_Destinatario) As String
        Dim sId As String = If(AssignedAndSet(pDestinatario.LinkAnagrafica), CStr(pDestinatario.LinkAnagrafica.Id), "0")
        Return sId & "|" & pDestinatario.GetInviareA
    End Function

    ''' <summary>La coda SMS: testo, alias o numero mittente, tipo e i cellulari.</summary>
    Public Function CreaCodaSMS(pDestinatari As CPerCollection) As MD_PostQueueDto_SMS
        Dim vDto As New MD_PostQueueDto_SMS
        With vDto.data.attributes
            .memo = Memo
            .text = LinkFlusso.TestoSMS
            ' The alias and the phone number are each sent only when chosen, and both can be sent
            ' together.
            If MD_IdAlias <> "" Then .aliasId = MD_IdAlias
            If MD_IdPhoneNumber <> "" Then .phoneNumberId = MD_IdPhoneNumber
            If AssignedAndSet(LinkDeliveryTypeSMS) Then .smsType = LinkDeliveryTypeSMS.Valore
        End With
        Dim vGiàInseriti As New HashSet(Of String)
        For Each vDestinatario As CMultidialogo_Destinatario In pDestinatari
            If Not vGiàInseriti.Add(ChiaveDestinatario(vDestinatario)) Then Continue For
            Dim vRec As New MD_Recipient
            vRec.label = If(AssignedAndSet(vDestinatario.LinkAnagrafica), vDestinatario.LinkAnagrafica.RagioneSociale, vDestinatario.CreaDescrizioneBreve(False))
            ' The phone number is taken from ValoreVoceRipulito(True) rather than the raw value
            ' used for email.
            If AssignedAndSet(vDestinatario.LinkRecapito) Then vRec.phone = vDestinatario.LinkRecapito.ValoreVoceRipulito(True)
            If vDestinatario.KeyWords <> "" Then vRec.keywords = MainPostalizzazione.MD_Keywords_CreaListOf(LinkFlusso, vDestinatario.KeyWords, eMD_TipoInvio.Sms, False)
            vDto.data.attributes.recipients.Add(vRec)
        Next
        Return vDto
    End Function

    ''' <summary>
    ''' Chiude l'invio: con esito positivo salva il flusso con i codici e le opzioni usate;
    ''' mostra il log dell'invio e avvisa chi attende.
    ''' </summary>
    Public Sub TerminaInviaFlusso(pOk As Boolean)
        If pOk Then
            ' The flow is saved first with its new codes. If that fails, the codes are written
            ' into the log so they are not lost.
            If LinkFlusso.Persisti(True, True) <> SqlRisultato.OK Then
                ScriviLog(New CMessaggio(My.Resources.Lvw_Errore16, "Flusso spedito ma non salvato: annotare i codici " & LinkFlusso.SendCode, GRUPPO_LOG, "", False))
            End If
            ' This parameter set is saved only after a successful send, under the key from
            ' GetValoreChiave.
            Persisti(True, False)
        End If
        ' The summary form is loaded only when the log has messages.
        If mLog.Count > 0 Then
            Dim vFrm As New frmMessaggio
            vFrm.Carica(eTipoFrmMessaggio.RIEPILOGO, mLog, "INVIO FLUSSO", "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End If
        RaiseEvent InvioFlussoCompletato()
    End Sub

#End Region

    Public Overrides Sub Annulla(vSender As Object)
    End Sub

End Class
