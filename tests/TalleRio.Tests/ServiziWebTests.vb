Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports System.Windows.Forms

''' <summary>
''' The web services the program talks to (condominium website, postal dispatch, DURC, tax agency portal) against their stand-ins on
''' 127.0.0.1, each from behind its per-service licence check (the program runs in demo): a condominium with owners is
''' created here for each test.
''' </summary>
<Collection("Archivio")>
Public Class ServiziWebTests
    Implements IDisposable

    ''' <summary>
    ''' The shared archive fixture. Tests check its installation result before they touch the
    ''' database.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva
    Private ReadOnly mServer As StandIn
    Private ReadOnly mIndirizzo As String
    ''' <summary>
    ''' Port of the server's https side. It is chosen in AvviaServerConHttps and used in the DURC
    ''' URL.
    ''' </summary>
    Private ReadOnly mPortaTls As Integer
    ''' <summary>
    ''' Path of the certificate copied into the trust folder, or Nothing when a file was already
    ''' there. Dispose deletes only a file that this instance copied.
    ''' </summary>
    Private ReadOnly mCertificatoAggiunto As String
    Private ReadOnly mConfigurazionePrecedente As CConfigurazioneVersione
    Private ReadOnly mStudioPrecedente As CAnagraficaStudio
    ''' <summary>
    ''' A fresh client code for each test instance. It serves as the studio's code and also goes
    ''' into site URLs, postal URLs and user names, so data one test leaves on the server cannot
    ''' match another test's.
    ''' </summary>
    Private ReadOnly mCodiceCliente As String = "W" & Guid.NewGuid.ToString("N").Substring(0, 6)

    ''' <summary>
    ''' Runs before each test. It saves the global configuration and studio, then points the
    ''' services, DURC and site URLs at a newly started server. It installs a studio with this
    ''' instance's client code and resets the online send/receive state. Dispose undoes these steps.
    ''' </summary>
    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
        mConfigurazionePrecedente = gConfigurazioneVersione
        mStudioPrecedente = MainInstaller.AnagraficaStudio
        gConfigurazioneVersione = New CConfigurazioneVersione
        mServer = AvviaServerConHttps(mIndirizzo, mPortaTls)
        gConfigurazioneVersione.File.URL_Servizi = mIndirizzo
        ' No scheme is written here. The DURC service is reached over https on the TLS port.
        gConfigurazioneVersione.File.URL_Durc = "localhost:" & mPortaTls & "/durc"
        ' The DURC service is reached over https (the program's HttpClient): the stand-in's self-signed certificate
        ' (CN localhost/127.0.0.1) is trusted for the test as `cert-sync --user durc.crt` would, in Mono's user store,
        ' under its subject hash; it is taken away again unless it was there before.
        Dim sTrust As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".config", ".mono", "new-certs", "Trust")
        mCertificatoAggiunto = Path.Combine(sTrust, "88d0bdcb.0")
        ' An existing file is left alone and remembered as Nothing, so Dispose never removes a
        ' trust entry that was there before the test.
        If File.Exists(mCertificatoAggiunto) Then
            mCertificatoAggiunto = Nothing
        Else
            Directory.CreateDirectory(sTrust)
            File.Copy(Path.Combine(StandIn.CartellaRadice(), "stubs", "ServiziServer", "durc.crt"), mCertificatoAggiunto)
        End If
        gConfigurazioneVersione.File.URL_SitoOnlineCondominio = mIndirizzo & "/sito"
        Dim vStudio As New CAnagraficaStudio
        vStudio.CodiceCliente = mCodiceCliente
        vStudio.CodiceControlloOnline = "prova"
        MainInstaller.AnagraficaStudio = vStudio
        ' Reset after the studio is installed, so send/receive starts from this instance's client
        ' code and URLs.
        MainGecoonline.ResettaInviaRicevi()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The certificate is removed first, then the globals are restored, and the server process
        ' is stopped last.
        If mCertificatoAggiunto IsNot Nothing Then File.Delete(mCertificatoAggiunto)
        gConfigurazioneVersione = mConfigurazionePrecedente
        MainInstaller.AnagraficaStudio = mStudioPrecedente
        MainGecoonline.ResettaInviaRicevi()
        mServer.Dispose()
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the operating system pick a free loopback port. The listener stops at
    ''' once, so the returned number is free for the caller.
    ''' </summary>
    Private Shared Function PortaLibera() As Integer
        Dim vAscolto As New Sockets.TcpListener(IPAddress.Loopback, 0)
        vAscolto.Start()
        Dim iPorta As Integer = CType(vAscolto.LocalEndpoint, IPEndPoint).Port
        vAscolto.Stop()
        Return iPorta
    End Function

    ''' <summary>The services stand-in with its https side (--porta-tls), ready to answer.</summary>
    Private Shared Function AvviaServerConHttps(ByRef pIndirizzo As String, ByRef pPortaTls As Integer) As StandIn
        ' The two ports are picked separately. The loop picks the TLS port again until it differs
        ' from the http port, for example when both calls return the same number.
        Dim iPorta As Integer = PortaLibera()
        Do : pPortaTls = PortaLibera() : Loop While pPortaTls = iPorta
        pIndirizzo = "http://127.0.0.1:" & iPorta
        Dim vServer As New StandIn("ServiziServer", iPorta & " --porta-tls " & pPortaTls)
        ' Polls the server's ping page until its body starts with "00|". After each failed
        ' connection the loop waits 200 ms. If the process has exited or 20 seconds have passed,
        ' the process is disposed and a TimeoutException is thrown.
        Dim vLimite As Date = Now.AddSeconds(20)
        Do
            Try
                Using vClient As New WebClient
                    If vClient.DownloadString(pIndirizzo & "/servizi/ping.php").StartsWith("00|") Then Return vServer
                End Using
            Catch ex As WebException
                If vServer.Processo.HasExited OrElse Now > vLimite Then
                    vServer.Dispose()
                    Throw New TimeoutException("Il server dei servizi sostitutivo non risponde su " & pIndirizzo, ex)
                End If
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Closes every modal window the job opens (its summary, questions) and keeps their titles and messages, as a
    ''' user reading and closing them would; questions get pRisposta (by default they are closed unanswered).
    ''' </summary>
    Private Class ChiudiFinestre
        Implements IDisposable
        ''' <summary>
        ''' A thread-pool timer, so it keeps firing while the test thread is blocked inside a modal
        ''' window. The window work itself is posted to each form's own thread.
        ''' </summary>
        Private ReadOnly mTimer As Threading.Timer
        ''' <summary>
        ''' None means message boxes are closed without an answer. Any other value is set as their
        ''' DialogResult.
        ''' </summary>
        Private ReadOnly mRisposta As DialogResult
        ''' <summary>
        ''' Forms' threads write to this list and the test thread reads it, so every access goes
        ''' through SyncLock on the list itself.
        ''' </summary>
        Public ReadOnly Viste As New List(Of String)

        Public Sub New(Optional pRisposta As DialogResult = DialogResult.None)
            mRisposta = pRisposta
            ' The first tick comes after 200 ms, then one every 200 ms until Dispose.
            mTimer = New Threading.Timer(AddressOf Controlla, Nothing, 200, 200)
        End Sub

        Private Sub Controlla(pStato As Object)
            Dim vAperte As Form()
            ' Enumerating the open forms while a window opens or closes on another thread throws
            ' InvalidOperationException. That tick is skipped and the next one tries again.
            Try
                vAperte = Application.OpenForms.Cast(Of Form).ToArray()
            Catch ex As InvalidOperationException
                Exit Sub
            End Try
            For Each vForm As Form In vAperte
                ' Only shown modal windows that have a handle are handled, because BeginInvoke
                ' needs the handle. Non-modal windows that the test drives itself stay open.
                If Not vForm.IsHandleCreated OrElse Not vForm.Visible OrElse Not vForm.Modal Then Continue For
                Try
                vForm.BeginInvoke(New MethodInvoker(Sub()
                                                        ' The state is checked again on the form's thread.
                                                        ' The window may have closed between the post and
                                                        ' this run, or an earlier post may have handled it
                                                        ' already.
                                                        If vForm.IsDisposed OrElse Not vForm.Visible Then Exit Sub
                                                        Dim sTesto As String = vForm.Text
                                                        ' frmMessaggio shows its lines in list views, so
                                                        ' their item texts are appended after the title.
                                                        If TypeOf vForm Is frmMessaggio Then sTesto &= ": " & String.Join(" | ", TestiListe(vForm))
                                                        ' Mono's message box keeps its text in a field of its own.
                                                        Dim vCampo = vForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                                        If vCampo IsNot Nothing Then sTesto &= ": " & CStr(vCampo.GetValue(vForm))
                                                        ' A notice of the program's own (the licence's) has its text in labels.
                                                        If vCampo Is Nothing AndAlso TypeOf vForm IsNot frmMessaggio Then sTesto &= ": " & String.Join(" | ", TestiEtichette(vForm))
                                                        SyncLock Viste
                                                            Viste.Add(sTesto)
                                                        End SyncLock
                                                        ' Only a message box gets the chosen answer. Every
                                                        ' other window is closed, and so is a message box
                                                        ' when no answer was set. Closing a modal window
                                                        ' ends its ShowDialog as Cancel.
                                                        If vCampo IsNot Nothing AndAlso mRisposta <> DialogResult.None Then
                                                            vForm.DialogResult = mRisposta
                                                        Else
                                                            vForm.Close()
                                                        End If
                                                    End Sub))
                Catch ex As InvalidOperationException
                    ' The window was closed (its handle gone) between the check above and the post: nothing left to answer.
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Walks the control tree depth first and collects the item texts of every ListView, in the
        ''' order the Controls collections list them.
        ''' </summary>
        Private Shared Function TestiListe(pControllo As Control) As IEnumerable(Of String)
            Dim vTesti As New List(Of String)
            For Each vFiglio As Control In pControllo.Controls
                Dim vLista As ListView = TryCast(vFiglio, ListView)
                If vLista IsNot Nothing Then vTesti.AddRange(vLista.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                vTesti.AddRange(TestiListe(vFiglio))
            Next
            Return vTesti
        End Function

        ''' <summary>
        ''' The same depth-first walk, keeping only visible labels that have text.
        ''' </summary>
        Private Shared Function TestiEtichette(pControllo As Control) As IEnumerable(Of String)
            Dim vTesti As New List(Of String)
            For Each vFiglio As Control In pControllo.Controls
                If TypeOf vFiglio Is Label AndAlso vFiglio.Visible AndAlso vFiglio.Text <> "" Then vTesti.Add(vFiglio.Text)
                vTesti.AddRange(TestiEtichette(vFiglio))
            Next
            Return vTesti
        End Function

        ''' <summary>
        ''' A copy taken under the lock, so callers can enumerate it while the timer keeps adding.
        ''' </summary>
        Public ReadOnly Property Elenco As String()
            Get
                SyncLock Viste
                    Return Viste.ToArray
                End SyncLock
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stops further ticks. A callback already posted to a form can still run after this.
            mTimer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Joins the non-null message texts with line feeds, so a test can search the whole log, or use
    ''' it as an assertion's failure message.
    ''' </summary>
    Private Shared Function Testi(pLog As List(Of CMessaggio)) As String
        Return String.Join(vbLf, pLog.Where(Function(m) m IsNot Nothing).Select(Function(m) m.Testo))
    End Function

    ''' <summary>A condominium with a year (published on the site or not) and an owner per name, each with his quota.</summary>
    Private Function NuovoCondominio(pPubblicato As Boolean, ParamArray pProprietari() As String) As (Condominio As CCondominio, Esercizio As CEsercizio, Proprietari As List(Of CAnagrafica))
        ' Every condominium starts with this check, so a failed archive installation shows its own
        ' message instead of a database error.
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' Six hex characters make the names, the code ("W" plus the first four) and the online
        ' user names unique for each call, so repeated runs on the same archive do not collide.
        Dim sSuffisso As String = Guid.NewGuid.ToString("N").Substring(0, 6)
        Dim vCondominio As New CCondominio
        vCondominio.GestoreDb = MainDB
        vCondominio.Nome = "Condominio Web " & sSuffisso
        vCondominio.Codice = "W" & sSuffisso.Substring(0, 4)
        Assert.Equal(SqlRisultato.srOk, vCondominio.Persisti(True, False))
        ' The year is built in memory by AnagraficaTests and only linked and saved here. Its
        ' published flag decides whether the site gets this condominium.
        Dim vEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(2041)
        vEsercizio.LinkCondominio = vCondominio
        vEsercizio.SitoGeCoOnline = pPubblicato
        Assert.Equal(SqlRisultato.srOk, vEsercizio.Persisti(True, False))
        Dim vProprietari As New List(Of CAnagrafica)
        Dim vRuolo As CCatalogo = AnagraficaTests.Ruolo("PR", "Proprietario")
        For Each sNome As String In pProprietari
            Dim vPersona As New CAnagrafica
            vPersona.GestoreDb = MainDB
            vPersona.RagioneSociale = sNome & " " & sSuffisso
            ' The user name is the lower-cased name plus the suffix, and the password is "pw" plus
            ' the suffix. ModificaDalSito logs in with exactly these values.
            vPersona.UtenteOnline = sNome.ToLower & sSuffisso
            vPersona.PasswordOnline = "pw" & sSuffisso
            Assert.Equal(SqlRisultato.srOk, vPersona.Persisti(True, False))
            ' The unit is only referred to by its id here (the site gets owners, not units).
            Dim vUI As CUnitàImmobiliare = AnagraficaTests.NuovaUI(900000 + vPersona.Id, "Int. " & sNome)
            Dim vQuota As New CQuotaPersona
            vQuota.GestoreDb = MainDB
            vQuota.LinkEsercizio = vEsercizio
            vQuota.LinkUI = vUI
            vQuota.LinkAnagrafica = vPersona
            vQuota.LinkTipoRuolo = vRuolo
            ' A 100 percent quota with the owner role makes each person the sole owner of his unit
            ' in this year.
            vQuota.Percentuale = 100
            Assert.Equal(SqlRisultato.srOk, vQuota.Persisti(True, False))
            vProprietari.Add(vPersona)
        Next
        ' The owners keep the order of the names passed in, so Proprietari(0) is the first name
        ' given.
        Return (vCondominio, vEsercizio, vProprietari)
    End Function

    ''' <summary>
    ''' Wraps a single condominium in the collection type that the send/receive calls take.
    ''' </summary>
    Private Shared Function Solo(pCondominio As CCondominio) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CCondominio))
        vColl.AggiungiNuovo(pCondominio)
        Return vColl
    End Function

    ''' <summary>What an owner does on the site: logs in and sends a change of his data to the administrator.</summary>
    Private Sub ModificaDalSito(pProprietario As CAnagrafica, pCampi As String)
        ' Login is a GET with the client code and credentials in the query. The returned page must
        ' name the owner, which shows that the login matched the person sent earlier.
        Using vClient As New WebClient
            Dim sPagina As String = vClient.DownloadString(mIndirizzo & "/sito/index.php?cod=" & mCodiceCliente & "&username=" & pProprietario.UtenteOnline & "&password=" & pProprietario.PasswordOnline)
            Assert.Contains(pProprietario.RagioneSociale, sPagina)
            ' The fields are posted form-encoded, so "+" stands for a space:
            ' "Note=Citofono+guasto" arrives as "Citofono guasto".
            vClient.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            vClient.UploadString(mIndirizzo & "/sito/modifica.php?cod_cliente=" & mCodiceCliente & "&username=" & pProprietario.UtenteOnline & "&password=" & pProprietario.PasswordOnline, pCampi)
        End Using
    End Sub

