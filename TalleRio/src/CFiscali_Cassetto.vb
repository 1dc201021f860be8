Imports GecoWebScraping.Classi

Public Class CFiscali_Cassetto
    Inherits CVirtualElement

    ''' <summary>
    ''' Dettagli
    ''' </summary>
    ''' <remarks></remarks>
    Private mDettagli As CPerDetails

    ''' <summary>
    ''' Log di varie operazioni (es. download del cassetto fiscale)
    ''' </summary>
    Private mLog As List(Of CMessaggio)

    ''' <summary>
    ''' (solo in download) Diventa TRUE quando l'errore che si è riscontrato è grave, come ad esempio assenza di connessione.
    ''' </summary>
    ''' <remarks></remarks>
    Private mErroreGraveDownload As Boolean

    ''' <summary>
    ''' Costruttore
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio))
        ElencoCampi.CreaEAggiungiCampo("Testo", PerFieldType.ftString, -1, False, True, "970010")
    End Sub

    ''' <summary>
    ''' Log di varie operazioni (es. download del cassetto fiscale)
    ''' </summary>
    Public Property Log As List(Of CMessaggio)
        Get
            ' The log is created on first read, so callers never receive Nothing from the getter.
            If mLog Is Nothing Then mLog = New List(Of CMessaggio)
            Return mLog
        End Get
        Set(value As List(Of CMessaggio))
            mLog = value
        End Set
    End Property

    ''' <summary>
    ''' Elenco dei dettagli
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Dettagli() As CPerDetails
        Call ElencoDettagli.Carica(mDettagli, GetType(CFiscali_Cassetto_Dettaglio), True)
        Return mDettagli
    End Function

    ''' <summary>
    ''' (solo in download) Diventa TRUE quando l'errore che si è riscontrato è grave, come ad esempio assenza di connessione.
    ''' </summary>
    Public Property ErroreGraveDownload As Boolean
        Get
            Return mErroreGraveDownload
        End Get
        Set(value As Boolean)
            mErroreGraveDownload = value
        End Set
    End Property

    ''' <summary>
    ''' Contenuto del file (csv)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Testo As String
        Get
            Return CStr(getCampo("Testo").GetControlValueValido())
        End Get
        Set(value As String)
            getCampo("Testo").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Link al condominio
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement, CCondominio)
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Serve per caricare la collezione dei dettagli e i relativi documenti
    ''' </summary>
    ''' <param name="vSender"></param>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Call MyBase.DoLoadDetails(vSender)

        Dim xColl As CPerCollDetails = vSender

        Dim vJoins As New CPerListaJoins
        ' Detail rows are linked to this record through Id_Cassetto equal to this record's Id.
        vJoins.Add(New CPerJoin("Id_Cassetto", getCampo("Id")))

        Dim vDett As CPerCollDetails = xColl.AggiungiDettagli(0, 0, GetType(CFiscali_Cassetto_Dettaglio), vJoins, "Dettagli")
        vDett.AutoCaricamento = False
    End Sub

    ''' <summary>
    ''' Restituisce l'URL da cui scaricare il cassetto fiscale
    ''' </summary>
    ''' <param name="pTipo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetURL_Download(ByVal pTipo As eTipoCassettoFiscale) As String
        Select Case pTipo
            Case eTipoCassettoFiscale.Versamenti
                Return "https://cassettofiscale.example/agenziaentratexls.php"
            Case eTipoCassettoFiscale.Compensazioni
                Return "https://cassettofiscale.example/agenziaentratexlsc.php"
            ' An unknown type stops under the debugger and otherwise yields an empty URL.
            Case Else
                If MainController().IsDebugging Then Stop
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Restituisce la cartella in cui scaricare il cassetto fiscale
    ''' </summary>
    ''' <param name="pGruppoLog">Se non VUOTO, se c'è un errore allora crea anche una cartella temporanea nel gruppo di log per salvare i file e poterli ispezionare.</param>
    Public Function GetCartella(Optional pGruppoLog As String = "") As String
        ' The log group is passed along so that, on error, files can be kept in a folder for that
        ' group.
        Return MainGestoreServizi().GetCartella(pGruppoLog, "Fiscali\Cassetti")
    End Function


    ''' <summary>
    ''' Restituisce il servizio usato per collegarsi al cassetto (ADECAFI o CAFI).<para/>
    ''' ATTENZIONE! Prima di richiamare questa funzione deve essere settato il condominio.<para/>
    ''' Deve quindi essere richiamato così per ogni caricamento del documento:<para/>
    ''' Dim vDocFiscali_Cassetto As New CFiscali_Cassetto() "OPPURE RESTITUITO DA LA CLASSE DESCRITTORE, ES. DA LVW"<para/>
    ''' vDocFiscali_Cassetto.LinkCondominio = vLinkCondominio<para/>
    ''' Dim vServizio as CGestoreServizi_Secondario_Condominiale = vDocFiscali_Cassetto.GetServizio()
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetServizio() As CGestoreServizi_Secondario_Condominiale
        'cerca prima il servizio "ADECAFI"
        Dim vServizio As CGestoreServizi_Secondario_Condominiale
        vServizio = MainGestoreServizi.GetServizioPrincipale_Condominiale("ADECAFI", True).GetServizioCondominio(LinkCondominio, True)
        ' CAFI is used only when ADECAFI is not usable and either CAFI is usable or the archive is
        ' of the CAF type. Both lookups need LinkCondominio to be set.
        If Not vServizio.IsUsabile Then
            Dim vServizioCAFI As CGestoreServizi_Secondario_Condominiale = MainGestoreServizi.GetServizioPrincipale_Condominiale("CAFI", True).GetServizioCondominio(LinkCondominio, True)
            If vServizioCAFI.IsUsabile OrElse MainInstaller.AnagraficaStudio.IsArchivioCAF Then
                'usa "CAFI" se è usabile (o se l'archivio è di tipo "CAF")
                Return vServizioCAFI
            End If
        End If
        'altrimenti restituisce "ADECAFI" (anche se inattivo, così nei log compare che serve il servizio "ADECAFI")
        Return vServizio
    End Function

    ''' <summary>
    ''' Restituisce vero se il servizio "ADECAFI" o se non c'è fa cui dipendiamo è attivo su questa postazione e pronto per essere usato (o BOMBE).
    ''' Prima di chiamarlo bisogna aver settato l'oggetto condominio
    ''' </summary>
    ''' <param name="pInserisciInLogSeNonAttivo">Se inserire un messaggio nel log in caso non sia usabile</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsServizioUsabile(pInserisciInLogSeNonAttivo As Boolean, Optional pGruppoLog As String = "") As Boolean
        Dim vServizio As CGestoreServizi_Secondario_Condominiale = GetServizio()
        ' The check goes through the workstation rules for the service's type and condominium, not
        ' only IsUsabile.
        Dim vIsUsabile As Boolean = MainGestoreServizi().PuòUsareServizioSuQuestaPostazione(False, vServizio.LinkTipo.Valore, False, False, vServizio.LinkCondominio)

        If Not vIsUsabile Then
            If pInserisciInLogSeNonAttivo Then
                ' The log entry is written only when the caller asks for it. The return value does
                ' not depend on it.
                Log.Add(MainGestoreServizi.MostraLogStatoServizi_CreaMessaggioStato(vServizio, pGruppoLog, , True))
            End If
        End If

        Return vIsUsabile
    End Function

    ''' <summary>
    ''' Effettua il download del cassetto fiscale (versamenti + compensazioni)<para/>
    ''' ATTENZIONE! Prima di chiamare questa funzione bisogna aver settato il condominio (property "Condominio")
    ''' </summary>
    ''' <param name="pLeggiAncheCrediti">Se TRUE scarica anche i crediti (compensazioni)</param>
    ''' <param name="pGruppoLog">Gruppo di log in cui scrivere eventuali messaggi</param>
    ''' <param name="pDataInizio">Data di inizio per scaricare il cassetto fiscale (ha senso per il mod. 770)</param>
    ''' <param name="pDataFine">Data di fine per scaricare il cassetto fiscale (ha senso per il mod. 770)</param>
    ''' <param name="pCartella">Se vuoto lo salva nella cartella temporanea dell'utente, altrimenti lo salva nella cartella indicata</param>
    ''' <param name="pPercorsoFileScaricato">Se diverso da VUOTO contiene il percorso del file salvato dove sono salvati i versamenti (eventualmente uniti con le compensazioni)</param>
    ''' <returns>TRUE se è andato a buon fine</returns>
    ''' <remarks></remarks>
    Public Function Download(ByVal pLeggiAncheCrediti As Boolean, ByVal pGruppoLog As String, ByVal pDataInizio As Date, ByVal pDataFine As Date, Optional ByVal pCartella As String = "", Optional ByRef pPercorsoFileScaricato As String = "") As Boolean

        Dim vOkPerProcedere As Boolean = False
        Dim vDestinazioneVersamenti As String
        Dim vMsg As CMessaggio

        Dim vCartella As String = pCartella
        If vCartella = "" Then vCartella = GetCartella(pGruppoLog)

        Dim vTestoFile As String = ""
        ' Cleared at the start, and set only by the GecoWeb path when its download succeeds.
        pPercorsoFileScaricato = ""

        ' With no folder available nothing is attempted, no message is logged, and False is
        ' returned.
        If vCartella <> "" Then
            Try
                vOkPerProcedere = True

                Dim vDataFine As Date = pDataFine
                ' The end date is capped at today, so a fiscal-year range that ends in the future
                ' still produces a valid request.
                If vDataFine > Today.Date Then vDataFine = Today.Date 'è utile per il 770


                If FunzioniEStampeBralaTix.MainFiscali_ImpostazioniGlobali.VecchiaVersioneVerificaCassettoFiscale Then
                    'versione <= v. 2.28.1.17 (scaricava i file .csv - ora serve perché scarichiamo l'unico (adeca) che ancora utilizza questo metodo)
                    Dim vPercorsoFileDestinazione_NoCrediti As String = vCartella & "\cassetto fiscale_v_ " & LinkCondominio.CodiceFiscale & ".csv"
                    Dim vPercorsoFileDestinazione_Crediti As String = vCartella & "\cassetto fiscale_c_ " & LinkCondominio.CodiceFiscale & ".csv"

                    'prima fa la cancellazione nel caso ci fosse il file già scaricato
                    FILE_Delete(vPercorsoFileDestinazione_NoCrediti, , Log, pGruppoLog)

                    If pLeggiAncheCrediti Then
                        FILE_Delete(vPercorsoFileDestinazione_Crediti, , Log, pGruppoLog)
                    End If

                    vDestinazioneVersamenti = GetURL_Download(eTipoCassettoFiscale.Versamenti) & "?piva=" & LinkCondominio.CodiceFiscale & _
                        "&datada=" & FormattaData(pDataInizio, eTipoFormatoData.eTFD_Italiano) & _
                        "&dataa=" & FormattaData(vDataFine, eTipoFormatoData.eTFD_Italiano) & _
                        "&csvformat=1&csvheader=1&download=1"
                    ' Offsets are downloaded only after the payments succeeded. A failure in
                    ' either step leaves Testo and the details unchanged.
                    If Download(eTipoCassettoFiscale.Versamenti, vPercorsoFileDestinazione_NoCrediti, vDestinazioneVersamenti, Log, pGruppoLog) Then
                        vTestoFile = My.Computer.FileSystem.ReadAllText(vPercorsoFileDestinazione_NoCrediti)
                        If pLeggiAncheCrediti Then
                            vDestinazioneVersamenti = GetURL_Download(eTipoCassettoFiscale.Compensazioni) & "?piva=" & LinkCondominio.CodiceFiscale & _
                                "&datada=" & FormattaData(pDataInizio, eTipoFormatoData.eTFD_Italiano) & _
                                "&dataa=" & FormattaData(vDataFine, eTipoFormatoData.eTFD_Italiano) & _
                                "&csvformat=1&csvheader=1&download=1"
                            If Download(eTipoCassettoFiscale.Compensazioni, vPercorsoFileDestinazione_Crediti, vDestinazioneVersamenti, Log, pGruppoLog) Then
                                ' The offsets text is appended after the payments text with a
                                ' CRLF, so both files are parsed as one text.
                                vTestoFile = Txt_ConcatenaStringa(vTestoFile, My.Computer.FileSystem.ReadAllText(vPercorsoFileDestinazione_Crediti), vbCrLf)
                            Else
                                vOkPerProcedere = False
                            End If
                        End If
                    Else
                        vOkPerProcedere = False
                    End If
                Else
                    'versione > = v. 2.28.1.17 (scarica il file con GecoWeb)
                    Dim vServizio As CGestoreServizi_Servizio = GetServizio()

                    'scarica prima il file
                    Dim vAmministratore As CAmministratore = LinkCondominio.LinkRappresentanteFiscale

                    Dim vLogin As CGestoreGeCoWebScaping_Login = MainGestoreGeCoWebScaping.InizializzaLogin(vAmministratore, vServizio)

                    ' The login is validated only for ADECAFI. For CAFI the session is requested
                    ' with the login as it stands. An invalid login returns False before Testo is
                    ' changed.
                    If GetServizio.LinkTipo.Valore = "ADECAFI" Then
                        If Not MainGestoreGeCoWebScaping.IsLoginValida(vLogin, Log, pGruppoLog) Then
                            Return False
                        End If
                    End If


                    Dim vSessione As CGestoreGeCoWebScaping_Sessione = MainGestoreGeCoWebScaping.GetSessione(vLogin)

                    Dim vPercorsoFileDestinazione_NoCrediti As String = vCartella & "\cassetto fiscale_ " & LinkCondominio.CodiceFiscale & ".csv"

                    'prima fa la cancellazione nel caso ci fosse il file già scaricato
                    FILE_Delete(vPercorsoFileDestinazione_NoCrediti, , Log, pGruppoLog)


                    Dim vTipo As TipoFileF24Enum = TipoFileF24Enum.VersamentiCassettoFiscale
                    ' With credits requested, one SaldiEstrail file replaces the payments-only
                    ' file. This path never downloads a second file.
                    If pLeggiAncheCrediti Then vTipo = TipoFileF24Enum.SaldiEstrail

                    ' vTipo is a TipoFileF24Enum passed into an eTipoCassettoFiscale parameter and
                    ' converted back there with CType. Both enums must therefore keep the same
                    ' numeric values.
                    If Download(vTipo, vPercorsoFileDestinazione_NoCrediti, Me.LinkCondominio.CodiceFiscale, vSessione, vLogin, pDataInizio, vDataFine, Log, pGruppoLog) Then
                        vTestoFile = My.Computer.FileSystem.ReadAllText(vPercorsoFileDestinazione_NoCrediti)
                        pPercorsoFileScaricato = vPercorsoFileDestinazione_NoCrediti
                    Else
                        vOkPerProcedere = False
                    End If

                End If


                If vOkPerProcedere Then
                    ' Testo must be set before ElaboraTesto, which reads the rows from Testo
                    ' rather than from the downloaded text.
                    Me.Testo = FISCALI_FixTestoCassetto(vTestoFile)
                    ElaboraTesto()
                End If

            Catch ex As Exception
                vOkPerProcedere = False
                vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante il collegamento al cassetto fiscale", pGruppoLog)
                Log.Add(vMsg)
                vMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
                Log.Add(vMsg)
            End Try
        End If

        Return vOkPerProcedere

    End Function

    ''' <summary>
    ''' Elabora i dati letti dal cassetto fiscale, caricando nei dettagli della classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ElaboraTesto()
        'prima pulisce l'elenco
        Me.Dettagli.Clear()

        Dim vLinee() As String = Me.Testo.Split(vbLf)
        Dim vCampi() As String

        Dim vDett As CFiscali_Cassetto_Dettaglio

        'elabora il testo del cassetto fiscale
        For vNumRiga As Integer = 1 To UBound(vLinee) - 1
            vCampi = vLinee(vNumRiga).Split(";")
            ' Blank rows and repeated "selezione" header rows are skipped. This matters when two
            ' downloaded files were joined, because each keeps its own header.
            If Not (vCampi(0).Trim() = "" Or vCampi(0).Trim().ToLower.StartsWith("selezione")) Then
                vDett = Me.Dettagli.AggiungiNuovo()
                vDett.LinkCodiceTributo = MainDB().TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", vCampi(2).Trim())
                vDett.Data = CSV_LeggiCampoData(vCampi(1))
                vDett.Anno = CSV_LeggiCampoNumerico(vCampi(5))
                vDett.Mese = CSV_LeggiCampoNumerico(vCampi(4))
                vDett.ImportoVersato = CSV_LeggiCampoNumerico(vCampi(6))
                vDett.ImportoCompensato = CSV_LeggiCampoNumerico(vCampi(7))

            End If
        Next vNumRiga
    End Sub

    ''' <summary>
    ''' Restituisce "(ADECAFI" oppure "(CAFI)" a seconda del servizio che stiamo utilizzando (se P=Nothing, restituisce quello principale)
    ''' </summary>
    ''' <param name="pServizio">Se diverso da NOTHING, restituisce ADECAFI o CAFI a seconda di quale sia indicato</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPrefissoMessaggi(ByRef pServizio As CGestoreServizi_Servizio) As String
        Dim vServiz As CGestoreServizi_Servizio = pServizio
        ' The ByRef parameter is never reassigned. When it is Nothing, the service from
        ' GetServizio is used only for the prefix.
        If vServiz Is Nothing Then
            vServiz = GetServizio()
        End If
        Return "(" & vServiz.LinkTipo.DescrizioneBreve & ")"
    End Function

    ''' <summary>
    ''' Download da GECOWEB del cassetto fiscale
    ''' </summary>
    ''' <param name="pTipo">Tipo di cassetto fiscale da scaricare</param>
    ''' <param name="pFileDestinazione">File di destinazione</param>
    ''' <param name="pCF">Codice fiscale del condominio</param>
    ''' <param name="pSessione">Sessione</param>
    ''' <param name="pLogin">Login</param>
    ''' <param name="pDataInizio">Data inizio da cui scaricare il cassetto fiscale (usato nel mod. 770)</param>
    ''' <param name="pDataFine">Data fi fine da cui scaricare il cassetto fiscale (usato nel mod. 770)</param>
    ''' <param name="pLog">Eventuale log in cui scrivere messaggi</param>
    ''' <param name="pGruppoLog">Eventuale gruppo di log in cui scrivere messaggi</param>
    ''' <returns>TRUE se OK</returns>
    ''' <remarks></remarks>
    Private Function Download(ByVal pTipo As eTipoCassettoFiscale, ByVal pFileDestinazione As String, ByVal pCF As String, ByRef pSessione As CGestoreGeCoWebScaping_Sessione, ByRef pLogin As CGestoreGeCoWebScaping_Login, ByVal pDataInizio As Date, ByVal pDataFine As Date, ByVal pLog As List(Of CMessaggio), ByVal pGruppoLog As String) As Boolean
        Download = False

        Dim vMsg As CMessaggio
        Dim vTestoMsg As String

        Dim vTipo As String = Enum_GetNomeItem(GetType(eTipoCassettoFiscale), pTipo, False)
        Dim vServizio As CGestoreServizi_Servizio = GetServizio()
        Dim vPrefix As String = GetPrefissoMessaggi(vServizio)
        ' Reset on each call, so the flag describes only the latest download.
        ErroreGraveDownload = False

        Try
            Dim vTipoFile As TipoFileF24Enum = CType(pTipo, TipoFileF24Enum)

            Dim vEsito As CEsitoOperazione = pSessione.Form.OttieniFileF24Sync(pLogin.Utente, pLogin.Password, pLogin.PIN, pCF, pLogin.CodiceSegretoIntermediario, pDataInizio, pDataFine, vTipoFile, FormatoFile.XLS, New System.Threading.CancellationTokenSource, "", "", False, pLogin.ModalitàAccesso, pLogin.SuggerisciMostraBrowser, GlobParametriComuniProgramma.AbilitaDebug, 30)


            MainGestoreGeCoWebScaping.AggiornaLogConEsito_Old(vEsito, pLog, pGruppoLog, vPrefix)

            ' Success needs both a completed outcome and file content. A completed outcome with no
            ' content returns False and is not treated as a serious error.
            If vEsito.esito = EsitoOperazioneEnum.Completata Then
                If vEsito.datoAggiuntivo IsNot Nothing Then
                    ' The content arrives as Base64 and is written over any existing file at the
                    ' destination.
                    Dim vDati() As Byte = Convert.FromBase64String(vEsito.datoAggiuntivo)
                    My.Computer.FileSystem.WriteAllBytes(pFileDestinazione, vDati, False)
                    Download = True
                End If
            Else
                'se c'è una descrizione allora è un errore grave
                If vEsito.descrizione <> "" Then
                    ErroreGraveDownload = True
                End If
            End If
        Catch ex As Exception
            vTestoMsg = Txt_ConcatenaStringa(vPrefix, "Errore durante il collegamento al cassetto fiscale (" & vTipo & ")", " ")
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, vTestoMsg, pGruppoLog)
            pLog.Add(vMsg)
            vTestoMsg = Txt_ConcatenaStringa(vPrefix, ex.Message, " ")
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, vTestoMsg, pGruppoLog)
            pLog.Add(vMsg)

            ErroreGraveDownload = True
        End Try
    End Function

    ''' <summary>
    ''' Download da EFTEL del cassetto fiscale
    ''' </summary>
    ''' <param name="pTipo">Tipo di cassetto fiscale da scaricare</param>
    ''' <param name="pFileDestinazione">File di destinazione</param>
    ''' <param name="pURL">URL da cui scaricare il cassetto</param>
    ''' <returns>TRUE se OK</returns>
    ''' <remarks></remarks>
    Private Function Download(ByVal pTipo As eTipoCassettoFiscale, ByVal pFileDestinazione As String, ByVal pURL As String, ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String) As Boolean
        Download = False

        Dim vMsg As CMessaggio

        Dim vTestoFile As String = ""
        Dim vTipo As String = Enum_GetNomeItem(GetType(eTipoCassettoFiscale), pTipo, False)

        ' Reset on each call. Only an exception sets it here; warnings about the file's content
        ' leave it False.
        ErroreGraveDownload = False

        Try
            My.Computer.Network.DownloadFile(pURL, pFileDestinazione, "", "", False, MainFiscali_ImpostazioniGlobali.TimeoutConnessione, True)
            ' A missing or empty file is reported as no reply from the server.
            If FILE_EsisteNonVuoto(pFileDestinazione) Then
                vTestoFile = My.Computer.FileSystem.ReadAllText(pFileDestinazione)
                ' A valid file starts with a quoted "selezione" header. Any other content is
                ' logged as an error, and raw content is logged as its own message.
                If vTestoFile.ToLower.StartsWith("""selezione") Then
                    'OK
                    Download = True
                ElseIf vTestoFile.ToLower.StartsWith("login phase 2 failed") Then
                    vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Nessuna delega è stata conferita per l'utilizzo del cassetto fiscale (" & vTipo & ")", pGruppoLog)
                    pLog.Add(vMsg)
                Else
                    'messaggio di errore
                    vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Errore nella lettura dei dati del cassetto fiscale (" & vTipo & ")", pGruppoLog)
                    pLog.Add(vMsg)
                    vMsg = New CMessaggio(Nothing, vTestoFile, pGruppoLog)
                    pLog.Add(vMsg)
                End If
            Else
                vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Il server è stato contattato ma non ha restituito nessuna risposta (" & vTipo & ")", pGruppoLog)
                pLog.Add(vMsg)
            End If
        Catch ex As Exception
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante il collegamento al cassetto fiscale (" & vTipo & ")", pGruppoLog)
            pLog.Add(vMsg)
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
            pLog.Add(vMsg)

            ErroreGraveDownload = True
        End Try

    End Function

    ''' <summary>
    ''' Crea una collezione di movimenti INTESTAZIONE compatibili con i movimenti importati dal cassetto fiscale (figli = dettagli)
    ''' </summary>
    ''' <param name="pAnnoFiscale">Anno fiscale specifico</param>
    ''' <param name="pTestoDaImportare">Testo da importare</param>
    ''' <param name="pPrimaRigaConIntestazioni">Se TRUE inizia a leggere dalla seconda riga (potrebbe contenere delle intestazioni)</param>
    ''' <param name="pCreditoUsatoCon6782">Importo del credito per compensazioni con F24 usato con il tributo "6782"</param>
    ''' <param name="pCreditoUsatoCon1628">Importo del credito per compensazioni con F24 usato con il tributo "1628"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreaPagamentiDaCassettoFiscale(ByVal pAnnoFiscale As Integer, ByVal pTestoDaImportare As String, ByVal pPrimaRigaConIntestazioni As Boolean, Optional ByRef pCreditoUsatoCon6782 As Decimal = 0, Optional ByRef pCreditoUsatoCon1628 As Decimal = 0) As CPerCollection
        Dim vLinee() As String = pTestoDaImportare.Split(vbLf)
        Dim vCampi() As String

        Dim vColl As New CPerCollection(GetType(CRitenutePagate_Dettaglio))

        'elabora il testo del cassetto fiscale
        For vNumRiga As Integer = CInt(IIf(pPrimaRigaConIntestazioni, 1, 0)) To UBound(vLinee) - 1
            vCampi = vLinee(vNumRiga).Split(";")
            If Not (vCampi(0).Trim() = "" Or vCampi(0).Trim().ToLower.StartsWith("selezione")) Then
                Dim vTri As String = vCampi(2).Trim()  'tributo
                Dim vCodTri As CCatalogo
                ' The year field is compared with the Integer year by implicit conversion. Rows of
                ' the fiscal year give payments and 1628 offsets. Rows of the previous year give
                ' only 6782 credits, and all other years are ignored.
                Select Case vCampi(5)
                    Case pAnnoFiscale
                        'pagamenti/compensazioni 
                        vCodTri = MainDB.TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", vTri)
                        If AssignedAndSet(vCodTri) Then
                            Select Case vCodTri.Valore
                                Case "1019", "1020", "1040" 'pensionati, lavoratori dipendenti e assimilati tassati separatamente
                                    Dim vDet As CRitenutePagate_Dettaglio = vColl.AggiungiNuovo()
                                    Dim vPagam As New CRegistrazioneContabile_Pagamento
                                    vDet.LinkPagamento = vPagam
                                    ' These assignments convert the CSV strings implicitly, so a
                                    ' field that cannot be converted throws and aborts the whole
                                    ' import.
                                    vPagam.Data = vCampi(1) 'data
                                    vPagam.LinkCodiceTributo = vCodTri 'codice tributo
                                    vPagam.MeseRiferimento = vCampi(4) 'mese
                                    vPagam.AnnoRitAcc = vCampi(5) 'anno
                                    vPagam.Importo = vCampi(6) 'importo
                                Case "1628"
                                    ' Credits are added onto the ByRef values, so callers must
                                    ' pass them starting at zero. For example, two 1628 rows with
                                    ' offsets 100 and 50 add 150.
                                    pCreditoUsatoCon1628 += vCampi(7)
                            End Select
                        End If
                    Case pAnnoFiscale - 1
                        'crediti
                        If vTri = "6782" Then
                            pCreditoUsatoCon6782 += vCampi(7)
                        End If
                End Select

            End If
        Next vNumRiga

        Return vColl
    End Function

    ''' <summary>
    ''' Crea un nuovo modello 770 relativo all'anno fiscale indicato con i dati contenuti nel cassetto fiscale
    ''' </summary>
    ''' <param name="pAnnoFiscale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreaModello(ByVal pAnnoFiscale As Integer) As CFiscali_Modello_770
        Dim vCreditoUsatoCon6782 As Decimal = 0
        Dim vCreditoUsatoCon1628 As Decimal = 0
        Dim vModelloNuovo As New CFiscali_Modello_770 With {.LinkCondominio = Me.LinkCondominio, .AnnoFiscale = pAnnoFiscale, .IgnoraVerificheAggiuntive = True}
        ' True skips the first row of Testo as a heading row. The two credit totals start at zero
        ' as the accumulating function requires.
        Dim vColl As CPerCollection = CreaPagamentiDaCassettoFiscale(pAnnoFiscale, Me.Testo, True, vCreditoUsatoCon6782, vCreditoUsatoCon1628)
        Dim vTipoI As CCatalogo = MainDB.TrovaCollezioneGlobale("FiscaliTipologiaInvio").TrovaIlPrimoDalValoreDelCampo("Valore", eFiscali_TipologiaInvio.Nuova)

        vModelloNuovo.InizializzaModello(vColl, vTipoI)
        vModelloNuovo.ElaboraDati(False)
        ' The credits collected from the tax drawer are set on the model after ElaboraDati has
        ' run.
        vModelloNuovo.ImpostaCreditiCompensazioniManualmente(0, vCreditoUsatoCon6782, vCreditoUsatoCon1628)

        Return vModelloNuovo
    End Function

    Public Function VerificaCassetto(ByRef pModelloDaConfrontare As CFiscali_Modello_770, ByVal pVerificaCrediti As Boolean, ByVal pGruppoLog As String, ByVal pGravitàErroreDatiNonCorrispondenti As eFiscali_RisultatoVerificaDati) As eFiscali_RisultatoVerificaDati
        Dim vRis As eFiscali_RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Ok

        Dim vMsg As CMessaggio
        Dim vMsgIntestazione As CMessaggio

        vMsg = New CMessaggio(Nothing, " ", pGruppoLog)
        LOG_AggiungiMessaggio(Log, vMsg)

        vMsgIntestazione = New CMessaggio(Nothing, "VERIFICA CASSETTO FISCALE", pGruppoLog)
        ' The heading is added before any detail lines, so it appears first. Its text and icon are
        ' filled in at the end, once the outcome is known.
        Log.Add(vMsgIntestazione)

        ' The comparison model is always built from the stored Testo for the same fiscal year as
        ' the model being checked.
        Dim vModelloNuovo As CFiscali_Modello_770 = CreaModello(pModelloDaConfrontare.AnnoFiscale)

        'CONFRONTA POI il modello attualmente visualizzato (operativo) con quello che ho appena creato con la funzione CreaModello()
        Dim vInt1 As CFiscali_TipologiaInvio_770 = vModelloNuovo.GetTipologiaInvio
        Dim vInt2 As CFiscali_TipologiaInvio_770 = pModelloDaConfrontare.GetTipologiaInvio

        ' With no rows for the year, nothing is compared and the result stays Ok, with only an
        ' info message on the heading.
        If vModelloNuovo.DatiDaElaborare.Count > 0 Then
            If pVerificaCrediti Then

                ' Credits are compared only when the caller asks for it. Each mismatch is logged
                ' with both amounts and raises the result to the given severity.
                If vInt1.CreditoUsatoInF24_6782 <> vInt2.CreditoUsatoInF24_6782 Then
                    vMsg = New CMessaggio(FISCALI_GetIconaDaRisultatoVerifica(pGravitàErroreDatiNonCorrispondenti), "Errore verifica tributo 6782", pGruppoLog)
                    LOG_AggiungiMessaggio(Log, vMsg)
                    vMsg = New CMessaggio(Nothing, " - Tributo 6782: credito usato (da cassetto fiscale): " & FormattaValuta(vInt1.CreditoUsatoInF24_6782), pGruppoLog)
                    LOG_AggiungiMessaggio(Log, vMsg)
                    vMsg = New CMessaggio(Nothing, " - Tributo 6782: credito usato (da programma): " & FormattaValuta(vInt2.CreditoUsatoInF24_6782), pGruppoLog)
                    LOG_AggiungiMessaggio(Log, vMsg)

                    FISCALI_AggiornaRisultatoVerificaDati(vRis, pGravitàErroreDatiNonCorrispondenti)
                End If

                If vInt1.CreditoUsatoInF24_1628 <> vInt2.CreditoUsatoInF24_1628 Then
                    vMsg = New CMessaggio(FISCALI_GetIconaDaRisultatoVerifica(pGravitàErroreDatiNonCorrispondenti), "Errore verifica tributo 1628", pGruppoLog)
                    LOG_AggiungiMessaggio(Log, vMsg)
                    vMsg = New CMessaggio(Nothing, " - Tributo 1628: credito usato (da cassetto fiscale): " & FormattaValuta(vInt1.CreditoUsatoInF24_1628), pGruppoLog)
                    LOG_AggiungiMessaggio(Log, vMsg)
                    vMsg = New CMessaggio(Nothing, " - Tributo 1628: credito usato (da programma): " & FormattaValuta(vInt2.CreditoUsatoInF24_1628), pGruppoLog)
                    LOG_AggiungiMessaggio(Log, vMsg)

                    FISCALI_AggiornaRisultatoVerificaDati(vRis, pGravitàErroreDatiNonCorrispondenti)
                End If
            End If

            'aggiunge eventuali informazioni di errore di verifica dati precedente
            If vModelloNuovo.Log.Count > 0 Then
                LOG_CopiaInAltroLog(vModelloNuovo.Log, Log)
            End If

            'confrontiamo poi le ST
            Dim vTrovato As Boolean = False
            For Each vSTCassetto As CFiscali_Modello_770_ST In vModelloNuovo.LinkRecordB.LinkD.ST
                Dim vSTTrovata As CFiscali_Modello_770_ST = pModelloDaConfrontare.LinkRecordB.LinkD.TrovaSTPerCassettoFiscale(vSTCassetto)
                If vSTTrovata IsNot Nothing Then
                    ' Links the archive ST to its counterpart from the tax drawer. The next loop
                    ' uses this link to tell matched entries from unmatched ones.
                    vSTTrovata.LinkSTCassettoFiscale = vSTCassetto
                Else
                    ' vTrovato makes the section heading appear only once, before the first
                    ' unmatched entry. It is reset before the second list.
                    If Not vTrovato Then
                        vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Versamenti R.A. trovati nel cassetto fiscale ma non presenti in archivio:", pGruppoLog)
                        LOG_AggiungiMessaggio(Log, vMsg)
                        vTrovato = True
                    End If
                    vMsg = New CMessaggio(Nothing, "  - " & vSTCassetto.CreaDescrizioneBreve(False), pGruppoLog)
                    LOG_AggiungiMessaggio(Log, vMsg)

                    FISCALI_AggiornaRisultatoVerificaDati(vRis, pGravitàErroreDatiNonCorrispondenti)
                End If
            Next

            vTrovato = False
            ' This loop depends on the one above having set LinkSTCassettoFiscale on each matched
            ' archive ST. STs with no match and a non-zero ImportoVersato are reported. STs with a
            ' zero amount are never reported.
            For Each vST As CFiscali_Modello_770_ST In pModelloDaConfrontare.LinkRecordB.LinkD.ST
                If vST.LinkSTCassettoFiscale Is Nothing AndAlso vST.ImportoVersato <> 0 Then
                    If Not vTrovato Then
                        vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Versamenti R.A. presenti in archivio ma non trovati nel cassetto fiscale:", pGruppoLog)
                        LOG_AggiungiMessaggio(Log, vMsg)
                        vTrovato = True
                    End If
                    vMsg = New CMessaggio(Nothing, "  - " & vST.CreaDescrizioneBreve(False), pGruppoLog)
                    LOG_AggiungiMessaggio(Log, vMsg)

                    FISCALI_AggiornaRisultatoVerificaDati(vRis, pGravitàErroreDatiNonCorrispondenti)
                End If
            Next

            ' The heading shows ATTENZIONE with the severity icon on any mismatch, and OK
            ' otherwise.
            If vRis <> eFiscali_RisultatoVerificaDati.Ok Then
                vMsgIntestazione.Testo &= " - ATTENZIONE!"
                vMsgIntestazione.Icona = FISCALI_GetIconaDaRisultatoVerifica(pGravitàErroreDatiNonCorrispondenti)
                FISCALI_AggiornaRisultatoVerificaDati(vRis, pGravitàErroreDatiNonCorrispondenti)
            Else
                vMsgIntestazione.Testo &= " - OK"
                vMsgIntestazione.Icona = My.Resources.Ok16
            End If
        Else
            vMsgIntestazione.Testo &= " - non sono presenti movimenti per l'anno fiscale selezionato"
            vMsgIntestazione.Icona = My.Resources.Lvw_Info16
        End If

        vMsg = New CMessaggio(Nothing, " ", pGruppoLog)
        LOG_AggiungiMessaggio(Log, vMsg)

        Return vRis
    End Function

End Class
