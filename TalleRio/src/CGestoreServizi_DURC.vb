' Fetches DURC certificates for a list of supplier tax codes and files each returned PDF as an
' attachment on the matching supplier records. DownloadTMAX drives the flow. It empties a download
' folder and builds one request listing every tax code. It sends that request either through the
' launcher or as a direct HTTP POST, built by BuildRequestTMAX against the URL that
' GetURL_BaseTMAX chooses, then walks each requester's result code. Codes that carry a file have
' the PDF written to disk and passed to AllegaDocumento, which adds the attachment, moves the
' stored expiry forward and persists the supplier. Every step reports into the shared
' MainGestoreServizi.LOG, which gets a summary entry at its top and is shown in a message form.
Imports System.Net
Imports Newtonsoft.Json

Public Class CGestoreServizi_DURC
    Inherits CGestoreServizi_Principale_Condominiale

    ''' <summary>
    ''' Holds one parsed record from a pipe-separated result line, as filled by
    ''' ImportaDettaglioDownloadDURC.
    ''' </summary>
    Private Class CGestoreServizi_DURC_Dettaglio_Download
        Public CodiceRisultato As GS_CodiceRisultatoDURC
        Public MessaggioRisultato As String
        Public CF_Fornitore, NomeFile As String
        Public DataScadenza As Date
    End Class

    ''' <summary>
    ''' Parses a line only when it begins with "02"; any other line yields Nothing. Fields are split
    ''' on "|" and field 0 is the record tag. So "02|CF|code|message|expiry|file" fills the tax code
    ''' from field 1, the result code from 2, the message from 3, the expiry from 4 and the file
    ''' name from 5. A matching line with fewer than six fields raises an index exception, and field
    ''' 2 must convert to the enum.
    ''' </summary>
    Private Function ImportaDettaglioDownloadDURC(ByVal pRiga As String) As CGestoreServizi_DURC_Dettaglio_Download
        Dim oRis As CGestoreServizi_DURC_Dettaglio_Download = Nothing


        ' ToLower does not change the digits, so this is a plain prefix match.
        If pRiga.ToLower.StartsWith("02") Then
            oRis = New CGestoreServizi_DURC_Dettaglio_Download

            Dim items() As String = pRiga.Split("|")
            oRis.CodiceRisultato = CType(items(2), GS_CodiceRisultatoDURC)
            oRis.MessaggioRisultato = items(3)
            oRis.CF_Fornitore = items(1)
            oRis.NomeFile = items(5)
            oRis.DataScadenza = CSV_LeggiCampoData(items(4), Nothing)
        End If

        Return oRis
    End Function

    ''' <summary>
    ''' Downloads use the base URL itself, while login and request submission append their own paths
    ''' to the same base.
    ''' </summary>
    Public Function GetURL_DownloadTMAX() As String
        Return GetURL_BaseTMAX()
    End Function

    ''' <summary>
    ''' Returning True makes GetURL_BaseTMAX take the host from the version configuration; the
    ''' fixed-host branch runs only when this returns False.
    ''' </summary>
    Public Function GetUsaNuovoEndPoint() As Boolean
        ' attivo il nuovo endpoint a gennaio 2025
        Return True
    End Function

    Public Function GetURL_BaseTMAX() As String
        Dim oRis As String
        ' The test-server flag takes precedence over both production choices.
        If MainGestoreServizi.ServerTest Then
            oRis = "http://192.168.0.76:3000/durc"
        Else
            If GetUsaNuovoEndPoint() Then
                ' Only the host comes from configuration and the scheme is prefixed here, so the
                ' configured value must not include it.
                oRis = "https://" + gConfigurazioneVersione.File.URL_Durc
            Else
                oRis = "https://durcapi.example/durc"
            End If
        End If

        Return oRis
    End Function

    Public Function GetURL_LoginTMAX() As String
        Return GetURL_BaseTMAX() & "/login"
    End Function

    Public Function GetURL_InviaRichiestaTMAX() As String
        Return GetURL_BaseTMAX() & "/geco/richiesta"
    End Function

    ''' <summary>
    ''' Builds a form-style login body from the studio's client code and online check code,
    ''' concatenated as they are with no encoding of reserved characters.
    ''' </summary>
    Public Function CreaStringaLoginTMAX() As String
        Return "login_utente=" & MainInstaller.AnagraficaStudio.CodiceCliente & "&password_utente=" & MainInstaller.AnagraficaStudio.CodiceControlloOnline
    End Function

    ''' <summary>
    ''' Returns a login object whose token is empty whatever the arguments, so any request built
    ''' with it carries no Authorization header.
    ''' </summary>
    Public Function DoLoginTMAX(ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String) As CDURC_JSON_Login
        Return New CDURC_JSON_Login With {
            .token = ""
        }
    End Function

    ''' <summary>
    ''' Builds, but does not send, a request for the given method name and URL. A JSON body is
    ''' attached only when pJson is non-empty, encoded as UTF-8 with content type application/json;
    ''' an empty string gives a bodyless request. Client-identification headers are always added,
    ''' and a bearer Authorization header only for a non-empty token. The caller owns the returned
    ''' message.
    ''' </summary>
    Private Function BuildRequestTMAX(url As String, token As String, ByRef pJson As String, method As String) As Http.HttpRequestMessage
        Dim content As Http.StringContent = Nothing

        If pJson <> "" Then
            content = New Http.StringContent(pJson, System.Text.Encoding.UTF8, "application/json")
        End If

        ' Declared As Object, so the header and content calls below are late-bound.
        Dim oRis As Object = New Http.HttpRequestMessage(New Http.HttpMethod(method), New Uri(url))

        oRis.Headers.Add("X-api-client-name", "geco")
        ' Sends the running executable's version next to the fixed client name.
        oRis.Headers.Add("X-api-client-version", MainInstaller().ParametriDiVersione.VersioneEseguibile)
        oRis.Headers.Add("X-api-key", "YOUR_API_KEY")

        If Not String.IsNullOrEmpty(token) Then
            oRis.Headers.Add("Authorization", "Bearer " & token)
        End If

        If content IsNot Nothing Then oRis.Content = content

        Return oRis
    End Function

    ''' <summary>
    ''' Maps a result code to a 16-pixel list icon. Valid or fulfilled shows OK, in progress shows
    ''' waiting, and never requested shows the red warning. Cancelled, missing-file and
    ''' not-fulfillable codes all share the error icon.
    ''' </summary>
    Public Function GetIconaDownloadDURC(ByVal pCodiceErrore As GS_CodiceRisultatoDURC) As Image
        Dim oRis As Image

        Select Case pCodiceErrore
            Case GS_CodiceRisultatoDURC.Valido, GS_CodiceRisultatoDURC.Evaso
                oRis = My.Resources.Lvw_Ok16
            Case GS_CodiceRisultatoDURC.RichiestaInLavorazione
                oRis = My.Resources.Lvw_Attesa16
            Case GS_CodiceRisultatoDURC.RichiestaAnnullata
                oRis = My.Resources.Lvw_Errore16
            Case GS_CodiceRisultatoDURC.MaiRichiesto
                oRis = My.Resources.Lvw_WarningRed16
            Case GS_CodiceRisultatoDURC.FileMancante_Database, GS_CodiceRisultatoDURC.FileMancante_Fisicamente
                oRis = My.Resources.Lvw_Errore16
            Case GS_CodiceRisultatoDURC.NonEvadibile
                oRis = My.Resources.Lvw_Errore16
            ' Any other code, including a server code cast into the enum that matches no listed
            ' member, breaks into the debugger while debugging and otherwise falls back to the
            ' plain warning icon.
            Case Else
                If MainController.IsDebugging Then Stop
                oRis = My.Resources.Lvw_Warning16
        End Select

        Return oRis
    End Function

    ''' <summary>
    ''' Attaches a downloaded DURC file to every supplier record found for the tax code and persists
    ''' each one. Returns True when at least one supplier saved successfully, or when no supplier
    ''' matches (after logging a warning). It returns False only when suppliers exist and every save
    ''' failed.
    ''' </summary>
    Public Function AllegaDocumento(ByVal pCF_Fornitore As String, ByVal pDataScadenza As Date, ByVal pPercorsoFile As String, ByVal pGruppoLog As String) As Boolean
        Dim oRis As Boolean = False
        Dim oFornitore As CAnagrafica
        Dim oDebiti As CPerCollection

        Dim oTipoAllegato As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiAllegato").TrovaIlPrimoDalValoreDelCampo("Valore", "DURC", False, "", False, "")
        Dim oTesto As String
        Dim oMessaggioAllegati As CMessaggio

        oDebiti = DURC_GetFornitori(pCF_Fornitore)
        If oDebiti.Count > 0 Then
            For Each oFornitore In oDebiti
                ' gestione allegati 
                Dim NomeNuovoDurc As String = "DURC_" & pCF_Fornitore & "_" & FormattaData(pDataScadenza, eTipoFormatoData.eFTD_CortaNoSimboli)
                Dim Trovato As Boolean = False

                ' Scans only attachments of the DURC type; the loop keeps going after a match, but
                ' one hit is enough to skip adding.
                For Each oAllegato As CAllegato In oFornitore.Allegati.TrovaDalValoreDelCampo("id_tipo", oTipoAllegato.Id, "", False)
                    If oAllegato.IdEsterno = NomeNuovoDurc Then
                        Trovato = True
                    End If
                Next

                ' il file non è ancora  presente in archivio
                If Not Trovato Then
                    Dim oAllegato As CAllegato = oFornitore.Allegati.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                    oAllegato.LinkTipo = oTipoAllegato
                    oAllegato.IdEsterno = NomeNuovoDurc
                    oAllegato.Percorso = pPercorsoFile
                    oAllegato.Descrizione = "DURC - scadenza " & FormattaData(pDataScadenza, eTipoFormatoData.eTFD_Italiano)
                    oAllegato.DataFineValidità = pDataScadenza

                    ' SysUtils is assigned another value and then set back, so its content ends as
                    ' it was before.
                    oTesto = oFornitore.SysUtils
                    oFornitore.SysUtils = "fipgfi434"
                    oFornitore.SysUtils = oTesto
                End If

                ' The stored expiry only moves forward. An older certificate can still be attached
                ' but never lowers DataScadenzaDURC, and only a later date flags the certificates
                ' for checking.
                If oFornitore.DataScadenzaDURC < pDataScadenza Then
                    oFornitore.VerificaCertificati = True
                    oFornitore.DataScadenzaDURC = pDataScadenza
                End If


                oTesto = pCF_Fornitore & " - " & oFornitore.RagioneSociale
                ' The supplier's persistence state sets the wording. Any change made above (a new
                ' attachment or a later expiry) reports an update, while an untouched record
                ' reports a repeat download. This message is logged before the save, so a failed
                ' save adds an error entry after it.
                If oFornitore.State <> PerState.psNoModificato Then
                    oTesto &= ": DURC aggiornato con successo"
                    oMessaggioAllegati = New CMessaggio(My.Resources.Lvw_Ok16, oTesto, pGruppoLog, "", False)
                Else
                    oTesto &= ": DURC già scaricato in precedenza"
                    oMessaggioAllegati = New CMessaggio(My.Resources.Lvw_Info16, oTesto, pGruppoLog, "", False)
                End If
                oMessaggioAllegati.Oggetto = oFornitore
                ' LOG_TrovaElemento stops an identical message from being logged twice when
                ' several calls report the same thing.
                If LOG_TrovaElemento(MainGestoreServizi.LOG, oMessaggioAllegati) Is Nothing Then
                    MainGestoreServizi.LOG.Add(oMessaggioAllegati)
                End If

                ' Only OK counts as success. Any other result logs an error naming the supplier
                ' and leaves oRis as earlier suppliers set it.
                Select Case oFornitore.Persisti(True, True, False, Nothing, False, True, True)
                    Case CCQueryResult.OK
                        ' procedo con il messaggio successivo
                        oRis = True
                    Case Else
                        oMessaggioAllegati = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nell'aggiornamento dei dati di " & oFornitore.RagioneSociale & " - " & oFornitore.GetCF_IVA_PerFiscali, pGruppoLog, "", False)
                        If LOG_TrovaElemento(MainGestoreServizi.LOG, oMessaggioAllegati) Is Nothing Then
                            MainGestoreServizi.LOG.Add(oMessaggioAllegati)
                        End If

                End Select
            Next
        Else
            ' Having no supplier for the code is logged as a warning, not a failure, so the method
            ' returns True and the caller flags no anomaly.
            oMessaggioAllegati = New CMessaggio(My.Resources.Lvw_Warning16, "In archivio non è presente un fornitore con C.F. " & pCF_Fornitore.ToUpper, pGruppoLog, "", False)
            If LOG_TrovaElemento(MainGestoreServizi.LOG, oMessaggioAllegati) Is Nothing Then
                MainGestoreServizi.LOG.Add(oMessaggioAllegati)
            End If

            oRis = True
        End If

        Return oRis
    End Function

    ''' <summary>
    ''' Runs a whole download for the requests in pListaCF. It returns False when the folder could
    ''' not be prepared, the server gave no usable reply or the call threw; per-supplier anomalies
    ''' still return True. Suppliers whose result asks to contact them are appended to
    ''' pListaFornitoriDaAvvisare, and pServizio supplies the login step.
    ''' </summary>
    Public Async Function DownloadTMAX(ByVal pServizio As CGestoreServizi_DURC, ByVal pListaCF As CPerCollection, pListaFornitoriDaAvvisare As CPerCollection) As Task(Of Boolean)
        Dim oMessaggio As CMessaggio = Nothing
        Dim oMessaggioInvio As CMessaggio = Nothing
        ' Starts as True, so a missing or uncleanable download folder, which skips the whole body,
        ' counts as an error.
        Dim bErrore As Boolean = True
        Dim bAnomalie As Boolean = False
        Dim sURL As String = GetURL_DownloadTMAX()
        Dim sGruppoLog As String = "Download DURC"
        Dim sCartella As String = GetCartella(sGruppoLog, "Download")
        Dim sTesto As String = ""
        Dim oFrmAttesa As frmAttesa = Nothing

        ' The folder is emptied first so it holds only this run's PDFs; if that fails nothing is
        ' sent.
        If sCartella <> "" AndAlso FILE_PulisciCartella(sCartella, FileIO.SearchOption.SearchTopLevelOnly, MainGestoreServizi.LOG, sGruppoLog) Then
            bErrore = False
            Dim oRisposta As MessaggiTrayGeco.ClassiDati.CRispostaDurcAPI = Nothing

            Dim oRichiesta As New CDURC_JSON_Richiesta
            oRichiesta.cod_cliente = MainInstaller.AnagraficaStudio.CodiceCliente
            oRichiesta.password = MainInstaller.AnagraficaStudio.CodiceControlloOnline
            oRichiesta.cod_fiscale = New List(Of String)
            ' The application identifier is the configured version name in lower case.
            oRichiesta.applicativo = gConfigurazioneVersione.File.Versione.ToString.ToLower

            For Each oRichiestaCF As CDURC_Richiesta In pListaCF
                oRichiesta.cod_fiscale.Add(oRichiestaCF.CF)
            Next

            oFrmAttesa = New frmAttesa
            oFrmAttesa.Mostra("Operazione in corso...", "DOWNLOAD DURC")

            oMessaggioInvio = New CMessaggio(Nothing, "Invio richiesta al server", sGruppoLog, "", False)
            MainGestoreServizi.LOG.Add(oMessaggioInvio)

            ' When the launcher is connected the request goes through it instead of HTTP, and
            ' Task.Run(...).Result blocks this method until the launcher answers. If the outcome
            ' is not OK, oRisposta stays Nothing and the later check reports a malformed reply.
            If gLauncherConnesso Then
                Dim oEsito As TMaxCommon.CEsitoOperazione(Of MessaggiTrayGeco.CMessaggioRispostaDurc) = Task.Run(Async Function() Await Launcher_DURC_Download(oRichiesta.applicativo, oRichiesta.cod_fiscale)).Result

                Launcher_MostraEsitoGlobale_Old(oEsito, sGruppoLog, MainGestoreServizi.LOG, sGruppoLog, True)

                If oEsito.IsOk Then
                    oRisposta = oEsito.GetdatoAggiuntivoTipizzato.RispostaDurc
                End If
            Else
                Dim oLogin As CDURC_JSON_Login = pServizio.DoLoginTMAX(MainGestoreServizi.LOG, "DOWNLOAD DURC - Verifica dati licenza")

                If oLogin IsNot Nothing Then
                    Dim oClient As Object = New Http.HttpClient
                    oClient.DefaultRequestHeaders.Accept.Add(New Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
                    ' The timeout, in seconds, comes from the DURC program parameter.
                    oClient.Timeout = TimeSpan.FromSeconds(GetParametroProgramma("DURC", "Timeout", True, "", "").ValoreNumerico)

                    Dim oResponse As Http.HttpResponseMessage = Nothing
                    Try
                        Dim sJson As String = JsonConvert.SerializeObject(oRichiesta)
                        ' Posts to the download URL with the login token; with an empty token
                        ' BuildRequestTMAX leaves out the Authorization header.
                        oResponse = Await oClient.SendAsync(BuildRequestTMAX(sURL, oLogin.token, sJson, "post"))

                        If oResponse Is Nothing OrElse oResponse.Content Is Nothing Then
                            oMessaggioInvio.Icona = My.Resources.Lvw_Errore16
                            oMessaggio = New CMessaggio(Nothing, " - nessuna risposta dal server, operazione annullata", sGruppoLog, "", False)
                            MainGestoreServizi.LOG.Add(oMessaggio)
                            bErrore = True
                        Else
                            Dim sRisposta As String = Await oResponse.Content.ReadAsStringAsync()

                            ' Only status 400 is treated as a refusal, with its status and body
                            ' logged. Every other status, error statuses included, is handed to
                            ' the JSON deserializer.
                            If oResponse.StatusCode = HttpStatusCode.BadRequest Then
                                oMessaggioInvio.Icona = My.Resources.Lvw_Errore16
                                oMessaggio = New CMessaggio(Nothing, " - " & Txt_ConcatenaStringa(oResponse.StatusCode.ToString, oResponse.ReasonPhrase, " - ", False), sGruppoLog, "", False)
                                MainGestoreServizi.LOG.Add(oMessaggio)
                                oMessaggio = New CMessaggio(Nothing, " - " & sRisposta, sGruppoLog, "", False)
                                MainGestoreServizi.LOG.Add(oMessaggio)
                                bErrore = True
                            Else
                                oRisposta = CType(JsonConvert.DeserializeObject(sRisposta, GetType(MessaggiTrayGeco.ClassiDati.CRispostaDurcAPI)), MessaggiTrayGeco.ClassiDati.CRispostaDurcAPI)
                            End If
                        End If
                    Catch ex As Exception
                        oMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, sGruppoLog, "", False)
                        MainGestoreServizi.LOG.Add(oMessaggio)
                        ' An HttpClient timeout surfaces as a cancelled task with this localized
                        ' message, so it earns an extra timeout hint in the log.
                        If ex.Message.ToLower = "Un'attività è stata annullata.".ToLower Then
                            oMessaggio = New CMessaggio(Nothing, "Possibile timeout della richiesta...", sGruppoLog, "", False)
                            MainGestoreServizi.LOG.Add(oMessaggio)
                        End If
                        bErrore = True
                    Finally
                        ' The response and the client are both disposed whether the exchange
                        ' succeeded or threw.
                        If oResponse IsNot Nothing Then oResponse.Dispose()
                        oClient.Dispose()
                    End Try
                End If
            End If

            If Not bErrore Then
                ' A Nothing reply here also covers a failed launcher call, since that path never
                ' sets bErrore.
                If oRisposta Is Nothing Then
                    oMessaggioInvio.Icona = My.Resources.Lvw_Errore16
                    oMessaggio = New CMessaggio(Nothing, " - il formato della risposta non è corretto, operazione annullata", sGruppoLog, "", False)
                    MainGestoreServizi.LOG.Add(oMessaggio)
                    bErrore = True
                Else
                    oMessaggioInvio.Icona = My.Resources.Lvw_Ok16

                    ' Each requester is handled by its numeric result code. Code 20 and
                    ' unrecognised codes set bAnomalie, while pending or never-requested codes (1,
                    ' 10, 0) only add an informational entry.
                    For Each oRichiedente As MessaggiTrayGeco.ClassiDati.CRichiedentiDurcApi In oRisposta.richiedenti
                        sTesto = "C.F. " & oRichiedente.cf

                        Select Case oRichiedente.richiesta.esito
                            Case 1
                                oMessaggio = New CMessaggio(GetIconaDownloadDURC(GS_CodiceRisultatoDURC.RichiestaNuova), sTesto & ": la richiesta è stata accetta ma non ancora elaborata", sGruppoLog, "", False)
                                MainGestoreServizi.LOG.Add(oMessaggio)
                            Case 20
                                oMessaggio = New CMessaggio(GetIconaDownloadDURC(GS_CodiceRisultatoDURC.RichiestaAnnullata), sTesto & ": DURC non disponibile", sGruppoLog, "", False)
                                MainGestoreServizi.LOG.Add(oMessaggio)
                                bAnomalie = True
                            Case 10
                                oMessaggio = New CMessaggio(GetIconaDownloadDURC(GS_CodiceRisultatoDURC.RichiestaInLavorazione), sTesto & ": richiesta in elaborazione...", sGruppoLog, "", False)
                                MainGestoreServizi.LOG.Add(oMessaggio)
                            Case 0
                                oMessaggio = New CMessaggio(GetIconaDownloadDURC(GS_CodiceRisultatoDURC.MaiRichiesto), sTesto & ": non è ancora stata fatta richiesta per questo DURC", sGruppoLog, "", False)
                                MainGestoreServizi.LOG.Add(oMessaggio)
                            ' The server code is cast straight to the enum, so the icon is
                            ' whichever member has that numeric value.
                            Case 50, 60
                                oMessaggio = New CMessaggio(GetIconaDownloadDURC(CType(oRichiedente.richiesta.esito, GS_CodiceRisultatoDURC)), sTesto & " cod. risposta " & oRichiedente.richiesta.esito.ToString & ": file PDF non disponibile su server", sGruppoLog, "", False)
                                MainGestoreServizi.LOG.Add(oMessaggio)
                            Case 70
                                oMessaggio = New CMessaggio(GetIconaDownloadDURC(CType(oRichiedente.richiesta.esito, GS_CodiceRisultatoDURC)), sTesto & ": DURC non presente, contattare il fornitore", sGruppoLog, "", False)
                                MainGestoreServizi.LOG.Add(oMessaggio)

                                ' A tax code is queued for notice only once, and the entry added
                                ' is the matching request taken from pListaCF.
                                Dim sCF As String = oRichiedente.cf.ToUpper
                                If DURC_TrovaRichiesta(pListaFornitoriDaAvvisare, sCF) Is Nothing Then
                                    pListaFornitoriDaAvvisare.Add(DURC_TrovaRichiesta(pListaCF, sCF))
                                End If
                            ' These codes may carry a file. Code 30 still attaches it but adds a
                            ' note that the certificate has expired.
                            Case 30, 40, 99
                                If oRichiedente.richiesta.durc IsNot Nothing Then
                                    Dim sNomeFile As String = oRichiedente.richiesta.durc.nome_file
                                    ' Any path in the server's name is dropped and the extension
                                    ' forced to .pdf, so "a/b/x.tmp" is saved as x.pdf in the
                                    ' download folder. An existing file with that name is
                                    ' overwritten, because append is False.
                                    sNomeFile = FILE_GetNomeSenzaEstensione(System.IO.Path.GetFileName(sNomeFile), False) & ".pdf"
                                    Dim sPercorsoFile As String = sCartella & "\" & sNomeFile
                                    Dim oBytes() As Byte = Convert.FromBase64String(oRichiedente.richiesta.durc.file)
                                    My.Computer.FileSystem.WriteAllBytes(sPercorsoFile, oBytes, False)

                                    ' The expiry string is parsed, reformatted in Italian style
                                    ' and parsed again before being passed on. A False result,
                                    ' meaning every save failed, marks an anomaly and skips the
                                    ' expiry note.
                                    If Not AllegaDocumento(oRichiedente.cf, CDate(FormattaData(CDate(oRichiedente.richiesta.durc.data_scadenza), eTipoFormatoData.eTFD_Italiano)), sPercorsoFile, sGruppoLog) Then
                                        bAnomalie = True
                                    ElseIf oRichiedente.richiesta.esito = 30 Then
                                        oMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, " - N.B. il DURC è scaduto il " & FormattaData(CDate(oRichiedente.richiesta.durc.data_scadenza), eTipoFormatoData.eTFD_Italiano), sGruppoLog, "", False)
                                        MainGestoreServizi.LOG.Add(oMessaggio)
                                    End If
                                Else
                                    ' A file-bearing code without a durc payload is reported like
                                    ' codes 50 and 60 and does not set bAnomalie.
                                    oMessaggio = New CMessaggio(GetIconaDownloadDURC(CType(oRichiedente.richiesta.esito, GS_CodiceRisultatoDURC)), sTesto & " cod. risposta " & oRichiedente.richiesta.esito.ToString & ": file PDF non disponibile su server", sGruppoLog, "", False)
                                    MainGestoreServizi.LOG.Add(oMessaggio)
                                End If
                            Case Else
                                oMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, sTesto & ": ""codice stato richiesta"" non riconosciuto (" & oRichiedente.richiesta.esito & ")", sGruppoLog, "", False)
                                If LOG_TrovaElemento(MainGestoreServizi.LOG, oMessaggio) Is Nothing Then
                                    MainGestoreServizi.LOG.Add(oMessaggio)
                                End If
                                bAnomalie = True
                        End Select
                    Next
                End If
            End If

            ' The wait form is closed only on this path, since it is opened only after the folder
            ' is ready.
            If oFrmAttesa IsNot Nothing Then
                oFrmAttesa.Close()
                oFrmAttesa = Nothing
            End If
        End If

        ' The summary is chosen from the flags, with anomalies taking precedence over errors. It
        ' is inserted at position 0 so it heads the log shown in the form.
        If MainGestoreServizi.LOG.Count > 0 Then
            If bAnomalie Then
                oMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "Sono presenti anomalie nel dowload dei DURC", "Risultato", "", False)
            ElseIf bErrore Then
                oMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Sono presenti errori nel dowload dei DURC", "Risultato", "", False)
            Else
                oMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, "Operazione completata con successo", "Risultato", "", False)
            End If
            MainGestoreServizi.LOG.Insert(0, oMessaggio)

            Dim oFrmMessaggio As New frmMessaggio
            oFrmMessaggio.Carica(CType(0, eTipoFrmMessaggio), MainGestoreServizi.LOG, "DOWNLOAD DURC", "", "Risultato operazione", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End If

        ' Anomalies on their own do not turn the return value False.
        Return Not bErrore
    End Function
End Class