#Region "Sito condominiale"

    <Fact>
    Public Sub IlCondominioVaSulSitoELaModificaDelCondominoTornaDaApprovareEApprovataSiApplica()
        ' Two owners in a published year. Proprietari(1), the second one, is the owner whose data
        ' are changed from the site.
        Dim vDati = NuovoCondominio(True, "Rossi", "Bianchi")
        ' The licence check (ONL) refuses in demo: the job is tried from behind it.
        Assert.False(MainGecoonline.VerificaServizio(Nothing, False))

        ' The condominium and its owners must be on the site before an owner can log in there. The
        ' log text serves as the failure message.
        Assert.True(MainGecoonline.InviaRicevi.Sincronizza_InviaDati(Solo(vDati.Condominio)), Testi(MainGecoonline.LOG))
        ModificaDalSito(vDati.Proprietari(1), "Note=Nuovo+telefono+333&Indirizzo_Postale=Via+Po+2")

        ' Downloads the owners' changes. The single pending change must belong to the second owner
        ' and be a Modifica.
        Assert.True(MainGecoonline.InviaRicevi.Sincronizza_ScaricaDatiModificati(True, False), Testi(MainGecoonline.LOG))
        Dim vRicevuti As CGecoonline_DatiRicevuti = MainGecoonline.InviaRicevi.DatiRicevuti
        Assert.Equal(1, vRicevuti.DaApprovare.Count)
        Dim vDato As CGecoonline_DatoRicevuto = vRicevuti.DaApprovare(0)
        Assert.Equal(vDati.Proprietari(1).Id, vDato.IdOggetto)
        Assert.Equal(eGecoonline_DatiRicevuti_Operazione.Modifica, vDato.TipoOperazione)

        ' Approves everything pending. One item is applied, and the change is written to the
        ' person's record, which the test checks by reloading it from the database.
        Assert.Equal(1, vRicevuti.ApprovaDatiRicevuti(vRicevuti.DaApprovare, True).Count)
        Dim vLetto As CAnagrafica = MainDB.CaricaOggettoDaCampoNumerico(GetType(CAnagrafica), "Id", vDati.Proprietari(1).Id, True)
        Assert.Equal("Nuovo telefono 333", vLetto.getCampo("Note").AsString)
        Assert.Equal("Via Po 2", vLetto.getCampo("Indirizzo_Postale").AsString)

        ' The site now lists it among the approved ones and no longer among those to approve.
        Assert.True(MainGecoonline.InviaRicevi.Sincronizza_ScaricaDatiModificati(True, True))
        ' These counts are read on the object fetched before the second download, so the test
        ' expects the download to refresh that same DatiRicevuti instance.
        Assert.Equal(0, vRicevuti.DaApprovare.Count)
        Assert.Equal(1, vRicevuti.GiàApprovati.Count)
    End Sub

    <Fact>
    Public Sub AlSitoVannoSoloGliEserciziPubblicatiEOgniCondominoUnaVoltaConIlSuoUtente()
        ' One published and one unpublished condominium go into the same collection, so the filter
        ' has something to drop.
        Dim vPubblicato = NuovoCondominio(True, "Verdi", "Neri")
        Dim vNonPubblicato = NuovoCondominio(False, "Gialli")
        Dim vCondomini As CPerCollection = Solo(vPubblicato.Condominio)
        vCondomini.AggiungiNuovo(vNonPubblicato.Condominio)

        ' CreaDatiDaInviare builds the JSON without contacting the site. Its "condomini" array
        ' holds one entry for each condominium that is sent.
        Dim vInviati As JArray = CType(MainGecoonline.InviaRicevi.CreaDatiDaInviare(vCondomini)("condomini"), JArray)
        Assert.Equal(1, vInviati.Count)
        Assert.Equal(vPubblicato.Condominio.Id, CInt(vInviati(0)("id")))
        Dim vAnagrafiche As JArray = CType(vInviati(0)("anagrafiche"), JArray)
        ' Ids are compared after sorting, because the order of the owners in the JSON is not what
        ' is tested.
        Assert.Equal(vPubblicato.Proprietari.Select(Function(p) p.Id).OrderBy(Function(i) i), vAnagrafiche.Select(Function(a) CInt(a("id"))).OrderBy(Function(i) i))
        Dim vVerdi As JToken = vAnagrafiche.Where(Function(a) CInt(a("id")) = vPubblicato.Proprietari(0).Id).Single()
        Assert.Equal(vPubblicato.Proprietari(0).UtenteOnline, CStr(vVerdi("utente_online")))
        ' Each owner entry carries his online user and the id of the year in which he was found.
        Assert.Equal(vPubblicato.Esercizio.Id, CInt(vVerdi("id_esercizio")))
    End Sub

    <Fact>
    Public Sub UnDatoRicevutoSiLeggeDalSuoJSONConTipoOperazioneEAllegato()
        ' One received item as the site sends it. It has ids written as strings or numbers, a
        ' known type and operation, a parent reference and the item's data object.
        Dim vJ As JObject = JObject.Parse("{""id"":""7"",""tipo"":""Download_Allegato_Generico"",""operazione"":""Inserimento"",""id_oggetto"":0," &
                                          """tipo_padre"":""Unità Immobiliare"",""id_padre"":12,""descrizione"":""Foto guasto"",""data"":""2041-03-05T10:20:00""," &
                                          """nome_file"":""guasto.jpg"",""id_allegato"":""a-99"",""dati"":{""Note"":""x""}}")
        Dim vDato As CGecoonline_DatoRicevuto = CGecoonline_InviaRicevi.CreaDatoRicevuto(vJ, False)
        ' The "tipo" value picks the subclass. This one carries the web attachment id and the file
        ' name.
        Dim vAllegato = Assert.IsType(Of CGecoonline_DatoRicevuto_AllegatoGenerico)(vDato)
        Assert.Equal("a-99", vAllegato.IdAllegatoWeb)
        Assert.Equal("guasto.jpg", vAllegato.NomeFile)
        Assert.Equal(eGecoonline_DatiRicevuti_Operazione.Inserimento, vDato.TipoOperazione)
        Assert.Equal(eGecoonline_TipoDatoParser.Unità_Immobiliare, vDato.TipoPadre)
        Assert.Equal(12, vDato.IdPadre)
        Assert.Equal(New Date(2041, 3, 5, 10, 20, 0), vDato.Data)
        ' The nested "dati" object is kept as its JSON text, not as parsed fields.
        Assert.Equal("{""Note"":""x""}", vDato.Dati)
        ' The second argument of CreaDatoRicevuto sets Approvato: False here, True below.
        Assert.False(vDato.Approvato)

        ' Unknown names fall back to "not defined".
        Dim vIgnoto As CGecoonline_DatoRicevuto = CGecoonline_InviaRicevi.CreaDatoRicevuto(JObject.Parse("{""id"":""8"",""tipo"":""Boh"",""operazione"":""Rifai""}"), True)
        Assert.Equal(eGecoonline_DatiRicevuti_Operazione.NonDefinita, vIgnoto.TipoOperazione)
        Assert.True(vIgnoto.Approvato)
    End Sub

    <Fact>
    Public Sub IlSitoIrraggiungibileORifiutanteÈRiportatoNelLogEFermaLInvio()
        ' Only the condominium is needed. The site is made unreachable before sending.
        Dim vDati = NuovoCondominio(True, "Blu")
        Dim sPortaChiusa As String
        ' A port that was free a moment ago has nothing listening on it, so the connection is
        ' refused instead of waiting for a timeout.
        Dim vAscolto As New Sockets.TcpListener(IPAddress.Loopback, 0)
        vAscolto.Start()
        sPortaChiusa = CType(vAscolto.LocalEndpoint, IPEndPoint).Port.ToString
        vAscolto.Stop()
        gConfigurazioneVersione.File.URL_SitoOnlineCondominio = "127.0.0.1:" & sPortaChiusa & "/sito"
        Assert.False(MainGecoonline.InviaRicevi.Sincronizza_InviaDati(Solo(vDati.Condominio)))
        Assert.Contains("Impossibile collegarsi al sito http://127.0.0.1:" & sPortaChiusa & "/sito", Testi(MainGecoonline.LOG))

        ' A site that answers with a refusal: its text is reported.
        MainGecoonline.LOG.Clear()
        ' An empty client code makes the site answer with its refusal text. The studio changed
        ' here is the one made in the constructor, and Dispose replaces it with the saved one.
        MainInstaller.AnagraficaStudio.CodiceCliente = ""
        gConfigurazioneVersione.File.URL_SitoOnlineCondominio = mIndirizzo & "/sito"
        Assert.False(MainGecoonline.InviaRicevi.Sincronizza_ScaricaDatiModificati(True, False))
        Assert.Contains("Il sito ha risposto: Codice cliente mancante", Testi(MainGecoonline.LOG))
    End Sub

    ''' <summary>Pumps the window messages until the condition holds (or 20 seconds pass).</summary>
    Private Shared Function AttendiCheSia(pCondizione As Func(Of Boolean)) As Boolean
        ' Checks the condition, pumps the message queue and sleeps 20 ms in turn, for up to 20
        ' seconds. The result is the condition evaluated once more after the loop, so a condition
        ' met on the last pass still counts.
        Dim vLimite As Date = Now.AddSeconds(20)
        Do Until pCondizione() OrElse Now > vLimite
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return pCondizione()
    End Function

    ''' <summary>
    ''' frmGecoonline_DatiRicevuti as SincronizzaGecoonline opens it (behind its ONL check): two owners' changes listed; one
    ''' ticked and approved (answered Yes) is applied and leaves the list, the other ignored without a reason (confirmed)
    ''' leaves it unapplied.
    ''' </summary>
    <Fact>
    Public Sub IDatiRicevutiSiVedonoNellaLoroMascheraEUnoApprovatoEUnoIgnoratoLascianoLaLista()
        ' Both owners change their notes from the site, so the window lists two items to approve.
        Dim vDati = NuovoCondominio(True, "Sala", "Neri")
        Assert.True(MainGecoonline.InviaRicevi.Sincronizza_InviaDati(Solo(vDati.Condominio)), Testi(MainGecoonline.LOG))
        ModificaDalSito(vDati.Proprietari(0), "Note=Citofono+guasto")
        ModificaDalSito(vDati.Proprietari(1), "Note=Cambio+telefono")
        Assert.True(MainGecoonline.InviaRicevi.Sincronizza_ScaricaDatiModificati(True, False), Testi(MainGecoonline.LOG))

        ' Forms already open are noted first, so the new one can be told apart even if an earlier
        ' test left one open.
        Dim vGiàAperte As List(Of frmGecoonline_DatiRicevuti) = Application.OpenForms.OfType(Of frmGecoonline_DatiRicevuti).ToList
        MainGecoonline.InviaRicevi.DatiRicevuti.RichiamaModifica()
        Dim vForm As frmGecoonline_DatiRicevuti = Application.OpenForms.OfType(Of frmGecoonline_DatiRicevuti).Except(vGiàAperte).Single
        Try
            ' The list fills after the window opens, so the test pumps messages until both rows
            ' are shown.
            Assert.True(AttendiCheSia(Function() vForm.lvwDatiDaApprovare.Items.Count = 2))
            ' A row is found by any cell that contains the owner's name. SingleOrDefault gives
            ' Nothing once the row has left the list, which is how removal is checked.
            Dim Riga = Function(pPersona As CAnagrafica) vForm.lvwDatiDaApprovare.Items.Cast(Of ListViewItem).SingleOrDefault(Function(r) r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Any(Function(c) c.Text.Contains(pPersona.RagioneSociale)))
            Assert.Equal("DA APPROVARE (2)", vForm.cmdDaApprovare.Text)
            ' The approve command stays disabled until a row is ticked.
            Assert.False(vForm.cmdApprovaDatoRicevuto.Enabled)

            ' The first owner's row ticked, then "Approva" answered Yes.
            Riga(vDati.Proprietari(0)).Checked = True
            Assert.True(vForm.cmdApprovaDatoRicevuto.Enabled)
            ' Yes answers the confirmation message box. The summary window that follows is closed,
            ' and its title ends the wait.
            Using vChiudi As New ChiudiFinestre(DialogResult.Yes)
                vForm.cmdApprovaDatoRicevuto.PerformClick()
                Assert.True(AttendiCheSia(Function() vChiudi.Elenco.Any(Function(t) t.StartsWith("RIEPILOGO DATI APPROVATI"))), String.Join(" / ", vChiudi.Elenco))
            End Using
            ' Only the approved row leaves the list, and the button's count drops from 2 to 1.
            Assert.Null(Riga(vDati.Proprietari(0)))
            Assert.NotNull(Riga(vDati.Proprietari(1)))
            Assert.Equal("DA APPROVARE (1)", vForm.cmdDaApprovare.Text)

            ' "Tutti", then "Ignora": no reason given, and confirmed.
            vForm.cmdTuttiDatiRicevutiDaApprovare.PerformClick()
            ' Yes confirms ignoring without a reason. The question's text is then checked among
            ' the windows seen.
            Using vChiudi As New ChiudiFinestre(DialogResult.Yes)
                vForm.cmdIgnoraDatoRicevuto.PerformClick()
                Assert.Contains(vChiudi.Elenco, Function(t) t.Contains("senza indicare una motivazione?"))
            End Using
            Assert.Equal(0, vForm.lvwDatiDaApprovare.Items.Count)
        Finally
            ' The window is closed even when an assertion fails, so it does not stay open for the
            ' following tests.
            vForm.Close()
        End Try
        ' Reads the note straight from the database: the approved change is there and the ignored
        ' one is not.
        Dim Note = Function(pPersona As CAnagrafica) CType(MainDB.CaricaOggettoDaCampoNumerico(GetType(CAnagrafica), "Id", pPersona.Id, True), CAnagrafica).getCampo("Note").AsString
        Assert.Equal("Citofono guasto", Note(vDati.Proprietari(0)))
        Assert.NotEqual("Cambio telefono", Note(vDati.Proprietari(1)))
        ' The site keeps the approved one only.
        Assert.True(MainGecoonline.InviaRicevi.Sincronizza_ScaricaDatiModificati(True, True))
        ' After the second download the ignored item is no longer pending, and only the approved
        ' one is counted as approved.
        Assert.Equal(0, MainGecoonline.InviaRicevi.DatiRicevuti.DaApprovare.Count)
        Assert.Equal(1, MainGecoonline.InviaRicevi.DatiRicevuti.GiàApprovati.Count)
    End Sub

