' Gathers the helpers that postal, email and SMS sending call through MainPostalizzazione. It
' works out which of two service providers (catalog values MD and DP) can be used, trims catalog
' combos and lists to what the chosen provider accepts, builds provider URLs, maps catalog values
' to provider codes and texts, loads licences and foreign state codes, and turns merge fields into
' keyword lists. Provider checks compare catalog objects by reference against
' GetCatalogoFornitoreServizioMD and GetCatalogoFornitoreServizioDP, so callers must pass
' instances taken from the same global catalog collection. HTTP goes two ways: SendRequest drives
' ExecuteCall over the shared MD_Http client and re-authenticates on 401, while the DP login calls
' and ChiamaAPI use their own clients. Licences, program settings, state codes and send-type
' catalogs are loaded on first access and then kept in fields.
Imports TalleRio.RestMultidialogoClient
Imports TalleRio.RestMultidialogoClient.MD_Dto
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Net

Public Class CMultidialogo
    Inherits CSetDiParametri

    ''' <summary>
    ''' Joins merge-field tags and values in the flat string that Keywords_CreaStringa builds. Both
    ''' keyword parsers split on it, so it must not occur inside a tag or a value: an extra
    ''' occurrence adds a part and shifts every later tag/value pair by one.
    ''' </summary>
    Public Const cKEYWORDS_SEPARATORE As String = "<|>"

    ''' <summary>
    ''' Licence details, filled by GetLicenze on first use or when a reload is requested, and read
    ''' through the Licenze property.
    ''' </summary>
    Private mLicenze As CPerDetails

    ''' <summary>
    ''' Send-type catalogs cached one per eMD_TipoInvio value by GetCatalogoTipoInvio, so the global
    ''' catalog is searched only while a slot is unset.
    ''' </summary>
    Private mCatalogoPosta As CCatalogo
    Private mCatalogoEmail As CCatalogo
    Private mCatalogoSMS As CCatalogo
    Private mCatalogoMultisend As CCatalogo

    ''' <summary>
    ''' Created and loaded by the ImpostazioniProgramma getter on first read.
    ''' </summary>
    Private mImpostazioniProgramma As CMultidialogo_ImpostazioniProgramma

    'tabella / classe codici stati
    Private mCodiciStati As List(Of STRUCT_MultidialogoDatiStati)

    ''' <summary>
    ''' Shared by all instances and used by ExecuteCall. Each call of New replaces it with a fresh
    ''' client, so the most recently constructed instance decides which client every later call goes
    ''' through.
    ''' </summary>
    Public Shared MD_Http As HttpClient

    ''' <summary>
    ''' The infinite timeout leaves timing to ExecuteCall, which cancels each call with its own
    ''' token source; otherwise HttpClient's default timeout would cut any send that runs longer
    ''' than that default.
    ''' </summary>
    Public Sub New()
        MD_Http = MD_Utils.CreateHttpClient()
        MD_Http.Timeout = System.Threading.Timeout.InfiniteTimeSpan
    End Sub

    ''' <summary>
    ''' Builds a single request, as the DP login and API-key calls use it with an empty token. An
    ''' empty pJson gives a request without a body, a non-empty token adds a Bearer Authorization
    ''' header, and the client name and version headers go on every request. The method text is
    ''' turned into an HttpMethod as given, which is why callers can pass lower-case 'post'. pJson
    ''' is ByRef but is not changed.
    ''' </summary>
    Public Function DP_API_BuildRequest(url As String, token As String, ByRef pJson As String, method As String) As HttpRequestMessage

        Dim aContent As StringContent = Nothing
        ' Content is attached only when there is JSON, so a request built with an empty string
        ' carries neither a body nor a content type.
        If pJson <> "" Then
            aContent = New StringContent(pJson, System.Text.Encoding.UTF8, "application/json")
        End If

        Dim aRequest = New HttpRequestMessage(New HttpMethod(method), New Uri(url))
        aRequest.Headers.Add("X-api-client-name", "geco")
        aRequest.Headers.Add("X-api-client-version", MainInstaller.ParametriDiVersione.VersioneEseguibile)

        If Not String.IsNullOrEmpty(token) Then
            aRequest.Headers.Add("Authorization", "Bearer " & token)
        End If

        If aContent IsNot Nothing Then
            aRequest.Content = aContent
        End If

        Return aRequest

    End Function

    ''' <summary>
    ''' The setting is kept under the key AffrancaturaMD in a '|'-separated key/value text. The DP
    ''' pair below uses the key AffrancaturaDP in the same text, so both settings can live in one
    ''' string.
    ''' </summary>
    Public Function GetAffrancaturaMD_DaSysUtils(pSysUtils As String) As String
        Return TestoValore_GetValore(pSysUtils, "AffrancaturaMD", "|", "", "")
    End Function

    ''' <summary>
    ''' ByRef: the caller's text is replaced by the version that TestoValore_SetValore returns.
    ''' </summary>
    Public Sub SetAffrancaturaMD_InSysUtils(ByRef pSysUtils As String, pValore As String)
        pSysUtils = TestoValore_SetValore(pSysUtils, "AffrancaturaMD", pValore, "|")
    End Sub

    Public Function GetAffrancaturaDP_DaSysUtils(pSysUtils As String) As String
        Return TestoValore_GetValore(pSysUtils, "AffrancaturaDP", "|", "", "")
    End Function

    Public Sub SetAffrancaturaDP_InSysUtils(ByRef pSysUtils As String, pValore As String)
        pSysUtils = TestoValore_SetValore(pSysUtils, "AffrancaturaDP", pValore, "|")
    End Sub

    ''' <summary>
    ''' Maps a postal delivery catalog value to the short code sent to the MD service. For example,
    ''' RACCOMANDATA1AR gives R1R and RACCOMANDATAAR gives AR. The match is case-sensitive, unlike
    ''' the DP mapping further down. An unset catalog or an unlisted value returns an empty string,
    ''' and an unlisted value also halts in the debugger.
    ''' </summary>
    Public Function MD_GetPostalyTypeCode(ByRef pCatalogo As CCatalogo) As String

        If Not AssignedAndSet(pCatalogo) Then
            Return ""
        End If

        Select Case pCatalogo.Valore
            Case "PRIORITARIA"
                Return "P"
            Case "PRIORITARIA1"
                Return "P1"
            Case "RACCOMANDATA"
                Return "R"
            Case "RACCOMANDATA1"
                Return "R1"
            Case "RACCOMANDATA1AR"
                Return "R1R"
            Case "RACCOMANDATAAR"
                Return "AR"
            Case Else
                If MainController.IsDebugging Then
                    Stop
                End If
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Shows the delivery types the provider allows in a combo dialog and returns the one picked.
    ''' pTipoSelezionato is matched on the Valore field to pre-select an entry; an empty or
    ''' unmatched value leaves nothing pre-selected.
    ''' </summary>
    Public Function ChiediTipoAffrancatura(pFornitoreServizio As CCatalogo, pTipoSelezionato As String) As CCatalogo

        Dim aCollTipi As CPerCollection = MainPostalizzazione.GetCollectionPostaDeliveryType(pFornitoreServizio)
        Dim aTipoSelezionato As CCatalogo = Nothing
        If pTipoSelezionato <> "" Then
            aTipoSelezionato = aCollTipi.TrovaIlPrimoDalValoreDelCampo("Valore", pTipoSelezionato, False, "", False, "")
        End If

        Dim aFrm As New frmChiediConCombo
        Return aFrm.Mostra("AFFRANCATURA", pFornitoreServizio.Descrizione, "Tipo invio", MainPostalizzazione.GetCollectionPostaDeliveryType(pFornitoreServizio), aTipoSelezionato, "Sys_Long_Desc", "Affrancatura_" & pFornitoreServizio.Valore, False, 0, Nothing)

    End Function

    ''' <summary>
    ''' Logs a failed HTTP response as a single error line: the title followed by 'risposta nulla',
    ''' by 'content nullo', or by the response body. The line goes to pInvio when one is given, else
    ''' to pLog; with neither, it is built and then discarded.
    ''' </summary>
    Public Sub MD_ScriviRispostaInLog(pGruppoLog As String, pTitolo As String, pRisposta As HttpResponseMessage, postQueueDto As Object, Optional ByRef pInvio As CMD_Invio = Nothing, Optional ByRef pLog As List(Of CMessaggio) = Nothing)

        Dim aMessaggio As CMessaggio
        aMessaggio = New CMessaggio(Nothing, pTitolo, pGruppoLog, "", False)
        aMessaggio.Icona = My.Resources.Lvw_Errore16

        ' A null response and null content are checked first, so the body is read only when there
        ' is content to read.
        If pRisposta Is Nothing Then
            aMessaggio.Testo = aMessaggio.Testo & ": risposta nulla"
        ElseIf pRisposta.Content Is Nothing Then
            aMessaggio.Testo = aMessaggio.Testo & ": ""content"" nullo"
        Else
            If MainController.IsDebugging Then
                Stop
            End If
            ' Blocking on .Result makes this method run synchronously even though the read itself
            ' is asynchronous.
            aMessaggio.Testo = aMessaggio.Testo & ": " & pRisposta.Content.ReadAsStringAsync().Result
        End If

        If pInvio IsNot Nothing Then
            pInvio.ScriviLog(aMessaggio, Nothing)
        ElseIf pLog IsNot Nothing Then
            pLog.Add(aMessaggio)
        End If

    End Sub

    ''' <summary>
    ''' Turns an MD API error body into log lines, in this order: a title line, the detail text,
    ''' then for each failing parameter its path followed by its messages indented with ' - ', and
    ''' finally each intent code. When the status is 423 and the first intent carries a queue UUID,
    ''' that UUID is returned through pCodiceSpedizioneRestituito, and the title and detail lines
    ''' get the partial-success icon instead of the error icon. Exceptions from deserialization are
    ''' not caught here.
    ''' </summary>
    Public Sub MD_ScriviErroriInLog(pGruppoLog As String, pTitolo As String, response As String, postQueueDto As Object, Optional ByRef pInvio As CMD_Invio = Nothing, Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional ByRef pCodiceSpedizioneRestituito As String = "")

        ' The whole body is deserialized before anything is logged, so a body that cannot be
        ' parsed stops the method before any line is written.
        Dim aErrorResponse As MD_ErrorResponse = JsonConvert.DeserializeObject(Of MD_ErrorResponse)(response)
        Dim aParametro As MD_Parameter
        Dim aMessaggio As CMessaggio
        Dim sIndice As String
        Dim aIcona As Image
        Dim iInizio, iFine As Integer
        Dim sRecipients, sLabel As String
        Dim iIndice, iInizioIndice As Integer
        Dim sParametro As String
        Dim iLunghezza As Integer
        Dim aDtoSMS As MD_PostQueueDto_SMS
        Dim aDto As MD_PostQueueDto

        ' The title line is created without a group and icon; both are filled in below, once the
        ' 423 check has chosen the icon.
        aMessaggio = New CMessaggio(Nothing, "", "", "", False)
        aMessaggio.Testo = pTitolo
        aIcona = My.Resources.Lvw_Errore16

        ' AndAlso evaluates the conditions left to right, so each member is read only after its
        ' parent has been shown to be non-null.
        If aErrorResponse.status = "423" AndAlso aErrorResponse.source IsNot Nothing AndAlso aErrorResponse.source.intents IsNot Nothing AndAlso aErrorResponse.source.intents.Length > 0 AndAlso aErrorResponse.source.intents(0).subject IsNot Nothing AndAlso aErrorResponse.source.intents(0).subject.queueUuid IsNot Nothing AndAlso aErrorResponse.source.intents(0).subject.queueUuid <> "" Then
            aIcona = My.Resources.Lvw_OkParziale16
            pCodiceSpedizioneRestituito = aErrorResponse.source.intents(0).subject.queueUuid
        End If

        aMessaggio.Gruppo = pGruppoLog
        aMessaggio.Icona = aIcona

        ' Every line below is routed the same way: pInvio takes precedence over pLog, and with
        ' neither the line is not stored.
        If pInvio IsNot Nothing Then
            pInvio.ScriviLog(aMessaggio, Nothing)
        ElseIf pLog IsNot Nothing Then
            LOG_AggiungiMessaggio(pLog, aMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
        End If

        ' An empty detail adds no line. The detail line reuses the icon the 423 check chose.
        If aErrorResponse.detail <> "" Then
            aMessaggio = New CMessaggio(aIcona, aErrorResponse.detail, pGruppoLog, "", False)
            If pInvio IsNot Nothing Then
                pInvio.ScriviLog(aMessaggio, Nothing)
            ElseIf pLog IsNot Nothing Then
                LOG_AggiungiMessaggio(pLog, aMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
            End If
        End If

        If aErrorResponse.source IsNot Nothing Then

            ' One block per parameter: the path line with the error icon, followed by each of that
            ' parameter's messages.
            For Each aParametro In aErrorResponse.GetParameters()

                MD_ErrorUtils.ParseDotNotation(aParametro.parameter, postQueueDto)

                aMessaggio = New CMessaggio(Nothing, "", "", "", False)
                ' The path is lower-cased before the search, so a server path written
                ' 'Recipients[' still matches the lower-case marker. The logged path keeps this
                ' lower-case form.
                sParametro = aParametro.parameter.ToLower

                'sostituisce l'indice del destinatario con la sua etichetta
                If postQueueDto IsNot Nothing Then
                    ' Replaces a 'recipients[N]' segment with the label of recipient N from the
                    ' DTO, so the log names the recipient instead of an index. Example: for
                    ' 'data.attributes.recipients[2].zip', iInizio points at the 'r', iFine at the
                    ' ']', and the Substring of iLunghezza + 1 characters is 'recipients[2]',
                    ' which is then replaced by recipient 2's label. Only the first ']' after the
                    ' marker is used.
                    sRecipients = "recipients["
                    iInizio = sParametro.IndexOf(sRecipients)
                    If iInizio <> -1 Then
                        iFine = sParametro.IndexOf("]", iInizio + 1)
                        If iFine <> -1 Then
                            iLunghezza = iFine - iInizio
                            iInizioIndice = iInizio + sRecipients.Length
                            sIndice = sParametro.Substring(iInizioIndice, iFine - iInizioIndice)
                            sLabel = ""
                            ' A non-numeric index leaves the path unchanged.
                            If IsNumeric(sIndice) Then
                                iIndice = CInt(sIndice)
                                ' Two DTO shapes carry recipients. Any other type leaves sLabel
                                ' empty, and so does an empty label; in both cases the path keeps
                                ' its index.
                                If TypeOf postQueueDto Is MD_PostQueueDto_SMS Then
                                    aDtoSMS = CType(postQueueDto, MD_PostQueueDto_SMS)
                                    If aDtoSMS.data.attributes.recipients.Count > 0 AndAlso aDtoSMS.data.attributes.recipients.Count >= iIndice Then
                                        sLabel = aDtoSMS.data.attributes.recipients(iIndice).label
                                    End If
                                ElseIf TypeOf postQueueDto Is MD_PostQueueDto Then
                                    aDto = CType(postQueueDto, MD_PostQueueDto)
                                    If aDto.data.attributes.recipients.Count > 0 AndAlso aDto.data.attributes.recipients.Count >= iIndice Then
                                        sLabel = aDto.data.attributes.recipients(iIndice).label
                                    End If
                                End If

                                If sLabel <> "" Then
                                    ' String.Replace swaps every occurrence of the segment text,
                                    ' not only the one that was located.
                                    sParametro = sParametro.Replace(sParametro.Substring(iInizio, iLunghezza + 1), sLabel)
                                End If
                            End If
                        End If
                    End If
                End If

                ' The path line always uses the error icon, even when the 423 case set the
                ' partial-success icon for the title line.
                aMessaggio.Testo = sParametro
                aMessaggio.Gruppo = pGruppoLog
                aMessaggio.Icona = My.Resources.Lvw_Errore16

                If pInvio IsNot Nothing Then
                    pInvio.ScriviLog(aMessaggio, Nothing)
                ElseIf pLog IsNot Nothing Then
                    LOG_AggiungiMessaggio(pLog, aMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                End If

                For Each sTestoMessaggio As String In aParametro.messages
                    aMessaggio = New CMessaggio(Nothing, "", "", "", False)
                    aMessaggio.Testo = " - " & sTestoMessaggio
                    aMessaggio.Gruppo = pGruppoLog

                    If pInvio IsNot Nothing Then
                        pInvio.ScriviLog(aMessaggio, Nothing)
                    ElseIf pLog IsNot Nothing Then
                        LOG_AggiungiMessaggio(pLog, aMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                    End If
                Next

            Next

            ' Intent codes come last, lower-cased and indented; intents whose code is Nothing or
            ' empty are skipped.
            If aErrorResponse.source.intents IsNot Nothing Then
                Dim aIntent As MD_Intent
                For Each aIntent In aErrorResponse.source.intents
                    If aIntent.code IsNot Nothing AndAlso aIntent.code <> "" Then
                        aMessaggio = New CMessaggio(Nothing, " - " & aIntent.code.ToLower, pGruppoLog, "", False)
                        If pInvio IsNot Nothing Then
                            pInvio.ScriviLog(aMessaggio, Nothing)
                        ElseIf pLog IsNot Nothing Then
                            LOG_AggiungiMessaggio(pLog, aMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                        End If
                    End If
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Loads the flows whose Send_Code equals the given code, with the code quoted through
    ''' MainDB.SqlString, and returns a flow only when exactly one matches. No match and several
    ''' matches both give Nothing.
    ''' </summary>
    Public Function GetFlusso(pCodiceFlusso As String) As CMultidialogo_Flusso

        Dim aFlusso As CMultidialogo_Flusso = Nothing

        Dim aCollFlussi As New CPerCollection(GetType(CMultidialogo_Flusso), Nothing, Nothing)
        aCollFlussi.ListaCondizioni.AggiungiFiltro("", "Send_Code", " = ", MainDB.SqlString(pCodiceFlusso), "", True, " AND ", "", "", Nothing, Nothing)
        aCollFlussi.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        If aCollFlussi.Count = 1 Then
            aFlusso = aCollFlussi(0)
        End If

        Return aFlusso

    End Function

    ''' <summary>
    ''' Builds the text shown as the destination of a send. A contact record takes precedence, and
    ''' its value is returned as it is. Otherwise, when there is an address, the delivery type's and
    ''' the vector's short descriptions are joined with ',' and the address text is added after ' -
    ''' '. With neither a contact nor an address, the result is an empty string.
    ''' </summary>
    Public Function CalcolaInviareA(ByRef pRecapito As CRecapito, ByRef pIndirizzo As CIndirizzo, pVettore As CCatalogo, pDeliveryPosta As CCatalogo) As String

        If AssignedAndSet(pRecapito) Then
            Return pRecapito.ValoreVoce
        Else
            Dim s As String = ""
            If AssignedAndSet(pIndirizzo) Then
                If AssignedAndSet(pDeliveryPosta) Then
                    s = Txt_ConcatenaStringa(s, pDeliveryPosta.DescrizioneBreve, ",", False)
                End If
                If AssignedAndSet(pVettore) Then
                    s = Txt_ConcatenaStringa(s, pVettore.DescrizioneBreve, ",", False)
                End If
                s = Txt_ConcatenaStringa(s, pIndirizzo.StringaIndirizzo(False, False, False), " - ", False)
            End If
            Return s
        End If

    End Function

    ''' <summary>
    ''' The result depends only on My.Computer.Network.IsAvailable; no request is sent to the
    ''' server. When no network is present, the user is told so and False is returned.
    ''' </summary>
    Public Function EsisteConnessioneConServer(pFornitoreServizio As CCatalogo) As Boolean

        Dim bResult As Boolean

        If My.Computer.Network.IsAvailable Then
            Try
                bResult = True
            Catch ex As Exception
                MSMsgBox("Impossibile contattare il server " & pFornitoreServizio.Descrizione & ", operazione annullata", Nothing, MsgBoxStyle.Exclamation, Nothing)
                bResult = False
            End Try
        Else
            MSMsgBox("Il computer non è connesso ad una rete, impossibile collegarsi al server " & pFornitoreServizio.Descrizione, Nothing, MsgBoxStyle.Exclamation, Nothing)
            bResult = False
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Sends pPostData as a form-urlencoded POST through WebRequest and returns the whole response
    ''' body as text, or an empty string on failure. Each step adds a message to aLog with a warning
    ''' icon and switches it to OK once the step succeeds. Because messages are changed after they
    ''' are added, a step that throws stays marked as a warning, which shows where the call stopped.
    ''' pTimeout is in milliseconds; 0 keeps WebRequest's default.
    ''' </summary>
    Public Function ChiamaAPI(pFornitoreServizio As CCatalogo, pPostData As String, pURL As String, Optional pTimeout As Integer = 0) As String

        Dim sRisposta As String = ""
        Dim aLog As New List(Of CMessaggio)

        If EsisteConnessioneConServer(pFornitoreServizio) Then
            Dim aRequest As WebRequest = Nothing
            Dim aResponse As WebResponse = Nothing
            Try
                Dim aMessaggio As CMessaggio
                Dim aDati() As Byte
                Dim aStream As System.IO.Stream

                aMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "", "", "", False)
                aMessaggio.Testo = "Richiesta connessione a " & pURL & "..."
                aLog.Add(aMessaggio)
                aRequest = WebRequest.Create(pURL)
                aMessaggio.Testo = aMessaggio.Testo & " OK"
                aMessaggio.Icona = My.Resources.Lvw_Ok16

                aMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, "", "", "", False)
                aLog.Add(aMessaggio)
                ' A non-zero timeout replaces the default, and the message on the next line
                ' records whichever value is in force.
                If pTimeout <> 0 Then
                    aRequest.Timeout = pTimeout
                End If
                aMessaggio.Testo = "Impostazione timeout a " & aRequest.Timeout & " ms"

                aRequest.Method = "POST"
                aMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "", "", "", False)
                aMessaggio.Testo = "Inizializzazione metodo (POST)..."
                aLog.Add(aMessaggio)
                ' The length is taken from the UTF-8 bytes, not from the string, so ContentLength
                ' stays correct when characters take more than one byte.
                aDati = System.Text.Encoding.UTF8.GetBytes(pPostData)
                aMessaggio.Testo = aMessaggio.Testo & " OK"
                aMessaggio.Icona = My.Resources.Lvw_Ok16

                aRequest.ContentType = "application/x-www-form-urlencoded"
                aRequest.ContentLength = aDati.Length
                aMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "", "", "", False)
                aLog.Add(aMessaggio)
                aMessaggio.Testo = aMessaggio.Testo & "ContentLenght: " & aRequest.ContentLength & "... OK"
                aMessaggio.Icona = My.Resources.Lvw_Ok16

                aMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "", "", "", False)
                aMessaggio.Testo = "Elaborazione Stream Dati..."
                aLog.Add(aMessaggio)
                ' The body must be written and the stream closed before GetResponse, which
                ' completes the request and waits for the reply.
                aStream = aRequest.GetRequestStream()
                aStream.Write(aDati, 0, aDati.Length)
                aMessaggio.Testo = aMessaggio.Testo & " OK"
                aMessaggio.Icona = My.Resources.Lvw_Ok16
                aStream.Close()

                aMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, "", "", "", False)
                aMessaggio.Testo = "Stream Dati inviato... OK"
                aLog.Add(aMessaggio)

                aMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "", "", "", False)
                aMessaggio.Testo = "Attesa risposta dal server (JSON)..."
                aLog.Add(aMessaggio)
                ' For error statuses GetResponse throws a WebException, so reaching the next line
                ' means the status was a success; the cast reads its status description.
                aResponse = aRequest.GetResponse()
                aMessaggio.Testo = aMessaggio.Testo & " " & CType(aResponse, HttpWebResponse).StatusDescription
                aMessaggio.Icona = My.Resources.Lvw_Ok16

                aMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "", "", "", False)
                aMessaggio.Testo = "Lettura risposta dal server (JSON)..."
                aLog.Add(aMessaggio)
                aStream = aResponse.GetResponseStream()
                Dim aReader As New System.IO.StreamReader(aStream)
                sRisposta = aReader.ReadToEnd()
                aMessaggio.Testo = aMessaggio.Testo & " OK"
                aMessaggio.Icona = My.Resources.Lvw_Ok16

                aReader.Close()
                aStream.Close()
                aResponse.Close()

            Catch ex As Exception
                ' Cleanup closes the normal response and the response carried by a WebException
                ' for error statuses, then aborts the request, so no connection stays open after a
                ' failure.
                If aResponse IsNot Nothing Then aResponse.Close()
                If TypeOf ex Is WebException AndAlso CType(ex, WebException).Response IsNot Nothing Then CType(ex, WebException).Response.Close()
                If aRequest IsNot Nothing Then aRequest.Abort()
                MSMsgBox("ChiamaAPI: " & ex.Message & ", operazione annullata", Nothing, MsgBoxStyle.Exclamation, Nothing)
            End Try
        End If

        ' The step log is shown only when nothing came back and at least one step was logged. When
        ' the connection check fails, aLog is empty and no window opens.
        If sRisposta = "" AndAlso aLog.Count > 0 Then
            Dim aFrm As New frmMessaggio
            aFrm.Carica(0, aLog, "CHIAMA API", "CHIAMA API", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End If

        Return sRisposta

    End Function

    ''' <summary>
    ''' Finds the accounting entry whose MD_Send_Code text field equals the send code.
    ''' </summary>
    Public Function GetRegistrazioneContabile(pSendCode As String) As CRegistrazioneContabile
        Return MainDB.CaricaOggettoDaCampoTesto(GetType(CRegistrazioneContabile), "MD_Send_Code", pSendCode, False, True, False)
    End Function

    ''' <summary>
    ''' Keeps in the combo only the vectors that GetCollectionVector allows for the provider,
    ''' matched by id, and then restores the earlier selection by id.
    ''' </summary>
    Public Sub TogliDaCmbVettoriNonCompatibili(ByRef pFornitoreServizio As CCatalogo, ByRef pCmb As MSControls.MSComboBox, pPerVettorePersonale As Boolean)

        Dim aCollVettori As CPerCollection = MainPostalizzazione.GetCollectionVector(pFornitoreServizio, pPerVettorePersonale)

        Dim aSelezionato As CCatalogo = Nothing
        If pCmb.SelectedIndex <> -1 Then
            aSelezionato = MainController.TrovaCaller(pCmb.SelectedItem)
        End If

        ' The loop runs from the last index down, so RemoveAt does not shift items that have not
        ' been visited yet.
        For iConta As Integer = pCmb.Items.Count - 1 To 0 Step -1
            Dim aVettore As CCatalogo = MainController.TrovaCaller(pCmb.Items(iConta))
            If aCollVettori.TrovaIlPrimoDalValoreDelCampo("id", aVettore.Id, False, "", False, "") Is Nothing Then
                pCmb.Items.RemoveAt(iConta)
            End If
        Next

        If aSelezionato IsNot Nothing Then
            MainController.SelezionaIdInCombo(aSelezionato.Id, pCmb)
        End If

    End Sub

    ''' <summary>
    ''' Lists the vectors from the global MD_Vettore catalog that the provider accepts. For MD the
    ''' listed codes are left out, and NEXIVE is kept only when pPerVettorePersonale is True. For
    ''' DP, JPOST, NEXIVE, SAILPOST and DP are left out. A provider that is neither gets an empty
    ''' collection. Value comparisons are case-sensitive.
    ''' </summary>
    Public Function GetCollectionVector(ByRef pFornitoreServizio As CCatalogo, pPerVettorePersonale As Boolean) As CPerCollection

        Dim aVettore As CCatalogo
        Dim aCollVettori As New CPerCollection(GetType(CCatalogo), Nothing, Nothing)

        For Each aVettore In MainDB.TrovaCollezioneGlobale("MD_Vettore")

            ' This is a reference comparison: it matches only the object that
            ' GetCatalogoFornitoreServizioMD returns, not a copy with the same Valore.
            If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then

                Select Case aVettore.Valore
                    Case "SAILPOST", "DP", "UNICA", "JPOST", "UNICAU", "PP"
                        'vettori non gestiti
                    Case "NEXIVE"
                        If pPerVettorePersonale Then
                            aCollVettori.AggiungiNuovo(aVettore, -1, Nothing, True, Nothing, True)
                        End If
                    Case Else
                        aCollVettori.AggiungiNuovo(aVettore, -1, Nothing, True, Nothing, True)
                End Select

            ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then

                Dim sValore As String = aVettore.Valore
                If sValore <> "JPOST" AndAlso sValore <> "NEXIVE" AndAlso sValore <> "SAILPOST" AndAlso sValore <> "DP" Then
                    aCollVettori.AggiungiNuovo(aVettore, -1, Nothing, True, Nothing, True)
                End If

            Else
                If MainController.IsDebugging Then
                    Stop
                End If
            End If

        Next

        Return aCollVettori

    End Function

    ''' <summary>
    ''' Follows the same pattern as the vector filter, here for delivery types, but removes through
    ''' Cmb_Rimuovi by object rather than by index.
    ''' </summary>
    Public Sub TogliDaCmbPostaDeliveryTypeNonCompatibili(ByRef pFornitoreServizio As CCatalogo, ByRef pCmb As MSControls.MSComboBox)

        Dim aSelezionato As CCatalogo = Nothing
        If pCmb.SelectedIndex <> -1 Then
            aSelezionato = MainController.TrovaCaller(pCmb.SelectedItem)
        End If

        Dim aCollTipi As CPerCollection = GetCollectionPostaDeliveryType(pFornitoreServizio)

        Dim aTipo As CCatalogo
        For iConta As Integer = pCmb.Items.Count - 1 To 0 Step -1
            aTipo = MainController.TrovaCaller(pCmb.Items(iConta))
            If aCollTipi.TrovaIlPrimoDalValoreDelCampo("id", aTipo.Id, False, "", False, "") Is Nothing Then
                Cmb_Rimuovi(pCmb, aTipo, Nothing)
            End If
        Next

        If aSelezionato IsNot Nothing Then
            MainController.SelezionaIdInCombo(aSelezionato.Id, pCmb)
        End If

    End Sub

    ''' <summary>
    ''' Delivery types from the global catalog that the provider allows. MD drops the nine listed
    ''' values, DP drops MULTIBOX and TARGET, and any other provider gets an empty collection.
    ''' Values are compared case-sensitively.
    ''' </summary>
    Public Function GetCollectionPostaDeliveryType(ByRef pFornitoreServizio As CCatalogo) As CPerCollection

        Dim aTipo As CCatalogo
        Dim aCollTipi As New CPerCollection(GetType(CCatalogo), Nothing, Nothing)

        For Each aTipo In MainDB.TrovaCollezioneGlobale("MD_Posta_DeliveryTipe")

            If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then

                Select Case aTipo.Valore
                    Case "POSTA4", "TARGET", "SD1", "SD2", "RAC_SPID", "RAC_SPIDAR", "CASS", "CASSE", "POSTA1"
                        'tipi non gestiti
                    Case Else
                        aCollTipi.AggiungiNuovo(aTipo, -1, Nothing, True, Nothing, True)
                End Select

            ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then

                Dim sValore As String = aTipo.Valore
                If sValore <> "MULTIBOX" AndAlso sValore <> "TARGET" Then
                    aCollTipi.AggiungiNuovo(aTipo, -1, Nothing, True, Nothing, True)
                End If

            Else
                If MainController.IsDebugging Then
                    Stop
                End If
            End If

        Next

        Return aCollTipi

    End Function

    ''' <summary>
    ''' For MD the combo is left as it is. For DP, nine flow states are removed (ACC, ACB, ACP, AP,
    ''' CP, P, S, A and PRE), each looked up by Valore in the global MD_Stato catalog.
    ''' </summary>
    Public Sub AggiornaCmbStatiFlussoCompatibili(ByRef pFornitoreServizio As CCatalogo, ByRef pCmb As MSControls.MSComboBox)

        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then

        ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then

            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Valore", "ACC", False, "", False, ""), Nothing)
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Valore", "ACB", False, "", False, ""), Nothing)
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Valore", "ACP", False, "", False, ""), Nothing)
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Valore", "AP", False, "", False, ""), Nothing)
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Valore", "CP", False, "", False, ""), Nothing)
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Valore", "P", False, "", False, ""), Nothing)
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Valore", "S", False, "", False, ""), Nothing)
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Valore", "A", False, "", False, ""), Nothing)
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Valore", "PRE", False, "", False, ""), Nothing)

        Else
            If MainController.IsDebugging Then
                Stop
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each provider removes one SMS delivery type: MD drops Classic and DP drops REPORT. The saved
    ''' selection is then restored by id.
    ''' </summary>
    Public Sub TogliDaCmbSMSTypeNonCompatibili(ByRef pFornitoreServizio As CCatalogo, ByRef pCmb As MSControls.MSComboBox)

        Dim aSelezionato As CCatalogo = Nothing
        If pCmb.SelectedIndex <> -1 Then
            aSelezionato = MainController.TrovaCaller(pCmb.SelectedItem)
        End If

        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_SMS_DeliveryType").TrovaIlPrimoDalValoreDelCampo("Valore", "Classic", False, "", False, ""), Nothing)
        ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_SMS_DeliveryType").TrovaIlPrimoDalValoreDelCampo("Valore", "REPORT", False, "", False, ""), Nothing)
        Else
            If MainController.IsDebugging Then
                Stop
            End If
        End If

        If aSelezionato IsNot Nothing Then
            MainController.SelezionaIdInCombo(aSelezionato.Id, pCmb)
        End If

    End Sub

    ''' <summary>
    ''' BOLLPOST is removed for every provider, and LIBRO is removed as well for MD. DP keeps the
    ''' remaining modes, and any other provider only triggers a debugger halt.
    ''' </summary>
    Public Sub TogliDaCmbPageModeNonCompatibili(ByRef pFornitoreServizio As CCatalogo, ByRef pCmb As MSControls.MSComboBox)

        Dim aSelezionato As CCatalogo = Nothing
        If pCmb.SelectedIndex <> -1 Then
            aSelezionato = MainController.TrovaCaller(pCmb.SelectedItem)
        End If

        Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Posta_PageMode").TrovaIlPrimoDalValoreDelCampo("Valore", "BOLLPOST", False, "", False, ""), Nothing)

        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then
            Cmb_Rimuovi(pCmb, MainDB.TrovaCollezioneGlobale("MD_Posta_PageMode").TrovaIlPrimoDalValoreDelCampo("Valore", "LIBRO", False, "", False, ""), Nothing)
        ElseIf pFornitoreServizio IsNot GetCatalogoFornitoreServizioDP() Then
            If MainController.IsDebugging Then
                Stop
            End If
        End If

        If aSelezionato IsNot Nothing Then
            MainController.SelezionaIdInCombo(aSelezionato.Id, pCmb)
        End If

    End Sub

    ''' <summary>
    ''' For MD the API path is appended to GetURL_Base, which takes only pIncludiHTTP and
    ''' pServerTest into account. For DP the host is fixed, pConnessioneProtetta chooses https or
    ''' http, and pServerTest changes nothing. Any other provider gets an empty string.
    ''' </summary>
    Public Function GetURL_API(pFornitoreServizio As CCatalogo, Optional pIncludiHTTP As Boolean = True, Optional pConnessioneProtetta As Boolean = True, Optional pServerTest As Boolean = False) As String

        Dim sProtocollo As String = ""

        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then

            Return GetURL_Base(pFornitoreServizio, pIncludiHTTP, pConnessioneProtetta, pServerTest, False) & "/api/index.php"

        ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then

            If pIncludiHTTP Then
                If pConnessioneProtetta Then
                    sProtocollo = "https://"
                Else
                    sProtocollo = "http://"
                End If
            End If
            Return sProtocollo & "clienti.documentipostali.it/api"

        Else
            If MainController.IsDebugging Then
                Stop
            End If
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Maps a postal delivery value to the text the DP service uses. The value is upper-cased
    ''' first, so case does not matter. PRIORITARIA1 and POSTA1 both give 'posta1'. An unknown value
    ''' falls back to 'prioritaria' and halts only while debugging.
    ''' </summary>
    Public Function DP_GetTestoTipoSpedizionePostale(pCatalogoInvioPostale As CCatalogo) As String

        Select Case pCatalogoInvioPostale.Valore.ToUpper
            Case "PRIORITARIA"
                Return "prioritaria"
            Case "PRIORITARIA1"
                Return "posta1"
            Case "RACCOMANDATA"
                Return "raccomandata"
            Case "RACCOMANDATAAR"
                Return "raccomandata a/r"
            Case "RACCOMANDATA1"
                Return "raccomandata1"
            Case "RACCOMANDATA1AR"
                Return "raccomandata1 a/r"
            Case "POSTA1"
                Return "posta1"
            Case "POSTA4"
                Return "posta4"
            Case "CASS"
                Return "D1"
            Case "CASSE"
                Return "D2"
            Case "SD1"
                Return "S1"
            Case "SD2"
                Return "S2"
            Case "RAC_SPID"
                Return "RS"
            Case "RAC_SPIDAR"
                Return "ARS"
            Case Else
                If MainController.IsDebugging Then
                    Stop
                End If
                Return "prioritaria"
        End Select

    End Function

    ''' <summary>
    ''' Maps a vector value, upper-cased first, to the numeric code text the DP service expects. An
    ''' unknown value returns '0', the same text as PT, so the two cannot be told apart afterwards.
    ''' </summary>
    Public Function DP_GetCodiceVettorePostale(pCatalogoVettore As CCatalogo) As String

        Select Case pCatalogoVettore.Valore.ToUpper
            Case "PT"
                Return CStr(0)
            Case "NEXIVE"
                Return CStr(1)
            Case "SAILPOST"
                Return CStr(3)
            Case "PP"
                Return CStr(4)
            Case "DP"
                Return CStr(5)
            Case "UNICAU"
                Return CStr(8)
            Case "UNICA"
                Return CStr(9)
            Case Else
                If MainController.IsDebugging Then
                    Stop
                End If
                Return CStr(0)
        End Select

    End Function

    ''' <summary>
    ''' Lists the lower-cased DP text of every delivery type the provider allows, using the DP
    ''' mapping for either provider. For a provider whose Valore is 'DP', 'raccomandataar' is also
    ''' appended, so the list holds it next to 'raccomandata a/r'.
    ''' </summary>
    Public Function GetTestiTipoSpedizionePostale(ByRef pFornitoreServizio As CCatalogo) As List(Of String)

        Dim aCollTipi As CPerCollection = MainPostalizzazione.GetCollectionPostaDeliveryType(pFornitoreServizio)
        Dim aTipo As CCatalogo
        Dim aTesti As New List(Of String)

        For Each aTipo In aCollTipi
            aTesti.Add(MainPostalizzazione.DP_GetTestoTipoSpedizionePostale(aTipo).ToLower)
        Next

        If pFornitoreServizio.Valore = "DP" Then
            aTesti.Add("raccomandataar")
        End If

        Return aTesti

    End Function

    ''' <summary>
    ''' Only DP has email send types ('email' and 'pec'); MD and any other provider get an empty
    ''' list.
    ''' </summary>
    Public Function GetTestiTipoSpedizioneEmail(ByRef pFornitoreServizio As CCatalogo) As List(Of String)

        Dim aTesti As New List(Of String)

        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then
            If MainController.IsDebugging Then
                Stop
            End If
        ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then
            aTesti.Add("email")
            aTesti.Add("pec")
        Else
            If MainController.IsDebugging Then
                Stop
            End If
        End If

        Return aTesti

    End Function

    ''' <summary>
    ''' Only DP has an SMS send type ('sms'); MD and any other provider get an empty list.
    ''' </summary>
    Public Function GetTestiTipoSpedizioneSMS(ByRef pFornitoreServizio As CCatalogo) As List(Of String)

        Dim aTesti As New List(Of String)

        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then
            If MainController.IsDebugging Then
                Stop
            End If
        ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then
            aTesti.Add("sms")
        Else
            If MainController.IsDebugging Then
                Stop
            End If
        End If

        Return aTesti

    End Function

    ''' <summary>
    ''' Turns the four listed negative result codes into messages. Any other code, including zero
    ''' and positive codes, gives an empty string.
    ''' </summary>
    Public Function DP_GetMessaggioErrore(pCodice As Double) As String

        Select Case pCodice
            Case -999999
                Return "Utente / Password non corretti"
            Case -888888
                Return "Utente non autorizzato"
            Case -888889
                Return "Condominio non trovato"
            Case -777777
                Return "Errore sconosciuto"
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' With no available provider, the user is told to contact support and Nothing is returned.
    ''' With exactly one, that provider is returned without a dialog. With more than one, a combo
    ''' dialog lets the user choose.
    ''' </summary>
    Public Function ChiediCatalogoFornitoreServizio(Optional pTitolo As String = "POSTALIZZAZIONE", Optional pSottotitolo As String = "", Optional pDescrizione As String = "Selezionare il fornitore del servizio") As CCatalogo

        Dim aCollFornitori As CPerCollection = MainPostalizzazione.GetCataloghiFornitoriServizioDisponibili()

        If aCollFornitori.Count = 0 Then
            MSMsgBox("Contattare l'assistenza di " & MainInstaller.Applicazione_GetNome & " per richiedere l'abilitazione del servizio di postalizzazione", Nothing, MsgBoxStyle.Information, Nothing)
            Return Nothing
        ElseIf aCollFornitori.Count = 1 Then
            Return aCollFornitori(0)
        ElseIf aCollFornitori.Count > 0 Then
            Dim aFrm As New frmChiediConCombo
            Return aFrm.Mostra(pTitolo, pSottotitolo, pDescrizione, aCollFornitori, Nothing, "Sys_Long_Desc", "", False, 0, Nothing)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Uses the only available provider's description, upper-cased, as the service name; with none
    ''' or several, it falls back to 'Postalizzazione'.
    ''' </summary>
    Public Function GetDicituraServizio() As String

        Dim aCollFornitori As CPerCollection = GetCataloghiFornitoriServizioDisponibili()

        If aCollFornitori.Count = 1 Then
            Return CType(aCollFornitori(0), CCatalogo).Descrizione.ToUpper
        Else
            Return "Postalizzazione"
        End If

    End Function

    ''' <summary>
    ''' The icon follows the only available provider. With none or several, aFornitore stays Nothing
    ''' and the overload returns the generic postal icon.
    ''' </summary>
    Public Overrides Function GetIcona16() As Image

        Dim aCollFornitori As CPerCollection = GetCataloghiFornitoriServizioDisponibili()
        Dim aFornitore As CCatalogo = Nothing
        If aCollFornitori.Count = 1 Then
            aFornitore = aCollFornitori(0)
        End If

        Return GetIcona16(aFornitore)

    End Function

    ''' <summary>
    ''' Chooses the provider icon by comparing Valore in lower case with 'md' or 'dp'. An unset
    ''' provider or an unknown value keeps the generic icon.
    ''' </summary>
    Public Overloads Function GetIcona16(pFornitoreServizio As CCatalogo) As Image

        Dim aIcona As Image = My.Resources.Postalizzazione16

        If AssignedAndSet(pFornitoreServizio) Then
            Select Case pFornitoreServizio.Valore.ToLower
                Case "md"
                    aIcona = My.Resources.Multidialogo16
                Case "dp"
                    aIcona = My.Resources.DocumentiPostali16
                Case Else
                    If MainController.IsDebugging Then
                        Stop
                    End If
            End Select
        End If

        Return aIcona

    End Function

    ''' <summary>
    ''' Same choice as the 16 overload, applied to the 32 resources.
    ''' </summary>
    Public Overrides Function GetIcona32() As Image

        Dim aCollFornitori As CPerCollection = GetCataloghiFornitoriServizioDisponibili()
        Dim aFornitore As CCatalogo = Nothing
        If aCollFornitori.Count = 1 Then
            aFornitore = aCollFornitori(0)
        End If

        Return GetIcona32(aFornitore)

    End Function

    ''' <summary>
    ''' Same mapping as the 16 overload, using the 32 resources.
    ''' </summary>
    Public Overloads Function GetIcona32(pFornitoreServizio As CCatalogo) As Image

        Dim aIcona As Image = My.Resources.Postalizzazione32

        If AssignedAndSet(pFornitoreServizio) Then
            Select Case pFornitoreServizio.Valore.ToLower
                Case "md"
                    aIcona = My.Resources.Multidialogo32
                Case "dp"
                    aIcona = My.Resources.DocumentiPostali32
                Case Else
                    If MainController.IsDebugging Then
                        Stop
                    End If
            End Select
        End If

        Return aIcona

    End Function

    ''' <summary>
    ''' Same choice as the 16 overload, applied to the 48 resources.
    ''' </summary>
    Public Overrides Function GetIcona48() As Image

        Dim aCollFornitori As CPerCollection = GetCataloghiFornitoriServizioDisponibili()
        Dim aFornitore As CCatalogo = Nothing
        If aCollFornitori.Count = 1 Then
            aFornitore = aCollFornitori(0)
        End If

        Return GetIcona48(aFornitore)

    End Function

    ''' <summary>
    ''' Same mapping as the 16 overload, using the 48 resources.
    ''' </summary>
    Public Overloads Function GetIcona48(pFornitoreServizio As CCatalogo) As Image

        Dim aIcona As Image = My.Resources.Postalizzazione48

        If AssignedAndSet(pFornitoreServizio) Then
            Select Case pFornitoreServizio.Valore.ToLower
                Case "md"
                    aIcona = My.Resources.Multidialogo48
                Case "dp"
                    aIcona = My.Resources.DocumentiPostali48
                Case Else
                    If MainController.IsDebugging Then
                        Stop
                    End If
            End Select
        End If

        Return aIcona

    End Function

    ''' <summary>
    ''' Builds a new collection on every call and adds the MD provider before DP, each only when its
    ''' service is usable. The state is then forced to unmodified, so the added items are not seen
    ''' as pending changes. Several methods here call this, so every call repeats the usability
    ''' checks.
    ''' </summary>
    Public Function GetCataloghiFornitoriServizioDisponibili() As CPerCollection

        Dim aCollFornitori As New CPerCollection(True, Me, MainDB)
        aCollFornitori.CaricaElementi(GetType(CCatalogo), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        If IsServizioMultidialogoUsabile() Then
            aCollFornitori.AggiungiNuovo(GetCatalogoFornitoreServizioMD(), -1, Nothing, True, Nothing, True)
        End If

        If IsServizioDocumentiPostaliUsabile() Then
            aCollFornitori.AggiungiNuovo(GetCatalogoFornitoreServizioDP(), -1, Nothing, True, Nothing, True)
        End If

        aCollFornitori.ForzaStato(PerState.psNoModificato, False)

        Return aCollFornitori

    End Function

    ''' <summary>
    ''' True when any loaded licence links to this exact provider object; the comparison is by
    ''' reference.
    ''' </summary>
    Public Function EsistonoLicenzeForniteDa(pCatalogoFornitoreServizio As CCatalogo) As Boolean

        For Each aLicenza As CMultidialogo_Licenza In Licenze
            If aLicenza.LinkFornitoreServizio Is pCatalogoFornitoreServizio Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' A demo installation always counts as usable. Otherwise the POSTMD service decides; when that
    ''' service is not found, having any licence for the MD provider is enough.
    ''' </summary>
    Public Function IsServizioMultidialogoUsabile() As Boolean

        If MainInstaller.AnagraficaStudio.IsDemo Then
            Return True
        Else
            Dim aServizio As CGestoreServizi_Servizio = MainGestoreServizi.GetServizioPrincipale("POSTMD", True, False)
            If Not AssignedAndSet(aServizio) Then
                Return EsistonoLicenzeForniteDa(MainPostalizzazione.GetCatalogoFornitoreServizioMD())
            Else
                Return aServizio.IsUsabile(False, "")
            End If
        End If

    End Function

    ''' <summary>
    ''' A demo installation counts as usable; otherwise only the POSTDP service's IsUsabile decides,
    ''' with no fallback to licences.
    ''' </summary>
    Public Function IsServizioDocumentiPostaliUsabile() As Boolean

        If MainInstaller.AnagraficaStudio.IsDemo Then
            Return True
        Else
            Return MainGestoreServizi.GetServizioPrincipale("POSTDP", True, False).IsUsabile(False, "")
        End If

    End Function

    ''' <summary>
    ''' True only when MD is the sole available provider; none or two providers give False.
    ''' </summary>
    Public Function EsisteSoloMultidialogo() As Boolean

        Dim aCollFornitori As CPerCollection = GetCataloghiFornitoriServizioDisponibili()

        If aCollFornitori.Count = 1 Then
            Return CType(aCollFornitori(0), CCatalogo) Is GetCatalogoFornitoreServizioMD()
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' True only when DP is the sole available provider; none or two providers give False.
    ''' </summary>
    Public Function EsisteSoloDocumentiPostali() As Boolean

        Dim aCollFornitori As CPerCollection = GetCataloghiFornitoriServizioDisponibili()

        If aCollFornitori.Count = 1 Then
            Return CType(aCollFornitori(0), CCatalogo) Is GetCatalogoFornitoreServizioDP()
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Every provider check in this class compares with Is against what these two lookups return,
    ''' so the global MD_FornitoreServizio collection must return the same object on every call for
    ''' those checks to match.
    ''' </summary>
    Public Function GetCatalogoFornitoreServizioMD() As CCatalogo
        Return MainDB.TrovaCollezioneGlobale("MD_FornitoreServizio").TrovaIlPrimoDalValoreDelCampo("Valore", "MD", False, "", False, "")
    End Function

    Public Function GetCatalogoFornitoreServizioDP() As CCatalogo
        Return MainDB.TrovaCollezioneGlobale("MD_FornitoreServizio").TrovaIlPrimoDalValoreDelCampo("Valore", "DP", False, "", False, "")
    End Function

    ''' <summary>
    ''' The state table is loaded on first read. Because CaricaCodiciStati assigns an empty list
    ''' before it reads, a missing file leaves an empty list and later reads do not try again.
    ''' </summary>
    Public Property CodiciStati() As List(Of STRUCT_MultidialogoDatiStati)
        Get
            If Not Assigned(mCodiciStati) Then
                CaricaCodiciStati()
            End If
            Return mCodiciStati
        End Get
        Set(value As List(Of STRUCT_MultidialogoDatiStati))
            mCodiciStati = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the foreign state CSV found next to the executable. The file is semicolon-separated,
    ''' its first line is skipped as a header, and its columns follow the order of the constants.
    ''' Each row's code is lower-cased, and the 770 code is filled to three characters with '0'. A
    ''' missing file warns the user, leaves an empty list and returns False.
    ''' </summary>
    Public Function CaricaCodiciStati() As Boolean

        Const COL_CODICE_ADE As Integer = 0
        Const COL_NOME As Integer = 1
        Const COL_CODICE_770 As Integer = 2

        Dim bResult As Boolean = True

        mCodiciStati = New List(Of STRUCT_MultidialogoDatiStati)

        ' The file is looked up only in the application directory, not in the working directory.
        Dim sFile As String = My.Application.Info.DirectoryPath & "\" & "postalizzazione_codici_stati_esteri.csv"

        If Not My.Computer.FileSystem.FileExists(sFile) Then
            sFile = "Impossibile trovare il file con i codici degli stati esteri necessari alla postalizzazione: " & vbNewLine & vbNewLine & sFile & vbNewLine & vbNewLine
            sFile = sFile & "Senza questo file non sarà possibile inviare flussi postali a destinatari esteri."
            MSMsgBox(sFile, Nothing, MsgBoxStyle.Exclamation, Nothing)
            bResult = False
        Else
            Dim sr As New System.IO.StreamReader(sFile)

            ' The first ReadLine discards the header. The loop then starts from the second line
            ' and stops at end of file, when ReadLine returns Nothing.
            Dim line As String = sr.ReadLine()
            line = sr.ReadLine()

            While Not line Is Nothing
                Dim sa() As String = line.Split(";"c)

                Dim aCodiceStato As STRUCT_MultidialogoDatiStati = New STRUCT_MultidialogoDatiStati
                ' Sigla is stored lower-cased, and Nome is stored as it appears in the file.
                aCodiceStato.Sigla = sa(COL_CODICE_ADE).ToLower
                aCodiceStato.Nome = sa(COL_NOME)
                aCodiceStato.Codice770 = Txt_Fill(sa(COL_CODICE_770), "0", 3, True, True, "")

                ' This adds through the property. mCodiciStati is already assigned above, so the
                ' getter returns the list being filled instead of starting another load.
                CodiciStati.Add(aCodiceStato)

                line = sr.ReadLine()
            End While
            sr.Close()

        End If

        Return bResult

    End Function

    ''' <summary>
    ''' A linear search that compares the lower-cased argument with each entry's lower-cased
    ''' Codice770. When nothing matches, Return Nothing yields the structure's default value with
    ''' every field Nothing, so callers have to test a field rather than compare the result with
    ''' Nothing.
    ''' </summary>
    Public Function GetCodiceStato(pCodiceADE As String) As STRUCT_MultidialogoDatiStati
        Dim sCAMPO_CODICE_ADE As String = pCodiceADE.ToLower

        For Each aCodiceStato As STRUCT_MultidialogoDatiStati In CodiciStati
            If aCodiceStato.Codice770.ToLower = sCAMPO_CODICE_ADE Then
                Return aCodiceStato
            End If
        Next

        Return Nothing
    End Function

    Public Function GetCodiceStato(ByRef pIndirizzo As CIndirizzo, Optional pCodiceItaliaDaRestituire As String = "IT") As STRUCT_MultidialogoDatiStati

        ' An Italian address skips the table and gets a built entry: an empty Codice770, Sigla
        ' taken from pCodiceItaliaDaRestituire ('IT' by default) and Nome 'ITALIA'. Any other
        ' address is looked up by its CodiceNazione.
        If pIndirizzo.IsIndirizzoItaliano Then

            Dim aCodiceStatoItalia As STRUCT_MultidialogoDatiStati
            aCodiceStatoItalia.Codice770 = ""
            aCodiceStatoItalia.Sigla = pCodiceItaliaDaRestituire
            aCodiceStatoItalia.Nome = "ITALIA"

            Return aCodiceStatoItalia
        Else

            Return MainPostalizzazione.GetCodiceStato(pIndirizzo.CodiceNazione)
        End If

    End Function

    Public Overrides Sub Annulla(ByVal vSender As Object)
        ' Closing is delegated to MainController.
        MainController.ChiudiForm(Me, 2)
    End Sub
    Public Overrides Sub DoChiudiMaschera(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)

    End Sub
    Public Overrides Function Persisti(ByVal vAncheFigli As Boolean, ByVal vLog As Boolean, Optional ByVal vNoTrans As Boolean = False, Optional ByVal vSender As Object = Nothing, Optional ByVal vOptimisticLock As Boolean = False, Optional ByVal vRefreshControls As Boolean = True, Optional ByVal pCaricaCache As Boolean = True) As SqlRisultato

        ' No data is written; every call reports srOk, whatever the arguments.
        Return SqlRisultato.srOk

    End Function

    Public Property ImpostazioniProgramma() As CMultidialogo_ImpostazioniProgramma
        Get
            ' Created and loaded together with its children on first read; assigning Nothing makes
            ' the next read load it again.
            If mImpostazioniProgramma Is Nothing Then
                mImpostazioniProgramma = New CMultidialogo_ImpostazioniProgramma
                mImpostazioniProgramma.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
            End If

            Return mImpostazioniProgramma

        End Get

        Set(value As CMultidialogo_ImpostazioniProgramma)
            mImpostazioniProgramma = value
        End Set

    End Property

    ''' <summary>
    ''' The part length that GetNumeroSmsNecessari divides by.
    ''' </summary>
    Public Function GetMaxLengthTestoSMS() As Integer
        Return 160
    End Function
    ''' <summary>
    ''' Splits the text length into 160-character parts, rounding up. Examples: 0 characters gives 0
    ''' + 1 - 1 = 0; 150 gives 1; 160 gives 1 + 1 - 1 = 1; 161 gives 2; 320 gives 2 + 1 - 1 = 2.
    ''' Only the number of characters is counted.
    ''' </summary>
    Public Function GetNumeroSmsNecessari(ByVal pTesto As String) As Integer

        Dim iLunghezzaTesto As Integer = pTesto.Length
        Dim iNumeroSMSTotali As Integer

        Dim iMaxLengthTestoSMS As Integer = GetMaxLengthTestoSMS()

        'calcolo il numero di SMS da inviare
        iNumeroSMSTotali = Math.Truncate(iLunghezzaTesto / iMaxLengthTestoSMS) + 1

        ' '/' is floating-point division and Math.Truncate drops the fraction, so the line above
        ' counts one part too many for an exact multiple; this subtracts it again.
        If iLunghezzaTesto Mod iMaxLengthTestoSMS = 0 Then
            'quando la lunghezza del testo è un multiplo esatto della lunghezza massima
            iNumeroSMSTotali = iNumeroSMSTotali - 1
        End If

        Return iNumeroSMSTotali

    End Function

    ''' <summary>
    ''' Finds the contact for an automatic communication: the 'cell' record for SMS or the 'email'
    ''' record for email, returned through pRecapitoRestituito. Any other send type is not checked
    ''' and returns True. A rejected contact adds a warning to pLog in the form 'name - reference
    ''' (value)', or with '(nessun recapito valido)' when there is no value.
    ''' </summary>
    Public Function ComunicazioneAutomatica_VerificaAnagrafica(pAnagrafica As CAnagrafica, pTipoInvio As eMD_TipoInvio, Optional ByRef pRecapitoRestituito As CRecapito = Nothing, Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional pRiferimentoAggiuntivo As String = "") As Boolean

        Dim bTrovatoErroreConRecapito As Boolean = False

        ' Posta and Preferenziale reach neither branch, so bTrovatoErroreConRecapito stays False
        ' and pRecapitoRestituito keeps whatever the caller passed.
        If pTipoInvio = eMD_TipoInvio.Sms Then

            pRecapitoRestituito = pAnagrafica.GetRecapito("cell", False, False, False, True)

            bTrovatoErroreConRecapito = Not ComunicazioneAutomatica_IsDestinatarioValidoSMS(pAnagrafica, pRecapitoRestituito)

        ElseIf pTipoInvio = eMD_TipoInvio.Email Then

            pRecapitoRestituito = pAnagrafica.GetRecapito("email", False, False, False, True)

            bTrovatoErroreConRecapito = Not ComunicazioneAutomatica_IsDestinatarioValidoEmail(pAnagrafica, pRecapitoRestituito, False)

        End If

        ' The warning is written only when there is a list to write to; the return value reports
        ' the outcome either way.
        If bTrovatoErroreConRecapito AndAlso pLog IsNot Nothing Then
            Dim s As String = pAnagrafica.RagioneSociale
            s = Txt_ConcatenaStringa(s, pRiferimentoAggiuntivo, " - ", False)
            If pRecapitoRestituito IsNot Nothing AndAlso Not pRecapitoRestituito.ValoreVoce = "" Then
                s = s & " (" & pRecapitoRestituito.ValoreVoce & ")"
            Else
                s = s & " (nessun recapito valido)"
            End If
            Dim aMessaggio As New CMessaggio(My.Resources.Lvw_Warning16, s, "Recapito non valido / non consenziente", "", False)
            pLog.Add(aMessaggio)
        End If

        Return Not bTrovatoErroreConRecapito

    End Function

    ''' <summary>
    ''' With the valid-contacts-only setting off, every recipient passes. With it on, the recipient
    ''' must have UtilizzaSMS set and a contact whose mobile number checks out.
    ''' </summary>
    Private Function ComunicazioneAutomatica_IsDestinatarioValidoSMS(pAnagrafica As CAnagrafica, pRecapito As CRecapito) As Boolean

        If ImpostazioniProgramma.ComunicazioniAutomatiche_SoloRecapitiValidi Then
            If pAnagrafica.UtilizzaSMS AndAlso pRecapito IsNot Nothing Then
                Return pRecapito.IsNumeroCellulareCorretto(False)
            Else
                Return False
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Same rule for email, without a consent flag on the registry; the only caller here passes
    ''' pVerificaPEC as False.
    ''' </summary>
    Private Function ComunicazioneAutomatica_IsDestinatarioValidoEmail(pAnagrafica As CAnagrafica, pRecapito As CRecapito, pVerificaPEC As Boolean) As Boolean

        If ImpostazioniProgramma.ComunicazioniAutomatiche_SoloRecapitiValidi Then
            If pRecapito IsNot Nothing Then
                Return pRecapito.IsEmailValida(pVerificaPEC)
            Else
                Return False
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Flattens merge fields into 'tag&lt;|&gt;value&lt;|&gt;tag&lt;|&gt;value…', skipping fields
    ''' marked as errors. Tags are wrapped with ModelliTesto_RacchiudiTraSeparatori so they match
    ''' the form found in flow texts. The two parsers below read the even parts as tags and the odd
    ''' parts as values.
    ''' </summary>
    Public Function Keywords_CreaStringa(pCampiUnione As List(Of STRUCT_ModelloStampaCampoUnione)) As String

        Dim s As String = ""
        For Each aCampoUnione As STRUCT_ModelloStampaCampoUnione In pCampiUnione

            ' A skipped field leaves out both its tag and its value, so the pairs stay aligned.
            If Not aCampoUnione.Errore Then
                s = Txt_ConcatenaStringa(s, MainController.ModelliTesto_RacchiudiTraSeparatori(aCampoUnione.CampoTAGSenzaSeparatori), cKEYWORDS_SEPARATORE, False)

                Dim sValoreAssegnato As String = aCampoUnione.ValoreAssegnato
                If sValoreAssegnato = "" Then
                    sValoreAssegnato = ChrW(160) 'come se fosse uno spazio vuoto, perchè con stringa vuota viene sbagliato lo slip della stinga 
                End If

                s = Txt_ConcatenaStringa(s, sValoreAssegnato, cKEYWORDS_SEPARATORE, False)

            End If
        Next

        Return s

    End Function

    ''' <summary>
    ''' Parses the string from Keywords_CreaStringa into JSON_Keyword entries, keeping only the tags
    ''' found in the flow text for this send type. For SMS, the &lt;# and #&gt; markers are stripped
    ''' after that check. name/nome and value/valore receive the same data. Returns Nothing, not an
    ''' empty array, when the string is empty, when the send type has no flow text, or when no tag
    ''' matches.
    ''' </summary>
    Public Function Keywords_CreaArrayKeyword(ByRef pFlusso As CMultidialogo_Flusso, pString As String, pTipoInvio As eMD_TipoInvio,
                                              pSostituisciACAPO As Boolean) As JSON_Keyword()

        Dim aStringArray() As String = New String() {cKEYWORDS_SEPARATORE}
        ' StringSplitOptions.None keeps empty parts, so every part stays in its tag or value
        ' position.
        Dim sa() As String = pString.Split(aStringArray, StringSplitOptions.None)

        Dim mJson_Keyword_GecoSend() As JSON_Keyword = Nothing
        Dim aMDKeyword As JSON_Keyword

        Dim sTestoFlusso As String = ""
        ' Only email and SMS have a flow text. For any other type sTestoFlusso stays empty, so no
        ' keyword passes the check below.
        If pTipoInvio = eMD_TipoInvio.Email Then
            sTestoFlusso = pFlusso.TestoEmail
        ElseIf pTipoInvio = eMD_TipoInvio.Sms Then
            sTestoFlusso = pFlusso.TestoSMS
        Else
            If MainController.IsDebugging Then
                Stop
            End If
        End If


        If Not pString = "" Then

            Dim iIndex As Integer = -1
            ' Step 2 visits the tags at even positions, and each value is read at the following
            ' index.
            For iConta As Integer = 0 To sa.GetUpperBound(0) Step 2

                aMDKeyword = New JSON_Keyword()


                Dim sKeyword As String = sa(iConta)

                'una volta sola per controllare che la keword ci sia dentro il testo del flusso, una volta sola e indipendentemente se sto costruento
                'il testo della mail o dell'sms 
                If sTestoFlusso <> "" AndAlso sTestoFlusso.Contains(sKeyword) Then
                    'se siamo in un invio sms, tolgo i segnali di <# #> alle keyword 
                    'lo facciamo qui per evitare problemi nella sostituzione nel messaggio della chiave con il valore
                    '-questo succede perchè le keyword sono prese dal testo del flusso
                    If pTipoInvio = eMD_TipoInvio.Sms Then
                        sKeyword = sKeyword.Replace("<#", "")
                        sKeyword = sKeyword.Replace("#>", "")
                    End If

                    aMDKeyword.name = sKeyword
                    aMDKeyword.nome = sKeyword
                    aMDKeyword.value = sa(iConta + 1)
                    aMDKeyword.valore = sa(iConta + 1)

                    ' Each vbNewLine (CR LF) pair becomes '<br />'; a lone LF is left as it is.
                    If pSostituisciACAPO Then
                        If MainController.IsDebugging Then
                            Stop
                        End If
                        aMDKeyword.value = aMDKeyword.value.Replace(vbNewLine, "<br />")
                        aMDKeyword.valore = aMDKeyword.valore.Replace(vbNewLine, "<br />")
                    End If

                    ' ReDim Preserve grows the array by one for each kept keyword, so it stays
                    ' Nothing until the first match.
                    iIndex = iIndex + 1
                    ReDim Preserve mJson_Keyword_GecoSend(iIndex)
                    mJson_Keyword_GecoSend(iIndex) = aMDKeyword
                End If

            Next

        End If

        Return mJson_Keyword_GecoSend

    End Function

    ''' <summary>
    ''' Parses the same string as Keywords_CreaArrayKeyword, into MD_Keyword entries with
    ''' differently shaped keys. Markers are stripped for every send type, SMS keys stay bare, and
    ''' other keys are wrapped in braces. Example: the part '&lt;#NOME#&gt;' with value 'A12' gives
    ''' the key '{NOME}' in an email flow and 'NOME' in an SMS flow, both with value 'A12'.
    ''' </summary>
    Public Function MD_Keywords_CreaListOf(ByRef pFlusso As CMultidialogo_Flusso, pString As String, pTipoInvio As eMD_TipoInvio, pSostituisciACAPO As Boolean) As List(Of MD_Keyword)

        Dim aStringArray() As String = New String() {cKEYWORDS_SEPARATORE}
        Dim sa() As String = pString.Split(aStringArray, StringSplitOptions.None)

        Dim mView_KeywordsList As New List(Of MD_Keyword)
        Dim aKeyword As MD_Keyword

        Dim sTestoFlusso As String = ""
        If pTipoInvio = eMD_TipoInvio.Email Then
            sTestoFlusso = pFlusso.TestoEmail
        ElseIf pTipoInvio = eMD_TipoInvio.Sms Then
            sTestoFlusso = pFlusso.TestoSMS
        Else
            If MainController.IsDebugging Then
                Stop
            End If
        End If


        If Not pString = "" Then
            For iCont As Integer = 0 To sa.GetUpperBound(0) Step 2
                Dim sKey, sValue As String
                Dim sKeyword As String = sa(iCont)

                'una volta sola per controllare che la keword ci sia dentro il testo del flusso, una volta sola e indipendentemente se sto costruento
                'il testo della mail o dell'sms 
                If sTestoFlusso <> "" AndAlso sTestoFlusso.Contains(sKeyword) Then
                    'tolgo i segnali di <# #> alle keyword 
                    'lo facciamo qui per evitare problemi nella sostituzione nel messaggio della chiave con il valore
                    '-questo succede perchè le keyword sono prese dal testo del flusso
                    sKeyword = sKeyword.Replace("<#", "")
                    sKeyword = sKeyword.Replace("#>", "")

                    ' The brace form applies to every non-SMS type, though only email can get past
                    ' the flow-text check above.
                    If pTipoInvio = eMD_TipoInvio.Sms Then
                        sKey = sKeyword
                    Else
                        sKey = "{" + sKeyword + "}"
                    End If

                    sValue = sa(iCont + 1)

                    If pSostituisciACAPO Then
                        sValue = sValue.Replace(vbNewLine, "<br />")
                    End If

                    aKeyword = New MD_Keyword(sKey, sValue)
                    mView_KeywordsList.Add(aKeyword)

                End If

            Next

        End If

        ' An empty list is returned as Nothing, so callers must handle Nothing rather than Count =
        ' 0.
        If mView_KeywordsList.Count = 0 Then
            mView_KeywordsList = Nothing
        End If


        Return mView_KeywordsList

    End Function

    Public Function GetTestoInfoTipoSMS(ByRef pFornitoreServizio As CCatalogo) As String
        ' Returns an empty text for every provider.
        Return ""
    End Function

    ''' <summary>
    ''' Builds the help text about the SMS sender alias. The provider's support contact lines are
    ''' appended only for the MD provider, matched by reference.
    ''' </summary>
    Public Function GetTestoInfoAlias(ByRef pFornitoreServizio As CCatalogo) As String

        Dim sTesto1 As String = "Numero che apparirà come mittente degli SMS." & vbNewLine & vbNewLine

        sTesto1 = sTesto1 & "A seguito della delibera AGCOM " &
                            " entrata in vigore il 16/10/2013 sulla regolamentazione dell'Alias, ogni cliente che desidera utilizzare" &
                            " un numero o un ""Alias"" come mittente del proprio messaggio SMS dovrà preventivamente registrarlo presso il fornitore del servizio avendo cura di indicare i" &
                            " dati anagrafici e le informazioni di contatto relative al soggetto titolare del numero o dell'alias." & vbNewLine & vbNewLine

        sTesto1 = sTesto1 & "Contattare " & pFornitoreServizio.Descrizione & " per verificare la possibilità di abilitare il ""mittente personalizzato""."

        If pFornitoreServizio Is MainPostalizzazione.GetCatalogoFornitoreServizioMD Then
            sTesto1 = sTesto1 & vbNewLine & vbNewLine

            sTesto1 = sTesto1 & " - numero telefonico 0521 24 77 91" & vbNewLine
            sTesto1 = sTesto1 & " - assistenza@multidialogo.it"

        End If

        Return sTesto1

    End Function

    ''' <summary>
    ''' Builds the help text about printing postal slips in-house, with the provider's name; as with
    ''' the alias text, contact lines are appended only for MD.
    ''' </summary>
    Public Function GetTestoInfoAutorizzazioneStampaInProprio(ByRef pFornitoreServizio As CCatalogo) As String

        Dim sTesto1 As String = "Stampa ""in proprio"" dei bollettini postali 896" & vbNewLine & vbNewLine

        sTesto1 = sTesto1 & "Per poter effettuare la stampa dei bollettini 896 è necessario richiedere a Poste Italiane l'autorizzazione alla ""Stampa in proprio""." & vbNewLine & vbNewLine &
                            "Contattare " & pFornitoreServizio.Descrizione & " per verificare la possibilità di abilitare questa funzionalità."

        If pFornitoreServizio Is MainPostalizzazione.GetCatalogoFornitoreServizioMD Then
            sTesto1 = sTesto1 & vbNewLine & vbNewLine

            sTesto1 = sTesto1 & " - numero telefonico 0521 24 77 91" & vbNewLine
            sTesto1 = sTesto1 & " - assistenza@multidialogo.it"

        End If

        Return sTesto1

    End Function

    ''' <summary>
    ''' Looks up a send type by Valore in the global MD_Tipo_Flusso catalog; a missing entry returns
    ''' Nothing and halts only while debugging.
    ''' </summary>
    Private Function CaricaCatalogoTipoInvio(ByVal pValore As String) As CCatalogo
        Dim aCatalogo As CCatalogo = MainDB.TrovaCollezioneGlobale("MD_Tipo_Flusso").TrovaIlPrimoDalValoreDelCampo("Valore", pValore, False, "", False, "")

        If Not AssignedAndSet(aCatalogo) Then
            If MainController.IsDebugging Then
                Stop
            End If
        End If

        Return aCatalogo

    End Function

    'ottimizzazione prestazionale
    Public Function GetCatalogoTipoInvio(pTipo As eMD_TipoInvio) As CCatalogo
        ' Each type's catalog is fetched once and kept in its field; a later call searches again
        ' only while the cached value is unset, for example after a failed lookup. Email maps to
        ' 'sendemail', Posta to 'sendposta', Sms to 'sendsms' and Preferenziale to 'multisend';
        ' any other value gives Nothing.
        Dim aCatalogo As CCatalogo

        Select Case pTipo

            Case eMD_TipoInvio.Email
                If Not AssignedAndSet(mCatalogoEmail) Then
                    mCatalogoEmail = CaricaCatalogoTipoInvio("sendemail")
                End If
                aCatalogo = mCatalogoEmail

            Case eMD_TipoInvio.Posta
                If Not AssignedAndSet(mCatalogoPosta) Then
                    mCatalogoPosta = CaricaCatalogoTipoInvio("sendposta")
                End If
                aCatalogo = mCatalogoPosta

            Case eMD_TipoInvio.Sms
                If Not AssignedAndSet(mCatalogoSMS) Then
                    mCatalogoSMS = CaricaCatalogoTipoInvio("sendsms")
                End If
                aCatalogo = mCatalogoSMS

            Case eMD_TipoInvio.Preferenziale
                If Not AssignedAndSet(mCatalogoMultisend) Then
                    mCatalogoMultisend = CaricaCatalogoTipoInvio("multisend")
                End If
                aCatalogo = mCatalogoMultisend

            Case Else
                aCatalogo = Nothing

        End Select


        Return aCatalogo

    End Function

    'ottimizzazione prestazionale
    Public Function GetEnumTipoInvio(pTipo As CCatalogo) As eMD_TipoInvio

        ' The reverse of GetCatalogoTipoInvio, matching Valore case-sensitively. Nothing or an
        ' unknown value gives NonDefinito, so a round trip returns the starting value for the four
        ' known types.
        Dim aTipoInvio As eMD_TipoInvio

        If Assigned(pTipo) Then

            Select Case pTipo.Valore

                Case "sendemail"
                    aTipoInvio = eMD_TipoInvio.Email

                Case "sendposta"
                    aTipoInvio = eMD_TipoInvio.Posta

                Case "sendsms"
                    aTipoInvio = eMD_TipoInvio.Sms

                Case "multisend"
                    aTipoInvio = eMD_TipoInvio.Preferenziale

                Case Else
                    If MainController.IsDebugging Then
                        Stop
                    End If

                    aTipoInvio = eMD_TipoInvio.NonDefinito

            End Select

        Else
            aTipoInvio = eMD_TipoInvio.NonDefinito
        End If


        Return aTipoInvio

    End Function

    ''' <summary>
    ''' Warns that a network path starting with '\\' has to be mapped to a drive letter; when a path
    ''' is given, it is quoted in the message.
    ''' </summary>
    Public Sub MostraAvvisoPercorsoNonValido(Optional pPercorso As String = "")

        Dim sMessaggio As String = "Il percorso di rete "
        If pPercorso <> "" Then
            sMessaggio = sMessaggio & """" & pPercorso & """"
        End If
        sMessaggio = sMessaggio & " non è valido in questo formato: per utilizzare un percorso di rete è necessario assegnare alla cartella" &
                                  " una lettera di unità." & vbNewLine & vbNewLine &
                                  "Configurare il vosto PC in modo che il percorso selezionato non inizi con ""\\"" ma inizi con una lettera di unità (es. X, Z, ecc...)." & vbNewLine & vbNewLine &
                                  "Per assegnare ad un percorso di rete una lettera di unità fare riferimento all'help in linea di Windows oppure contattare il tecnico che si occupa dei vostri PC."

        MSMsgBox(sMessaggio, Nothing, MsgBoxStyle.Exclamation, Nothing)

    End Sub

    ''' <summary>
    ''' Reloads when no licence list is held yet or when pRicarica is True; ElencoDettagli.Carica
    ''' runs on every call, before that check. The query joins licences to their provider catalog
    ''' rows and orders them by the provider's catalog position.
    ''' </summary>
    Friend Function GetLicenze(Optional pRicarica As Boolean = False) As CPerDetails

        Dim bRicarica As Boolean = Not Assigned(mLicenze) Or pRicarica
        Call ElencoDettagli.Carica(mLicenze, GetType(CMultidialogo_Licenza), True)

        If bRicarica Then
            Dim sQuery As String

            sQuery = "Select * from MultidialogoLicenze, catalogo"
            sQuery = sQuery & " Where MultidialogoLicenze.id_fornitore_servizio = catalogo.id"
            sQuery = sQuery & " order by catalogo.posizione"

            Call Licenze.CaricaDaQuery(sQuery, False, MainDB, GetType(CMultidialogo_Licenza), "", True)
        End If

        Return mLicenze

    End Function

    ''' <summary>
    ''' Finds the licence for an administrator. When pSelezionaAutomaticamenteSeUnicaLicenza is set
    ''' and the searched set holds exactly one licence, that licence is returned whatever its
    ''' administrator. Otherwise licences are filtered by administrator id, and the first match is
    ''' returned only when pSelezionaLaPrimaPerQuestoAmministratore is True. Example: with three
    ''' licences, two of them for the administrator, and that flag False, the result is Nothing.
    ''' </summary>
    Public Function GetLicenza(ByVal pAmministratore As CAmministratore, Optional ByVal pSelezionaAutomaticamenteSeUnicaLicenza As Boolean = True, Optional ByRef pLicenzeInCuiCercare As CPerCollection = Nothing, Optional pSelezionaLaPrimaPerQuestoAmministratore As Boolean = False) As CMultidialogo_Licenza

        ' pLicenzeInCuiCercare narrows the search; Nothing means all loaded licences.
        Dim aCollLicenzeInCuiCercare As CPerCollection = pLicenzeInCuiCercare
        If aCollLicenzeInCuiCercare Is Nothing Then
            aCollLicenzeInCuiCercare = Licenze
        End If

        If pSelezionaAutomaticamenteSeUnicaLicenza AndAlso aCollLicenzeInCuiCercare.Count = 1 Then

            Return aCollLicenzeInCuiCercare(0)

        Else

            If AssignedAndSet(pAmministratore) Then

                Dim aCollLicenzeTrovate As New CPerCollection(GetType(CMultidialogo_Licenza), Nothing, Nothing)
                Dim aLicenza As CMultidialogo_Licenza
                For Each aLicenza In aCollLicenzeInCuiCercare
                    ' Licences are matched by Id, not by reference, so a separately loaded
                    ' administrator object still matches.
                    If aLicenza.LinkAmministratore.Id = pAmministratore.Id Then
                        aCollLicenzeTrovate.AggiungiNuovo(aLicenza, -1, Nothing, True, Nothing, True)
                    End If
                Next

                If aCollLicenzeTrovate.Count > 0 Then
                    If pSelezionaLaPrimaPerQuestoAmministratore Then
                        Return aCollLicenzeTrovate(0)
                    End If
                End If
            End If

            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' The year's administrator is used first, then the building's fiscal representative. With
    ''' neither set, the only licence is returned when there is exactly one, whatever the value of
    ''' pSelezionaAutomaticamenteSeUnicaLicenza.
    ''' </summary>
    Public Function GetLicenza(ByVal pCondominio As CCondominio, ByVal pEsercizio As CEsercizio, Optional ByVal pSelezionaAutomaticamenteSeUnicaLicenza As Boolean = True, Optional ByRef pLicenzeInCuiCercare As CPerCollection = Nothing, Optional pSelezionaLaPrimaPerQuestoAmministratore As Boolean = False) As CMultidialogo_Licenza

        If AssignedAndSet(pEsercizio) Then

            Return GetLicenza(pEsercizio.LinkAmministratore, pSelezionaAutomaticamenteSeUnicaLicenza, pLicenzeInCuiCercare, pSelezionaLaPrimaPerQuestoAmministratore)

        ElseIf AssignedAndSet(pCondominio) Then

            Return GetLicenza(pCondominio.LinkRappresentanteFiscale, pSelezionaAutomaticamenteSeUnicaLicenza, pLicenzeInCuiCercare, pSelezionaLaPrimaPerQuestoAmministratore)

        Else
            Dim aCollLicenzeInCuiCercare As CPerCollection = pLicenzeInCuiCercare
            If aCollLicenzeInCuiCercare Is Nothing Then
                aCollLicenzeInCuiCercare = Licenze
            End If

            If aCollLicenzeInCuiCercare.Count = 1 Then
                Return aCollLicenzeInCuiCercare(0)
            Else
                Return Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' Collects the licences whose EMAIL_UsarePerSchedaLavoro is True, in the order they were
    ''' loaded.
    ''' </summary>
    Public Function GetLicenzePerSchedeLavoro() As CPerCollection

        Dim aCollLicenze As New CPerCollection(GetType(CMultidialogo_Licenza), Nothing, Nothing)

        For Each aLicenza As CMultidialogo_Licenza In Licenze
            If aLicenza.EMAIL_UsarePerSchedaLavoro Then
                aCollLicenze.AggiungiNuovo(aLicenza, -1, Nothing, True, Nothing, True)
            End If
        Next

        Return aCollLicenze

    End Function

    Public ReadOnly Property Licenze() As CPerDetails
        Get
            ' Reads through GetLicenze without forcing a reload, so the first access loads the
            ' licences from the database.
            Return GetLicenze(False)
        End Get
    End Property

    ' Carica, in modo asincrono sulle richieste del collection (PerForm:=
    ' ElencoDettagli, Dettagli.CaricaDettaglio), i dati dei dettagli dell'oggetto.
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)

        ' The base class registers its details first; the licence detail list is then added under
        ' the name 'Licenze', with no joins.
        MyBase.DoLoadDetails(vSender)

        Dim aCollDetails As CPerCollDetails
        aCollDetails = vSender

        Dim aListaJoin As New CPerListaJoins

        Call aCollDetails.AggiungiDettagli(0, 0, GetType(CMultidialogo_Licenza), aListaJoin, "Licenze", False)

    End Sub

    Public Function GetURL_Login(ByRef pFornitoreServizio As CCatalogo, Optional pIncludiHTTP As Boolean = True, Optional pConnessioneProtetta As Boolean = True, Optional pServerTest As Boolean = False) As String

        ' MD uses GetURL_Base plus the login page and DP uses a fixed address; other providers
        ' fall back to the MD result. None of the flags affect the DP address.
        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then

            Return GetURL_Base(pFornitoreServizio, pIncludiHTTP, pConnessioneProtetta, pServerTest, False) & "/login.html"

        ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then

            Return "https://areariservata.documentipostali.it/#/auth/apikey"

        Else
            If MainController.IsDebugging Then
                Stop
            End If
            Return GetURL_Login(GetCatalogoFornitoreServizioMD, pIncludiHTTP, pConnessioneProtetta, pServerTest)
        End If

    End Function

    ''' <summary>
    ''' For a set provider, '?&lt;Valore&gt;=1' is appended, so a provider whose Valore is 'DP'
    ''' gives '…?DP=1'; without a provider, the base address is returned unchanged.
    ''' </summary>
    Public Function GetURL_RichiestaInformazioni(ByRef pFornitoreServizio As CCatalogo, Optional pIncludiHTTP As Boolean = True) As String

        Dim sURL As String

        sURL = MainInstaller.Applicazione_GetURLPostalizzazione(pIncludiHTTP)
        If AssignedAndSet(pFornitoreServizio) Then sURL = sURL & "?" & pFornitoreServizio.Valore & "=1"

        Return sURL

    End Function

    ''' <summary>
    ''' MD adds the shop path to the base host and DP returns the base host alone; other providers
    ''' fall back to the MD result.
    ''' </summary>
    Public Function GetURL_Ricarica(ByRef pFornitoreServizio As CCatalogo, Optional pIncludiHTTP As Boolean = True, Optional pConnessioneProtetta As Boolean = True, Optional pServerTest As Boolean = False) As String

        'prendo the base della cosa
        Dim sURL As String = GetURL_Base(pFornitoreServizio, pIncludiHTTP, pConnessioneProtetta, pServerTest, False)

        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then

            sURL = sURL & "/scriba/box_shop.html"

        ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then

            Return sURL

        Else
            If MainController.IsDebugging Then
                Stop
            End If
            Return GetURL_Ricarica(GetCatalogoFornitoreServizioMD, pIncludiHTTP, pConnessioneProtetta, pServerTest)
        End If

        Return sURL

    End Function

    ''' <summary>
    ''' Chooses the activation host path by provider.
    ''' </summary>
    Public Function GetURL_RichiestaAttivazione(ByRef pFornitoreServizio As CCatalogo, Optional pIncludiHTTP As Boolean = True) As String

        Dim sURL As String

        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then

            sURL = "www.multidialogo.it/geco"

        ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then

            sURL = "www.documentipostali.it/GECO/"

        Else

            If MainController.IsDebugging Then
                Stop
            End If
            sURL = GetURL_RichiestaAttivazione(GetCatalogoFornitoreServizioMD, pIncludiHTTP)

        End If

        ' When pIncludiHTTP is True, the MD provider gets https and every other provider gets
        ' http.
        If pIncludiHTTP Then
            If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then
                sURL = "https://" & sURL
            Else
                sURL = "http://" & sURL
            End If
        End If

        Return sURL

    End Function

    ''' <summary>
    ''' The scheme depends only on pIncludiHTTP and is https when included. For MD,
    ''' pMultidialogoNuovoServer together with pServerTest selects one of four hosts. For DP, both
    ''' values of pServerTest give the same host. Other providers fall back to MD on the first pair
    ''' of hosts.
    ''' </summary>
    Public Function GetURL_Base(ByVal pFornitoreServizio As CCatalogo, Optional pIncludiHTTP As Boolean = True, Optional pConnessioneProtetta As Boolean = True, Optional pServerTest As Boolean = False, Optional pMultidialogoNuovoServer As Boolean = False) As String

        'ritorna https://www.server.it o server.it a seconda
        ' del tipo di connessione (https, http come flag) e 
        ' del server (test o market come flag)

        Dim sProtocollo As String = IIf(pIncludiHTTP, "https://", "")

        ' Old server: pServerTest chooses between the beta host and the production host. New
        ' server: it chooses between the stage host and the production host.
        If pFornitoreServizio Is GetCatalogoFornitoreServizioMD() Then

            If Not pMultidialogoNuovoServer Then
                If pServerTest Then
                    Return sProtocollo & "beta.multidialogo.it"
                Else
                    Return sProtocollo & "go.multidialogo.it"
                End If
            Else
                If pServerTest Then
                    Return sProtocollo & "go2-stage.multidialogo.it"
                Else
                    Return sProtocollo & "go2.multidialogo.it"
                End If
            End If

        ElseIf pFornitoreServizio Is GetCatalogoFornitoreServizioDP() Then
            If pServerTest Then

                Return sProtocollo & "www.documentipostali.it"

            Else
                Return sProtocollo & "www.documentipostali.it"

            End If

        Else
            If MainController.IsDebugging Then
                Stop
            End If

            Return GetURL_Base(GetCatalogoFornitoreServizioMD, pIncludiHTTP, pConnessioneProtetta, pServerTest, False)

        End If

    End Function

    ''' <summary>
    ''' Appends the multisend API path to the MD base host.
    ''' </summary>
    Public Function GetURL_MD_API_Multisend(Optional pIncludiHTTP As Boolean = True, Optional pConnessioneProtetta As Boolean = True, Optional pServerTest As Boolean = False) As String
        Return GetURL_Base(GetCatalogoFornitoreServizioMD, pIncludiHTTP, pConnessioneProtetta, pServerTest, False) & "/api/index_pref.php"
    End Function

    ''' <summary>
    ''' Unlike GetURL_Base, this takes pConnessioneProtetta into account: with pIncludiHTTP True it
    ''' gives https or http, otherwise no scheme at all.
    ''' </summary>
    Public Function GetURL_MD_Multisend_Base(Optional pIncludiHTTP As Boolean = True, Optional pConnessioneProtetta As Boolean = True, Optional pServerTest As Boolean = False) As String

        Dim sProtocollo As String = IIf(pIncludiHTTP, IIf(pConnessioneProtetta, "https://", "http://"), "")

        'gestione degli indirizzi di multisend (mentre quelli di multidialogo sono gestiti da geco e da 
        'impostazioni programma)

        If pServerTest Then
            Return sProtocollo & "beta.multidialogo.it"
        Else
            Return sProtocollo & "go.multidialogo.it"
        End If

    End Function

    ''' <summary>
    ''' Opens the provider's activation page, with the registry's data in the query string when an
    ''' anagrafica is given. MD and DP expect different parameter names. The whole query goes
    ''' through Web_FixTestoPerURL before the base address is prepended, and a failure is shown only
    ''' while debugging.
    ''' </summary>
    Public Sub DoRichiestaAttivazione(ByRef pFornitoreServizio As CCatalogo, Optional pAnagrafica As CAnagraficaBase = Nothing)

        Dim sQueryString As String = ""

        ' Without an anagrafica, the query string stays empty and only the bare activation address
        ' is opened.
        If AssignedAndSet(pAnagrafica) Then
            Dim aIndirizzo As CIndirizzo = pAnagrafica.Indirizzi(0)
            Dim aRecapito As CRecapito

            If pFornitoreServizio Is GetCatalogoFornitoreServizioMD Then

                sQueryString = "?companyName=" & pAnagrafica.RagioneSociale.Trim &
                            "&firstName=" & pAnagrafica.Nome.Trim &
                            "&lastName=" & pAnagrafica.Cognome.Trim &
                            "&fiscalCode=" & pAnagrafica.CodiceFiscale.Trim &
                            "&vatCode=" & pAnagrafica.PartitaIva.Trim &
                            "&email=" & pAnagrafica.GetRecapito("email", True, False, False, False).ValoreVoceRipulito(True) &
                            "&phoneId=" & pAnagrafica.GetRecapito("tel", True, False, False, False).ValoreVoce

                'gestione priorita' cell
                aRecapito = pAnagrafica.GetRecapito("cell", False, True, False, True)
                ' A mobile number is preferred and a landline is used if there is none; the chosen
                ' number is appended as a further phoneId.
                If Not AssignedAndSet(aRecapito) Then
                    aRecapito = pAnagrafica.GetRecapito("tel", False, True, False, True)
                End If

                If AssignedAndSet(aRecapito) Then
                    sQueryString = sQueryString & "&phoneId=" & aRecapito.ValoreVoce
                End If

            Else

                sQueryString = "?Nome=" & Txt_ConcatenaStringa(pAnagrafica.Nome, pAnagrafica.Cognome, " ", False).Trim &
                               "&RagioneSociale=" & pAnagrafica.RagioneSociale.Trim &
                               "&Indirizzo=" & Trim(aIndirizzo.Indirizzo.Trim & " " & aIndirizzo.NumeroCivico.Trim)

                sQueryString = sQueryString & "&CittaProvinciaCap=" & (aIndirizzo.Comune & " " & aIndirizzo.Provincia & " " & aIndirizzo.CAP).Trim &
                                              "&CodFiscale=" & pAnagrafica.CodiceFiscale.Trim &
                                              "&PartitaIva=" & pAnagrafica.PartitaIva.Trim

                Dim aRecapitoPEC As CRecapito = pAnagrafica.GetRecapito("email", True, False, True, True) 'recapito di tipo pec
                sQueryString = sQueryString & "&EmailPec=" & aRecapitoPEC.ValoreVoceRipulito(True)

                Dim aRecapitoEmail As CRecapito = pAnagrafica.GetRecapito("email", True, False, False, True) 'recapito email privata
                ' The plain email is added only when it differs from the PEC address, so the same
                ' address is not sent twice.
                If Not aRecapitoEmail.ValoreVoceRipulito(True) = aRecapitoPEC.ValoreVoceRipulito(True) Then
                    sQueryString = sQueryString & "&Email=" & aRecapitoEmail.ValoreVoceRipulito(True)
                End If

                Dim aRecapitoTelefono As CRecapito = pAnagrafica.GetRecapito("cell", True, False, False, True)
                ' A mobile number comes first; when it is empty, the landline value is used, and
                ' that value may be empty too.
                If Not aRecapitoTelefono.ValoreVoceRipulito(True) = "" Then
                    sQueryString = sQueryString & "&Telefono=" & aRecapitoTelefono.ValoreVoceRipulito(True)
                Else
                    aRecapitoTelefono = pAnagrafica.GetRecapito("tel", True, False, False, True)
                    sQueryString = sQueryString & "&Telefono=" & aRecapitoTelefono.ValoreVoceRipulito(True)
                End If
            End If


        End If

        ' The fix-up runs on the query alone, before the base address is added, so the scheme and
        ' host are not altered.
        sQueryString = Web_FixTestoPerURL(sQueryString)
        Try
            sQueryString = GetURL_RichiestaAttivazione(pFornitoreServizio, True) & sQueryString

            ' Process.Start with an address lets the shell open it with the default handler for
            ' that scheme.
            System.Diagnostics.Process.Start(sQueryString)
        Catch ex As Exception
            If MainController.IsDebugging Then
                MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
            End If
        End Try

    End Sub

#Region "API documenti postali"

    ''' <summary>
    ''' Logs in to the DP API with the licence's credentials and returns the parsed reply; if
    ''' anything throws, it shows an error and returns Nothing. A non-success status does not throw,
    ''' and its body is parsed into the same reply type.
    ''' </summary>
    Public Async Function DP_API_GetLogin(pLicenza As CMultidialogo_Licenza) As Task(Of CDP_API_RispostaLogin)

        Dim aDP_API_Risposta As CDP_API_RispostaLogin = Nothing

        Try

            ' A new HttpClient is created and disposed for this call, separate from the shared
            ' MD_Http.
            Using aHttpClient = New HttpClient()

            aHttpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            Dim sURL As String = GetURL_API(GetCatalogoFornitoreServizioDP, True, True, False) & "/account/login"
            Dim sJSON As String = JsonConvert.SerializeObject(pLicenza.DP_API_CreaRichiestaLogin)

            Using aHttpResponse As HttpResponseMessage = Await aHttpClient.SendAsync(MainPostalizzazione.DP_API_BuildRequest(sURL, "", sJSON, "post"))

            Dim sResponseJSON As String = Await aHttpResponse.Content.ReadAsStringAsync

            ' The reply is parsed whatever the status, so callers have to inspect its fields to
            ' tell success from refusal.
            aDP_API_Risposta = JsonConvert.DeserializeObject(sResponseJSON, GetType(CDP_API_RispostaLogin))
            End Using
            End Using

        Catch ex As Exception
            MSMsgBox("Accesso a portale " & pLicenza.LinkFornitoreServizio.Descrizione & " - " & ex.Message, Nothing, MsgBoxStyle.Critical, Nothing)

        End Try
        Return aDP_API_Risposta

    End Function

    ''' <summary>
    ''' Same flow as DP_API_GetLogin, sent to the API-key endpoint with the licence's API-key
    ''' request as the body.
    ''' </summary>
    Public Async Function DP_API_GetApiKey(pLicenza As CMultidialogo_Licenza) As Task(Of CDP_API_RispostaApiKey)

        Dim aDP_API_Risposta As CDP_API_RispostaApiKey = Nothing

        Try

            Using aHttpClient = New HttpClient()
            aHttpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            Dim sURL As String = GetURL_API(GetCatalogoFornitoreServizioDP, True, True, False) & "/account/genera-api-key"
            Dim sJSON As String = JsonConvert.SerializeObject(pLicenza.DP_API_CreaRichiestaApiKey)

            Using aHttpResponse As HttpResponseMessage = Await aHttpClient.SendAsync(MainPostalizzazione.DP_API_BuildRequest(sURL, "", sJSON, "post"))

            Dim sResponseJSON As String = Await aHttpResponse.Content.ReadAsStringAsync

            aDP_API_Risposta = JsonConvert.DeserializeObject(sResponseJSON, GetType(CDP_API_RispostaApiKey))
            End Using
            End Using


        Catch ex As Exception
            MSMsgBox("Accesso a portale " & pLicenza.LinkFornitoreServizio.Descrizione & " - " & ex.Message, Nothing, MsgBoxStyle.Critical, Nothing)
        End Try

        Return aDP_API_Risposta

    End Function

#End Region

    Public Shared Async Function ExecuteCall(pLicenza As CMultidialogo_Licenza, url As String, json As String, method As String, pTimeout As Integer) As Task(Of HttpResponseMessage)

        ' A new request is built on every call. HttpClient refuses to send the same
        ' HttpRequestMessage twice, so the repeated sends in SendRequest depend on this.
        Dim aRequest As HttpRequestMessage = MD_Utils.CreateCurrTokenRequest(pLicenza, url, json, method)
        ' Goes through the shared MD_Http, whose timeout is infinite: a pTimeout (ms) above 0 cancels
        ' the call when it runs out; with 0 a call the server never answers is awaited indefinitely.
        If pTimeout > 0 Then
            ' When the token fires, SendAsync throws an OperationCanceledException to the caller
            ' instead of returning a response.
            Using aAnnulla As New System.Threading.CancellationTokenSource(pTimeout)
                Return Await MD_Http.SendAsync(aRequest, aAnnulla.Token)
            End Using
        End If
        Return Await MD_Http.SendAsync(aRequest)

    End Function

    ''' <summary>
    ''' Fetches the postal vectors from the licence's MD host through SendRequest; a missing
    ''' response or content is written to the log.
    ''' </summary>
    Public Async Function MD_GetPostalVectors(pGruppoLog As String, pLicenza As CMultidialogo_Licenza, Optional pLog As List(Of CMessaggio) = Nothing) As Task

        ' The host comes from the licence, so licences pointing at different hosts query different
        ' servers.
        Dim sURL As String = pLicenza.GetMultidialogoHost() & "/postal-services/vectors"
        Dim aRisposta As HttpResponseMessage = Await MainPostalizzazione.SendRequest(pLicenza, sURL, Nothing, "Get", pGruppoLog, Nothing, pLog)

        If aRisposta Is Nothing OrElse aRisposta.Content Is Nothing Then
            MainPostalizzazione.MD_ScriviRispostaInLog(pGruppoLog, "Download vettori postali", aRisposta, Nothing, Nothing, pLog)
        Else
            Dim sRisposta As String = Await aRisposta.Content.ReadAsStringAsync()
        End If

    End Function

    ''' <summary>
    ''' Fetches postage availability from the licence's MD host through SendRequest; a missing
    ''' response or content is written to the log.
    ''' </summary>
    Public Async Function MD_GetAvaiablePostages(pGruppoLog As String, pLicenza As CMultidialogo_Licenza, Optional pLog As List(Of CMessaggio) = Nothing) As Task

        Dim sURL As String = pLicenza.GetMultidialogoHost() & "/postal-services/postage-availabilities"
        Dim aRisposta As HttpResponseMessage = Await MainPostalizzazione.SendRequest(pLicenza, sURL, Nothing, "Get", pGruppoLog, Nothing, pLog)

        If aRisposta Is Nothing OrElse aRisposta.Content Is Nothing Then
            MainPostalizzazione.MD_ScriviRispostaInLog(pGruppoLog, "?????", aRisposta, Nothing, Nothing, pLog)
        Else
            Dim sRisposta As String = Await aRisposta.Content.ReadAsStringAsync()
        End If

    End Function

    ''' <summary>
    ''' Fetches the postages of one vector from the licence's MD host; a missing response or content
    ''' is written to the log.
    ''' </summary>
    Public Async Function MD_GetPostalPostage(pGruppoLog As String, pLicenza As CMultidialogo_Licenza, pVettore As String, Optional pLog As List(Of CMessaggio) = Nothing) As Task

        ' pVettore is used as it is, as the path segment between '/postal-services/' and
        ' '/postages'.
        Dim sURL As String = pLicenza.GetMultidialogoHost() & "/postal-services/" & pVettore & "/postages"
        Dim aRisposta As HttpResponseMessage = Await MainPostalizzazione.SendRequest(pLicenza, sURL, Nothing, "Get", pGruppoLog, Nothing, pLog)

        If aRisposta Is Nothing OrElse aRisposta.Content Is Nothing Then
            MainPostalizzazione.MD_ScriviRispostaInLog(pGruppoLog, "?????", aRisposta, Nothing, Nothing, pLog)
        Else
            Dim sRisposta As String = Await aRisposta.Content.ReadAsStringAsync()
        End If

    End Function

    ''' <summary>
    ''' Sends an authenticated call to the MD API and returns the last response, which may carry an
    ''' error status that the caller must check. A licence without a token logs in first: a refresh,
    ''' then a full login if the refresh answers 401. Statuses other than success and 401 add one
    ''' 'codice errore' line to pLog when a list is given; pInvio does not receive these lines.
    ''' </summary>
    Public Async Function SendRequest(pLicenza As CMultidialogo_Licenza, url As String, json As String, method As String, pGruppoLog As String, Optional pInvio As CMD_Invio = Nothing, Optional pLog As List(Of CMessaggio) = Nothing) As Task(Of HttpResponseMessage)

        Dim aMessaggio As CMessaggio
        Dim bUscita As Boolean = False
        Dim bRiautenticato As Boolean = False

        ' The result of MD_Login is not checked here; a call that still fails is handled by the
        ' loop below.
        If pLicenza.Token = "" Then
            If (Await pLicenza.MD_LoginRefresh(pGruppoLog, pInvio, pLog)).StatusCode = HttpStatusCode.Unauthorized Then
                Await pLicenza.MD_Login(pGruppoLog, pInvio, pLog)
            End If
        End If

        ' The timeout comes from pInvio's API_TimeoutInvio. Without pInvio it is 0, which
        ' ExecuteCall treats as no limit.
        Dim iTimeout As Integer = 0
        If pInvio IsNot Nothing Then
            iTimeout = pInvio.API_TimeoutInvio
        End If

        Dim aRisposta As HttpResponseMessage

        ' Every status except 401 ends the loop after a single call. On the first 401 the call is
        ' repeated once after a refresh, or after a full login if the refresh is also refused. The
        ' loop stops on a second 401, or early when MD_Login returns False.
        Do
            ' Every pass sends through ExecuteCall, which builds a fresh request, so a token
            ' obtained during re-authentication can be used on the next pass.
            aRisposta = Await ExecuteCall(pLicenza, url, json, method, iTimeout)

            ' Any 2xx status ends the loop and returns the response.
            If aRisposta.IsSuccessStatusCode Then
                bUscita = True

            ElseIf aRisposta.StatusCode = HttpStatusCode.InternalServerError Then
                If pLog IsNot Nothing Then
                    aMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "codice errore:" & CInt(aRisposta.StatusCode) & " - Server error", pGruppoLog, "", False)
                    pLog.Add(aMessaggio)
                End If
                bUscita = True

            ElseIf aRisposta.StatusCode = HttpStatusCode.NotFound Then
                If pLog IsNot Nothing Then
                    aMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "codice errore:" & CInt(aRisposta.StatusCode) & " - NotFound Error", pGruppoLog, "", False)
                    pLog.Add(aMessaggio)
                End If
                bUscita = True

            ElseIf aRisposta.StatusCode = HttpStatusCode.Forbidden Then
                If pLog IsNot Nothing Then
                    aMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "codice errore:" & CInt(aRisposta.StatusCode) & " - Forbidden error", pGruppoLog, "", False)
                    pLog.Add(aMessaggio)
                End If
                bUscita = True

            ElseIf aRisposta.StatusCode = HttpStatusCode.BadRequest Then
                If pLog IsNot Nothing Then
                    aMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "codice errore:" & CInt(aRisposta.StatusCode) & " - Bad request error", pGruppoLog, "", False)
                    pLog.Add(aMessaggio)
                End If
                bUscita = True

            ElseIf aRisposta.StatusCode = HttpStatusCode.Unauthorized Then
                ' A second 401, after re-authentication, ends the loop and returns that 401
                ' response.
                If bRiautenticato Then
                    bUscita = True
                Else
                    bRiautenticato = True
                    ' A refresh is tried first, and only a 401 from it triggers a full login; a
                    ' False from MD_Login ends the loop. Otherwise the loop sends the call again.
                    If (Await pLicenza.MD_LoginRefresh(pGruppoLog, pInvio, pLog)).StatusCode = HttpStatusCode.Unauthorized Then
                        If Not Await pLicenza.MD_Login(pGruppoLog, pInvio, pLog) Then
                            bUscita = True
                        End If
                    End If
                End If

            ElseIf aRisposta.StatusCode = HttpStatusCode.Conflict Then
                If pLog IsNot Nothing Then
                    aMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "codice errore:" & CInt(aRisposta.StatusCode) & " - Conflict", pGruppoLog, "", False)
                    pLog.Add(aMessaggio)
                End If
                bUscita = True

            Else
                If pLog IsNot Nothing Then
                    aMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "codice errore:" & CInt(aRisposta.StatusCode) & " - " & aRisposta.ReasonPhrase, pGruppoLog, "", False)
                    pLog.Add(aMessaggio)
                End If
                bUscita = True
            End If

        Loop Until bUscita

        Return aRisposta

    End Function

End Class