#End Region

#Region "Postalizzazione"

    ''' <summary>
    ''' A letter flow of the condominium: one document for its owners, each at his postal address, on a postal licence
    ''' whose REST server is the stand-in.
    ''' </summary>
    Private Shared Function NuovoIndirizzo(pIndirizzi As CPerCollection, pCivico As String) As CIndirizzo
        ' Adds an address to the given collection with a fixed street, postcode, town and
        ' province. Only the house number varies, so recipients differ by it.
        Dim vIndirizzo As CIndirizzo = pIndirizzi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        vIndirizzo.Indirizzo = "Via Roma"
        vIndirizzo.NumeroCivico = pCivico
        vIndirizzo.CAP = "20100"
        vIndirizzo.Comune = "Milano"
        vIndirizzo.Provincia = "MI"
        Return vIndirizzo
    End Function

    ''' <summary>
    ''' Builds a postal flow in memory. It has the flow kinds, a licence pointing at the server's
    ''' "/md" API, a condominium address, one group holding a single document and one recipient for
    ''' each owner, each with his own address.
    ''' </summary>
    Private Function NuovoFlussoLettera(pDati As (Condominio As CCondominio, Esercizio As CEsercizio, Proprietari As List(Of CAnagrafica)), pFile As String) As CMultidialogo_Flusso
        ' The kinds of flow, as the program's patches create them at installation.
        CatalogoGlobale_Crea("MD_Tipo_Flusso", "POSTA", "Posta tradizionale", True, Nothing, True, False, "sendposta", "", 0, False)
        CatalogoGlobale_Crea("MD_Tipo_Flusso", "EMAIL", "Email semplice", True, Nothing, True, False, "sendemail", "", 0, False)
        CatalogoGlobale_Crea("MD_Tipo_Flusso", "SMS", "SMS", True, Nothing, True, False, "sendsms", "", 0, False)
        Dim vLicenza As New CMultidialogo_Licenza
        vLicenza.GestoreDb = MainDB
        vLicenza.LinkFornitoreServizio = MainPostalizzazione.GetCatalogoFornitoreServizioMD
        ' The licence user includes the client code, and the server files what it accepts under
        ' that user, as the check on the .json file shows.
        vLicenza.Utente = "studio" & mCodiceCliente
        vLicenza.Password = "segreta"
        vLicenza.HostAPI = mIndirizzo & "/md"
        ' The archive folder lies in the server's data folder, so files the send leaves are kept
        ' with the test data.
        vLicenza.CartellaArchivio = Path.Combine(mServer.CartellaDati, "archivio")
        ' The condominium gets house number 100, which differs from the owners' numbers 1, 2 and
        ' so on.
        NuovoIndirizzo(pDati.Condominio.Indirizzi, "100")
        Assert.Equal(SqlRisultato.srOk, pDati.Condominio.Persisti(True, True))
        Dim vFlusso As New CMultidialogo_Flusso
        vFlusso.GestoreDb = MainDB
        ' A random id from 1 to 1000000 is set by hand, because the flow itself is never saved
        ' here.
        vFlusso.SetId(Math.Abs(Guid.NewGuid.GetHashCode) Mod 1000000 + 1)
        vFlusso.LinkLicenza = vLicenza
        vFlusso.LinkEsercizio = pDati.Esercizio
        vFlusso.LinkTipoSpecifico = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Posta)
        vFlusso.DataCreazione = Today
        ' One group of Allegati objects. The document added to it is sent to every recipient of
        ' the group.
        Dim vGruppo As CMultidialogo_OggettiDestinatari = vFlusso.OggettiDestinatari.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        vGruppo.TipoOggetti = eMD_TipoOggetti.Allegati
        Dim vDocumento As CMultidialogo_Oggetto = vGruppo.Oggetti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        vDocumento.Percorso = pFile
        ' House numbers run 1, 2, and so on in the order of the owners, so two owners get "Via
        ' Roma 1" and "Via Roma 2", as the send test expects.
        Dim iCivico As Integer = 1
        For Each vProprietario As CAnagrafica In pDati.Proprietari
            Dim vIndirizzo As CIndirizzo = NuovoIndirizzo(vProprietario.Indirizzi, CStr(iCivico))
            ' Each owner is saved with his new address before that address is linked to his
            ' recipient.
            Assert.Equal(SqlRisultato.srOk, vProprietario.Persisti(True, True))
            iCivico += 1
            Dim vDestinatario As CMultidialogo_Destinatario = vGruppo.Destinatari.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            vDestinatario.LinkAnagrafica = vProprietario
            vDestinatario.LinkTipoInvio = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Posta)
            vDestinatario.LinkIndirizzo = vIndirizzo
        Next
        Return vFlusso
    End Function

    ''' <summary>
    ''' Pumps messages for up to 60 seconds while the task runs, so continuations that need this
    ''' thread can proceed. It then asserts completion and returns the result.
    ''' </summary>
    Private Shared Function Attendi(Of T)(pCompito As Task(Of T)) As T
        Dim vLimite As Date = Now.AddSeconds(60)
        Do Until pCompito.IsCompleted OrElse Now > vLimite
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(pCompito.IsCompleted, "Operazione non terminata")
        Return pCompito.Result
    End Function

    <Fact>
    Public Sub LaLetteraADueCondominiÈSpeditaConIndirizzoEDocumentoPerCiascuno()
        Dim vDati = NuovoCondominio(True, "Gallo", "Conti")
        Dim sFile As String = Path.Combine(mServer.CartellaDati, "Convocazione assemblea.pdf")
        File.WriteAllText(sFile, "%PDF-1.4 convocazione")
        Dim vFlusso As CMultidialogo_Flusso = NuovoFlussoLettera(vDati, sFile)
        Dim vInvio As New CMD_Invio
        ' Inizializza binds the sender to the flow before CreaCoda and InviaFlusso use it.
        vInvio.Inizializza(vFlusso)

        ' What is sent: the document once, and for each owner his name, address and the document he gets.
        Dim vCoda As RestMultidialogoClient.MD_Dto.MD_PostQueueDto = vInvio.CreaCoda(eMD_TipoInvio.Posta, vFlusso.GetDestinatari(Nothing, eMD_TipoInvio.Posta, eMD_TipoOggetti.NonDefinito, ""))
        ' The postal kind maps to the "letter" channel. The document appears once in the queue,
        ' and again by name in each recipient's list.
        Assert.Equal("letter", vCoda.data.attributes.channel)
        Assert.Equal({"Convocazione assemblea.pdf"}, vCoda.data.attributes.documents.Select(Function(d) d.fileName).ToArray)
        Assert.Equal(vDati.Proprietari.Select(Function(p) p.RagioneSociale).ToArray, vCoda.data.attributes.recipients.Select(Function(r) r.label).ToArray)
        ' The address line joins street and house number. Postcode and country travel in their own
        ' fields.
        Assert.Equal({"Via Roma 1", "Via Roma 2"}, vCoda.data.attributes.recipients.Select(Function(r) r.address).ToArray)
        Assert.All(vCoda.data.attributes.recipients, Sub(r)
                                                         Assert.Equal({"Convocazione assemblea.pdf"}, r.documents.ToArray)
                                                         Assert.Equal("20100", r.zip)
                                                         Assert.Equal("IT", r.country)
                                                     End Sub)

        ' Without the credit confirmed nothing leaves; with it the letter is accepted and its code kept in the flow.
        Assert.False(Attendi(vInvio.InviaFlusso()))
        vInvio.CreditoAutorizzato = True
        Using vChiudi As New ChiudiFinestre
            ' The failure message gathers the windows seen and the last API answer, to show why a
            ' send failed.
            Assert.True(Attendi(vInvio.InviaFlusso()), String.Join(" / ", vChiudi.Elenco) & vInvio.UltimaRispostaAPI)
        End Using
        Assert.NotEqual("", vFlusso.SendCodePosta)
        ' The postal send code is also copied into the flow's general send code.
        Assert.Equal(vFlusso.SendCodePosta, vFlusso.SendCode)
        ' The server keeps each accepted queue as a JSON file, named by its send code, in the
        ' licence user's folder.
        Assert.True(File.Exists(Path.Combine(mServer.CartellaDati, "md", vFlusso.LinkLicenza.Utente, vFlusso.SendCodePosta & ".json")))
    End Sub

    <Fact>
    Public Sub UnDestinatarioSenzaIndirizzoFermaLaCodaEIlServizioIrraggiungibileÈNelLog()
        Dim vDati = NuovoCondominio(True, "Riva")
        Dim sFile As String = Path.Combine(mServer.CartellaDati, "Avviso.pdf")
        File.WriteAllText(sFile, "%PDF-1.4 avviso")
        Dim vFlusso As CMultidialogo_Flusso = NuovoFlussoLettera(vDati, sFile)
        Dim vInvio As New CMD_Invio
        vInvio.Inizializza(vFlusso)
        vInvio.CreditoAutorizzato = True

        ' A port just found free with nothing listening, so the send fails at connection.
        vFlusso.LinkLicenza.HostAPI = "http://127.0.0.1:" & PortaLibera() & "/md"
        Using vChiudi As New ChiudiFinestre
            Assert.False(Attendi(vInvio.InviaFlusso()))
            ' The sending window then closes the sending, showing its log.
            vInvio.TerminaInviaFlusso(False)
            ' Leaves time for at least one 200 ms tick of ChiudiFinestre to record the sending
            ' window before its list is read.
            Threading.Thread.Sleep(600)
            Assert.Contains(vChiudi.Elenco, Function(t) t.StartsWith("INVIO FLUSSO") AndAlso t.Contains("Impossibile collegarsi a " & vFlusso.LinkLicenza.HostAPI))
        End Using
        ' A failed send leaves the send code empty.
        Assert.Equal("", vFlusso.SendCodePosta)

        ' With the first recipient's address removed, CreaCoda returns Nothing, so no queue is
        ' built for the flow.
        CType(CType(vFlusso.OggettiDestinatari(0), CMultidialogo_OggettiDestinatari).Destinatari(0), CMultidialogo_Destinatario).LinkIndirizzo = Nothing
        Assert.Null(vInvio.CreaCoda(eMD_TipoInvio.Posta, vFlusso.GetDestinatari(Nothing, eMD_TipoInvio.Posta, eMD_TipoOggetti.NonDefinito, "")))
    End Sub

#End Region

#Region "DURC"

    ''' <summary>A new company fiscal code (11 digits, the last the check digit).</summary>
    Private Shared Function NuovaPartitaIva() As String
        ' Nine digits taken from a hash and padded with leading zeros, behind a leading "1", give
        ' ten digits. The eleventh digit is a check digit.
        Dim sCifre As String = (Math.Abs(Guid.NewGuid.GetHashCode) Mod 1000000000).ToString("D9")
        sCifre = "1" & sCifre
        Dim iSomma As Integer = 0
        ' Digits at odd indexes (the second, fourth and so on) are doubled, minus 9 when above 9.
        ' The check digit brings the sum to a multiple of 10. For "1234567890" the sum is
        ' 1+4+3+8+5+3+7+7+9+0 = 47, so the check is (10 - 7) Mod 10 = 3, giving "12345678903".
        For i As Integer = 0 To 9
            Dim iCifra As Integer = AscW(sCifre(i)) - 48
            If i Mod 2 = 1 Then
                iCifra *= 2
                If iCifra > 9 Then iCifra -= 9
            End If
            iSomma += iCifra
        Next
        ' Mod binds tighter than minus, so this is 10 minus (sum Mod 10). The outer Mod turns 10
        ' into 0 when the sum already ends in 0.
        Return sCifre & ((10 - iSomma Mod 10) Mod 10).ToString
    End Function

    ''' <summary>A supplier with that fiscal code.</summary>
    Private Function NuovoFornitore(pCF As String) As CAnagrafica
        ' Saved as a supplier with the given fiscal code. The name includes the code, so log lines
        ' can be matched against it.
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim vFornitore As New CAnagrafica
        vFornitore.GestoreDb = MainDB
        vFornitore.RagioneSociale = "Impresa Edile " & pCF
        vFornitore.Fornitore = True
        vFornitore.CodiceFiscale = pCF
        Assert.Equal(SqlRisultato.srOk, vFornitore.Persisti(True, False))
        Return vFornitore
    End Function

    ''' <summary>
    ''' One DURC request for each supplier, carrying the supplier's fiscal code, in a new collection
    ''' that is not saved.
    ''' </summary>
    Private Shared Function Richieste(ParamArray pFornitori() As CAnagrafica) As CPerCollection
        Dim vRichieste As New CPerCollection(GetType(CDURC_Richiesta), Nothing, Nothing)
        For Each vFornitore As CAnagrafica In pFornitori
            Dim vRichiesta As CDURC_Richiesta = vRichieste.AggiungiNuovo()
            vRichiesta.LinkFornitore = vFornitore
            vRichiesta.CF = vFornitore.CodiceFiscale
        Next
        Return vRichieste
    End Function

    Private Shared Sub PreparaDURC()
        ' What a user sets once: the request timeout (seconds) and the attachment type of the certificates.
        Dim vTimeout As CParametroSistema = GetParametroProgramma("DURC", "Timeout")
        ' The timeout is persisted, so it also holds for every later DURC test.
        vTimeout.ValoreNumerico = 30
        vTimeout.Persisti()
        ' The attachment type that downloaded certificates are filed under. The log is cleared so
        ' each test reads only its own download.
        CatalogoGlobale_Crea("TipiAllegato", "DURC", "DURC", True, Nothing, False, False, "DURC")
        MainGestoreServizi.LOG.Clear()
    End Sub

    ''' <summary>Keeps what is posted to it until the thread that waits (pumping its windows) runs it.</summary>
    Private NotInheritable Class ContestoDiQuestoThread
        Inherits Threading.SynchronizationContext
        ''' <summary>
        ''' A concurrent queue, because continuations may be posted from pool threads while the test
        ''' thread drains it.
        ''' </summary>
        Private ReadOnly mCoda As New Collections.Concurrent.ConcurrentQueue(Of Action)

        ''' <summary>
        ''' Post only queues the call, and nothing runs until Esegui. Send is not overridden, so the
        ''' base class runs it at once on the caller's thread.
        ''' </summary>
        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            mCoda.Enqueue(Sub() d(state))
        End Sub

        ''' <summary>
        ''' Runs queued calls on the calling thread until the queue is empty, including calls posted
        ''' while it drains.
        ''' </summary>
        Public Sub Esegui()
            Dim vAzione As Action = Nothing
            While mCoda.TryDequeue(vAzione)
                vAzione()
            End While
        End Sub
    End Class

    ''' <summary>Runs the download as the menu does, on this thread, pumping its window messages until it ends.</summary>
    Private Shared Function Scarica(pRichieste As CPerCollection) As Boolean
        ' Mono's forms context posts to the thread of the first control the test process made, which an earlier test
        ' may have left, and with no context the download's continuations (closing its waiting window, showing its
        ' summary) ran on pool threads beside this one: they are posted back to this thread instead.
        Dim vContesto As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Dim vQuesto As New ContestoDiQuestoThread
        ' With AutoInstall off, creating a control on this thread does not replace the installed
        ' context with a forms context.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Threading.SynchronizationContext.SetSynchronizationContext(vQuesto)
        Dim vCompito As Task(Of Boolean)
        Try
            ' The download starts under the new context, so its awaits capture that context and
            ' come back to this thread.
            vCompito = DUCR_Scarica(pRichieste, New CPerCollection(GetType(CDURC_Richiesta), Nothing, Nothing))
            Dim vLimite As Date = Now.AddSeconds(60)
            ' Each pass pumps window messages, then runs the continuations queued so far, for up
            ' to 60 seconds.
            Do Until vCompito.IsCompleted OrElse Now > vLimite
                Application.DoEvents()
                vQuesto.Esegui()
                Threading.Thread.Sleep(20)
            Loop
        Finally
            ' The previous context and AutoInstall are restored even if starting the download
            ' throws.
            Threading.SynchronizationContext.SetSynchronizationContext(vContesto)
            WindowsFormsSynchronizationContext.AutoInstall = True
        End Try
        ' Result is read only after completion is asserted. A faulted task rethrows its exception
        ' here.
        Assert.True(vCompito.IsCompleted, "Download DURC non terminato")
        Return vCompito.Result
    End Function

    <Fact>
    Public Sub IlDURCRichiestoPerUnFornitoreÈPrimaAccettatoPoiScaricatoEAllegatoConLaScadenza()
        PreparaDURC()
        Dim vFornitore As CAnagrafica = NuovoFornitore(NuovaPartitaIva())
        ' The licence check (DURC) refuses in demo: the job is tried from behind it.
        Assert.False(MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(True, "DURC", False))

        ' Every window shown during both downloads, down to the final summary, is closed and
        ' recorded.
        Using vChiudi As New ChiudiFinestre
            ' The first request is only accepted and not yet processed, and the download still
            ' returns True.
            Assert.True(Scarica(Richieste(vFornitore)))
            Assert.Contains(vFornitore.CodiceFiscale & ": la richiesta è stata accetta ma non ancora elaborata", Testi(MainGestoreServizi.LOG))

            MainGestoreServizi.LOG.Clear()
            ' A deadline file for this code in the server's DURC data lets the next request find a
            ' certificate.
            File.WriteAllText(Path.Combine(mServer.CartellaDati, "durc", vFornitore.CodiceFiscale & ".scadenza"), "2099-04-30")
            Assert.True(Scarica(Richieste(vFornitore)))
            Assert.Contains(vFornitore.CodiceFiscale & " - " & vFornitore.RagioneSociale & ": DURC aggiornato con successo", Testi(MainGestoreServizi.LOG))
            ' Gives the timer time to record the summary window before its title is checked.
            Threading.Thread.Sleep(600)
            Assert.Contains(vChiudi.Elenco, Function(t) t.StartsWith("DOWNLOAD DURC") AndAlso t.Contains("Operazione completata con successo"))
        End Using

        Dim vLetto As CAnagrafica = MainDB.CaricaOggettoDaCampoNumerico(GetType(CAnagrafica), "Id", vFornitore.Id, True)
        ' The deadline the server returned is stored on the supplier, and it drives the state and
        ' tooltip checks.
        Assert.Equal(New Date(2099, 4, 30), vLetto.DataScadenzaDURC)
        Assert.Equal(eStatoDURC.Ok, DURC_GetStato(vLetto))
        Assert.Equal("DURC valido fino al " & FormattaData(New Date(2099, 4, 30), eTipoFormatoData.eTFD_Italiano), DURC_GetTooltip(DURC_GetStato(vLetto), vLetto.DataScadenzaDURC))
        ' The attachment is found by an external id that starts with "DURC_" and the fiscal code.
        ' Exactly one is expected, and its file must be a PDF.
        Dim vAllegato As CAllegato = vLetto.Allegati.Cast(Of CAllegato).Where(Function(a) a.IdEsterno.StartsWith("DURC_" & vFornitore.CodiceFiscale)).Single()
        Assert.StartsWith("%PDF", IO.File.ReadAllText(vAllegato.Percorso))
    End Sub

    <Fact>
    Public Sub IlDURCScadutoONonDisponibileÈSegnalatoEIlServizioIrraggiungibileÈUnErrore()
        PreparaDURC()
        Dim vScaduto As CAnagrafica = NuovoFornitore(NuovaPartitaIva())
        Dim vNonDisponibile As CAnagrafica = NuovoFornitore(NuovaPartitaIva())
        ' The DURC office's state of these two codes: one certificate already expired, one not to be had.
        Dim sCartella As String = Path.Combine(mServer.CartellaDati, "durc")
        Directory.CreateDirectory(sCartella)
        ' richieste.json gets an entry for the first code, and that code's deadline file holds a
        ' past date. non_disponibili.txt lists the second code, so the server answers each one as
        ' the assertions below expect.
        File.WriteAllText(Path.Combine(sCartella, "richieste.json"), "{""" & vScaduto.CodiceFiscale & """:""2040-01-01""}")
        File.WriteAllText(Path.Combine(sCartella, vScaduto.CodiceFiscale & ".scadenza"), "2020-01-10")
        File.WriteAllText(Path.Combine(sCartella, "non_disponibili.txt"), vNonDisponibile.CodiceFiscale)

        Using vChiudi As New ChiudiFinestre
            ' Both suppliers go into one download. It returns True even though the log reports
            ' anomalies.
            Assert.True(Scarica(Richieste(vScaduto, vNonDisponibile)))
            Dim sLog As String = Testi(MainGestoreServizi.LOG)
            Assert.Contains(" - N.B. il DURC è scaduto il " & FormattaData(New Date(2020, 1, 10), eTipoFormatoData.eTFD_Italiano), sLog)
            Assert.Contains(vNonDisponibile.CodiceFiscale & ": DURC non disponibile", sLog)
            ' The log's first message heads the anomalies, before the lines for each supplier.
            Assert.StartsWith("Sono presenti anomalie", sLog)
            Dim vLetto As CAnagrafica = MainDB.CaricaOggettoDaCampoNumerico(GetType(CAnagrafica), "Id", vScaduto.Id, True)
            ' The past deadline is still stored, so the supplier's state reads as expired.
            Assert.Equal(eStatoDURC.Scaduto, DURC_GetStato(vLetto))

            ' The service down: the transport error is reported as an error of the download.
            MainGestoreServizi.LOG.Clear()
            ' A free port with nothing on it. The download still returns True, and the error shows
            ' only in the log.
            gConfigurazioneVersione.File.URL_Durc = "localhost:" & PortaLibera() & "/durc"
            Assert.True(Scarica(Richieste(vScaduto)))
            Assert.StartsWith("Sono presenti errori nel dowload dei DURC", Testi(MainGestoreServizi.LOG))
        End Using
    End Sub

#End Region

#Region "MisterDoc"

    ''' <summary>
    ''' Depth-first list of every button, in the order the controls are nested. The expected titles
    ''' below rely on that order.
    ''' </summary>
    Private Shared Function Pulsanti(pControllo As Control) As IEnumerable(Of Button)
        Dim vPulsanti As New List(Of Button)
        For Each vFiglio As Control In pControllo.Controls
            If TypeOf vFiglio Is Button Then vPulsanti.Add(CType(vFiglio, Button))
            vPulsanti.AddRange(Pulsanti(vFiglio))
        Next
        Return vPulsanti
    End Function

    ''' <summary>
    ''' Contabilità > Allegati > MisterDoc: the requests' window shows all its commands inside it; "Aggiorna dal sito" stops at
    ''' the MRDOC licence check (refused in demo) and lists nothing.
    ''' </summary>
    <Fact>
    Public Sub LaFinestraMisterDocMostraTuttiISuoiComandiEAggiornaSiFermaAllaLicenza()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim vViste As String()
        ' ChiudiFinestre is disposed together with the main window, so the recorded texts are
        ' copied out first to be checked afterwards.
        Using vMain As New frmMain(), vChiudi As New ChiudiFinestre
            vMain.mnuMisterDoc.PerformClick()
            ' The menu opens the window as an MDI child of frmMain.
            Dim vForm As frmMisterDoc = vMain.MdiChildren.OfType(Of frmMisterDoc).Single
            ' Lets the new window lay out before the button bounds are measured.
            Application.DoEvents()
            Dim vComandi As List(Of Button) = Pulsanti(vForm).ToList
            Assert.Equal({"Aggiorna dal sito", "Scarica documenti nuovi", "Nuova richiesta..."}, vComandi.Select(Function(b) b.Text).ToArray)
            ' Each button must lie wholly inside its parent's client area.
            Assert.All(vComandi, Sub(b) Assert.True(b.Bottom <= b.Parent.ClientSize.Height AndAlso b.Right <= b.Parent.ClientSize.Width, b.Text & " fuori dalla finestra"))

            ' What "Aggiorna dal sito" runs.
            vForm.Aggiorna()
            ' Waiting for the first recorded window shows that the licence check has run and its
            ' notice was closed.
            Assert.True(AttendiCheSia(Function() vChiudi.Elenco.Length > 0))
            ' Nothing is listed, because the licence check stops the refresh before any request.
            Assert.Equal(0, vForm.Controls.OfType(Of ListView).Single.Items.Count)
            vViste = vChiudi.Elenco
            vForm.Close()
        End Using
        Assert.Contains(vViste, Function(t) t.Contains("Per l'utilizzo di questa funzione è necessario possedere una versione attiva del programma"))
    End Sub

    ''' <summary>
    ''' "Nuova richiesta...": the people ticked in the people's chooser, opened from the window, are listed in it (the chooser
    ''' is set up from its calling window); "Invia richieste" stops at the MRDOC licence check.
    ''' </summary>
    <Fact>
    Public Sub LaNuovaRichiestaMisterDocElencaINominativiSceltiEInviaSiFermaAllaLicenza()
        Dim vPersona As CAnagrafica = NuovoFornitore(NuovaPartitaIva())
        ' A forms timer ticks on this thread, so it runs inside the chooser's modal loop while the
        ' click below is still in progress.
        Using vFrm As New frmMisterDoc_InviaRichieste, vScelta As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler vScelta.Tick, Sub()
                                         For Each vScegli As frmSceltaAnagrafica In Application.OpenForms.OfType(Of frmSceltaAnagrafica).Where(Function(f) f.Visible).ToList
                                             ' The timer is stopped before clicking, so the
                                             ' chooser is handled only once even if more ticks
                                             ' arrive.
                                             vScelta.Stop()
                                             ' Shows every person, ticks them all and confirms, so
                                             ' the supplier made for this test is among those
                                             ' chosen.
                                             vScegli.cmdMostraTutti.PerformClick()
                                             vScegli.cmdTutti.PerformClick()
                                             vScegli.cmdOK.PerformClick()
                                         Next
                                     End Sub
            vFrm.Show()
            vScelta.Start()
            Pulsanti(vFrm).Single(Function(b) b.Text = "Scegli nominativi...").PerformClick()
            Dim vElenco As ListView = vFrm.Controls.OfType(Of ListView).Single
            ' The list shows the name, and the fiscal code in its second column.
            Assert.Contains(vElenco.Items.Cast(Of ListViewItem), Function(i) i.Text = vPersona.RagioneSociale AndAlso i.SubItems(1).Text = vPersona.CodiceFiscale)

            Using vChiudi As New ChiudiFinestre
                Pulsanti(vFrm).Single(Function(b) b.Text = "Invia richieste").PerformClick()
                ' The first window recorded is the send's licence notice.
                Assert.True(AttendiCheSia(Function() vChiudi.Elenco.Length > 0))
                Assert.Contains("Per l'utilizzo di questa funzione è necessario possedere una versione attiva del programma", vChiudi.Elenco(0))
            End Using
            ' The window gets no OK result, because the send was stopped.
            Assert.NotEqual(DialogResult.OK, vFrm.DialogResult)
        End Using
    End Sub

#End Region

#Region "Servizi AdE"

    ''' <summary>
    ''' Strumenti professionali > Verifica dati catastali > Esegui, and the portal checks of the condominiums (e-invoicing
    ''' state, delegations), stop at their licence checks (VDC; the program's licence for 2022) with the notice of each.
    ''' </summary>
    <Fact>
    Public Sub LaVerificaCatastaleEIControlliDeiCondominiSulPortaleSiFermanoAllaLoroLicenza()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim vViste As String()
        ' ChiudiFinestre closes each command's notice, and the three texts are recorded in the
        ' order the commands ran.
        Using vMain As New frmMain(), vChiudi As New ChiudiFinestre
            vMain.mnuVerificaDatiCatastali_Esegui.PerformClick()
            vMain.mnuADE_EFATT_VerificaStatoCondomini.PerformClick()
            vMain.mnuADE_Incarichi_Verifica.PerformClick()
            ' Gives the timer's last tick time to record before the list is copied.
            Threading.Thread.Sleep(400)
            vViste = vChiudi.Elenco
        End Using
        ' Exactly three windows: one notice for each command and nothing else.
        Assert.True(vViste.Length = 3, String.Join(" / ", vViste))
        ' The service's title (its kind's name, as the services' list describes it).
        Assert.Contains(": SERVIZIO ", vViste(0))
        Assert.Contains("Verifica stato condominio (fatturazione elettronica su sito A.d.E.", vViste(1))
        Assert.Contains("Verifica associazione condominio/amministratore su sito A.d.E.", vViste(2))
        Assert.All(vViste, Sub(t) Assert.Contains("necessario possedere una versione attiva del programma", t))
    End Sub

    ''' <summary>A condominium, in memory, with its tax code (the portal stand-in's shipped data know it).</summary>
    Private Shared Function CondominioAdE(pCF As String) As CCondominio
        ' Kept in memory only, because the portal checks need just the name and the tax code.
        Dim vCondominio As New CCondominio
        vCondominio.GestoreDb = MainDB
        vCondominio.Nome = "Condominio " & pCF
        vCondominio.CodiceFiscale = pCF
        Return vCondominio
    End Function

    ''' <summary>
    ''' The SDI address check and set as CVerificaIndirizzoTelematico and CImpostaIndirizzoTelematico run them after the
    ''' per-service check: the session from the administrator's card with the portal of the program's parameter, the
    ''' portal's answer through the class's own GestisciEsitoWebScaping. Missing and foreign codes are queued for the
    ''' update; once set to the program's code a new check queues nothing.
    ''' </summary>
    <Fact>
    Public Async Function LIndirizzoTelematicoMancanteOAltruiÈDaAggiornareEImpostatoNonLoÈPiù() As Task
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The portal is disposed when the test ends. CDatiPortale.Predefiniti supplies the data it
        ' answers from, and they are read back in the IndirizziTelematici assertion.
        Using vPortale As New PortaleAdE.CPortale(PortaleAdE.CDatiPortale.Predefiniti())
            ' The portal's address as the user keeps it: the parameter "GeCoWebScraping"/URL_Portale_AdE.
            Dim vImpostazioni As CGestoreGeCoWebScaping_Impostazioni = MainGestoreGeCoWebScaping.Impostazioni
            ' The user's value is saved first and written back in Finally, because the setting is
            ' persisted in the archive.
            Dim sPrecedente As String = vImpostazioni.URL_PortaleAdE
            vImpostazioni.URL_PortaleAdE = vPortale.Indirizzo
            Assert.Equal(SqlRisultato.srOk, vImpostazioni.Persisti(True, False))
            Try
                ' The administrator exists only in memory, with an id and portal credentials set
                ' through its setters, and the login is built from it.
                Dim vAmm As New CAmministratore
                vAmm.MasterGuid = Guid.NewGuid.ToString
                vAmm.SetId(900002)
                vAmm.SetADE_Utente("AMMINISTRATORE1")
                vAmm.SetADE_Password("Password.2025")
                vAmm.SetADE_PIN("1234567890")
                ' No service: the licence check of ADEFT (refused in demo) is the one the test starts after.
                Dim vLogin As CGestoreGeCoWebScaping_Login = MainGestoreGeCoWebScaping.InizializzaLogin(vAmm, Nothing)
                Dim vLog As New List(Of CMessaggio)
                ' The login must be valid before a session is taken from it. The log explains a
                ' refusal.
                Assert.True(MainGestoreGeCoWebScaping.IsLoginValida(vLogin, vLog, "Verifica servizio"), Testi(vLog))
                Dim vSessione As CGestoreGeCoWebScaping_Sessione = MainGestoreGeCoWebScaping.GetSessione(vLogin)
                ' The portal holds one code with no SDI code and one associated with another code,
                ' so both need the update.
                Dim vSenzaCodice As CCondominio = CondominioAdE("80012345676")
                Dim vAltroCodice As CCondominio = CondominioAdE("91234567898")

                ' Builds a new verification on each call, with both condominiums in the same order
                ' as the subjects sent, and runs the portal check. AggiornaLogConEsito_Old then
                ' passes the result to GestisciEsitoWebScaping, which fills the list of
                ' condominiums to update.
                Dim Verifica = Async Function() As Task(Of CVerificaIndirizzoTelematico)
                                   Dim vVerifica As New CVerificaIndirizzoTelematico
                                   Dim vSoggetti As New List(Of GecoWebScraping.Classi.CSoggettoFiscale)
                                   For Each vCondominio As CCondominio In {vSenzaCodice, vAltroCodice}
                                       vSoggetti.Add(New GecoWebScraping.Classi.CSoggettoFiscale With {.cf_piva = vCondominio.CodiceFiscale})
                                       vVerifica.CondominiInElaborazione.AggiungiNuovo(vCondominio)
                                   Next
                                   Dim vEsito = Await vSessione.Form.OttieniStatoAssociazioneSDIAsync(vLogin.Utente, vLogin.Password, vLogin.PIN, vSoggetti, New Threading.CancellationTokenSource,,,, vLogin.ModalitàAccesso, vLogin.SuggerisciMostraBrowser, False, New Progress(Of GecoWebScraping.Classi.CProgressoElaborazione))
                                   ' The log is cleared just before the result is logged, so it
                                   ' holds only this run's messages.
                                   vLog.Clear()
                                   MainGestoreGeCoWebScaping.AggiornaLogConEsito_Old(vEsito, vLog, "VERIFICA INDIRIZZO TELEMATICO", , 100, AddressOf vVerifica.GestisciEsitoWebScaping)
                                   Return vVerifica
                               End Function

                Dim vPrima As CVerificaIndirizzoTelematico = Await Verifica()
                ' Both condominiums are queued: one lacks a code, and the other's differs from the
                ' program's.
                Assert.True(vPrima.CondominiACuiAggiornareSDI.Count = 2, Testi(vLog))
                ' The message for the other code is grouped under the condominium's name and
                ' quotes the code found.
                Assert.Contains(vLog, Function(m) m.Gruppo = vAltroCodice.Nome AndAlso m.Testo.Contains("Codice SDI attualmente associato: ABC1234"))

                ' The set, for the queued condominiums, with the program's own code.
                Dim vImposta As New CImpostaIndirizzoTelematico
                Dim vDaAggiornare As New List(Of GecoWebScraping.Classi.CSoggettoFiscale)
                For Each vCondominio As CCondominio In vPrima.CondominiACuiAggiornareSDI
                    vDaAggiornare.Add(New GecoWebScraping.Classi.CSoggettoFiscale With {.cf_piva = vCondominio.CodiceFiscale})
                    vImposta.CondominiInElaborazione.AggiungiNuovo(vCondominio)
                Next
                ' Only the queued condominiums are sent, and each is set to GetSDI().
                Dim vEsitoImposta = Await vSessione.Form.SettaAssociazioneSDIAsync(vLogin.Utente, vLogin.Password, vLogin.PIN, vDaAggiornare, GetSDI(), New Threading.CancellationTokenSource,,,, vLogin.ModalitàAccesso, vLogin.SuggerisciMostraBrowser, False, New Progress(Of GecoWebScraping.Classi.CProgressoElaborazione))
                vLog.Clear()
                MainGestoreGeCoWebScaping.AggiornaLogConEsito_Old(vEsitoImposta, vLog, "AGGIORNAMENTO INDIRIZZO TELEMATICO", , 100, AddressOf vImposta.GestisciEsitoWebScaping)
                Assert.True(vEsitoImposta.IsOk, Testi(vLog))
                ' The portal's data now hold the program's code for the condominium that had
                ' another one.
                Assert.Equal(GetSDI(), vPortale.Dati.IndirizziTelematici("91234567898"))

                ' A fresh check after the set queues nothing, and both condominiums are reported
                ' as already correctly associated.
                Dim vDopo As CVerificaIndirizzoTelematico = Await Verifica()
                Assert.Equal(0, vDopo.CondominiACuiAggiornareSDI.Count)
                Assert.Equal(2, vLog.Where(Function(m) m.Testo.Contains("già associato correttamente")).Count)
            Finally
                ' Restored and saved even when the test fails, so later tests use the saved portal
                ' address.
                vImpostazioni.URL_PortaleAdE = sPrecedente
                vImpostazioni.Persisti(True, False)
            End Try
        End Using
    End Function

    ''' <summary>A condominium, saved, with its tax code (possibly none) and its fiscal representative (possibly none).</summary>
    Private Function CondominioAA5(pCF As String, pRappresentante As CAmministratore) As CCondominio
        ' Saved with a unique name and a code of "A" plus four hex characters. An empty tax code
        ' means none, and a Nothing representative leaves the link unset.
        Dim vCondominio As New CCondominio
        vCondominio.GestoreDb = MainDB
        vCondominio.Nome = "Condominio AA5 " & Guid.NewGuid.ToString("N").Substring(0, 6)
        vCondominio.Codice = "A" & Guid.NewGuid.ToString("N").Substring(0, 4)
        vCondominio.CodiceFiscale = pCF
        If pRappresentante IsNot Nothing Then vCondominio.LinkRappresentanteFiscale = pRappresentante
        Assert.Equal(SqlRisultato.srOk, vCondominio.Persisti(True, False))
        Return vCondominio
    End Function

    ''' <summary>
    ''' Fiscali > Variazione dati condomini > Stampa modello, "Attribuzione C.F." (frmMain.ChiamaVariazioneDatiCondominiali): a
    ''' condominium that already has a valid code and one without a natural person as fiscal representative are reported
    ''' and left out; asked whether to go on, Yes prints the forms of the one left.
    ''' </summary>
    <Fact>
    Public Sub IlModelloAA5DiAttribuzioneSiStampaSoloPerChiNonHaCodiceEHaUnRappresentantePersonaFisica()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' A natural person with the birth data and sex that the form needs. It is made an
        ' administrator below so it can act as fiscal representative.
        Dim vPersona As New CAnagrafica
        vPersona.GestoreDb = MainDB
        vPersona.Cognome = "ROSSI"
        vPersona.Nome = "MARIO"
        vPersona.RagioneSociale = "ROSSI MARIO"
        vPersona.CodiceFiscale = "RSSMRA80A01H501U"
        vPersona.DataNascita = New Date(1980, 1, 1)
        vPersona.LuogoNascita = "ROMA"
        vPersona.ProvinciaNascita = "RM"
        vPersona.LinkSesso = Catalogo_GetCollSesso().TrovaIlPrimoDalValoreDelCampo("Valore", eSesso.Maschio)
        Assert.Equal(SqlRisultato.srOk, vPersona.Persisti(True, False))
        Dim vRappresentante As New CAmministratore
        vRappresentante.GestoreDb = MainDB
        vRappresentante.LinkAnagrafica = vPersona
        Assert.Equal(SqlRisultato.srOk, vRappresentante.Persisti(True, False))
        ' Three cases: no code with a representative (printed), a valid code (reported), and no
        ' code with no representative (reported).
        Dim vDaStampare As CCondominio = CondominioAA5("", vRappresentante)
        ' NuovaPartitaIva gives a correct check digit, so this code counts as valid.
        Dim vConCodice As CCondominio = CondominioAA5(NuovaPartitaIva(), vRappresentante)
        Dim vSenzaRappresentante As CCondominio = CondominioAA5("", Nothing)
        Dim vCondomini As New CPerCollection(GetType(CCondominio))
        For Each vCondominio As CCondominio In {vDaStampare, vConCodice, vSenzaRappresentante}
            vCondomini.AggiungiNuovo(vCondominio)
        Next

        Dim vViste As String()
        ' Yes answers the question whether to go on printing, and every other window is closed.
        Using vMain As New frmMain(), vChiudi As New ChiudiFinestre(DialogResult.Yes)
            vMain.ChiamaVariazioneDatiCondominiali(vCondomini, True)
            ' Leaves the timer time to record the last window before the list is copied.
            Threading.Thread.Sleep(400)
            vViste = vChiudi.Elenco
        End Using
        ' The call removes the excluded condominiums from the collection it was given, leaving
        ' only the one printed.
        Assert.Equal({vDaStampare.Id}, vCondomini.Cast(Of CCondominio).Select(Function(c) c.Id).ToArray)
        Dim sRiepilogo As String = vViste.Where(Function(t) t.StartsWith("RIEPILOGO")).Single
        ' The summary names each excluded condominium with its reason, and the printed one does
        ' not appear in it.
        Assert.Contains(vConCodice.SysDescrizioneBreve & ": C.F. " & vConCodice.CodiceFiscale, sRiepilogo)
        Assert.Contains(vSenzaRappresentante.Nome.ToUpper & ": è necessario indicare una persona fisica", sRiepilogo)
        Assert.DoesNotContain(vDaStampare.Nome.ToUpper, sRiepilogo)
        Assert.Contains(vViste, Function(t) t.Contains("si desidera proseguire ugualmente con la stampa dei modelli?"))
        ' The print window's title, compared in upper case, shows the forms were produced after
        ' Yes.
        Assert.Contains(vViste, Function(t) t.ToUpper.StartsWith("ATTRIBUZIONE C.F. / VARIAZIONE DATI"))
    End Sub

#End Region

End Class
