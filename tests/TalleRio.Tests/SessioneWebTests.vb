Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports GecoWebScraping.Classi
Imports PortaleAdE
Imports PortaleBancoPosta

''' <summary>
''' The five calls the program makes on the browser form of a portal session, as its callers make them
''' (CFiscali_Cassetto, CVerificaIndirizzoTelematico, CImpostaIndirizzoTelematico, GS_VerificaDatiCatastali,
''' frmMain's BancoPosta download): credentials from the administrator's card through MainGestoreGeCoWebScaping,
''' the session with the portal addresses of the settings, the result put into the program's log. The portals are
''' their local stand-ins; the browser is chromium, whose pages stay off the display unless a job shows them.
''' </summary>
<Collection("Archivio")>
Public Class SessioneWebTests

    ''' <summary>
    ''' Label passed as the group to the login check and to every log conversion, so the messages
    ''' these tests produce are tagged with it.
    ''' </summary>
    Private Const GRUPPO As String = "Prova portale"
    ''' <summary>
    ''' Fixture of the "Archivio" collection; xUnit runs classes in one collection one after
    ''' another, so these tests never overlap the others that share it.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>The session of an administrator whose card holds the stand-in portal's credentials.</summary>
    Private Shared Function Sessione(pPortale As CPortale) As CGestoreGeCoWebScaping_Sessione
        ' The setting is global, so it is set on every call before the login is built; the session
        ' then takes its portal address from it.
        MainGestoreGeCoWebScaping.Impostazioni.URL_PortaleAdE = pPortale.Indirizzo
        ' The administrator card lives only in memory; its identifier and credentials are what the
        ' portal expects at login.
        Dim lAmm As New CAmministratore
        lAmm.MasterGuid = Guid.NewGuid.ToString
        lAmm.SetId(900001)
        lAmm.SetADE_Utente("AMMINISTRATORE1")
        lAmm.SetADE_Password("Password.2025")
        lAmm.SetADE_PIN("1234567890")
        ' Builds the login from the card's portal credentials; the second argument is passed as
        ' Nothing.
        Dim lLogin As CGestoreGeCoWebScaping_Login = MainGestoreGeCoWebScaping.InizializzaLogin(lAmm, Nothing)
        Dim lLog As New List(Of CMessaggio)
        ' IsLoginValida writes its reasons into lLog, and these become the failure message when
        ' the login is rejected.
        Assert.True(MainGestoreGeCoWebScaping.IsLoginValida(lLogin, lLog, GRUPPO), String.Join(vbCrLf, lLog.Select(Function(m) m.Testo)))
        Return MainGestoreGeCoWebScaping.GetSessione(lLogin)
    End Function

    Private Shared Function Soggetti(ParamArray pCf() As String) As List(Of CSoggettoFiscale)
        ' Each code becomes a subject with only cf_piva set, in the order given.
        Return pCf.Select(Function(cf) New CSoggettoFiscale With {.cf_piva = cf}).ToList()
    End Function

    Private Shared Function Testi(pEsito As CEsitoOperazione) As List(Of String)
        Dim lLog As New List(Of CMessaggio)
        ' The older log conversion turns the outcome into messages, and only their texts are kept
        ' for the asserts.
        MainGestoreGeCoWebScaping.AggiornaLogConEsito_Old(pEsito, lLog, GRUPPO)
        Return lLog.Select(Function(m) m.Testo).ToList()
    End Function

    <Fact>
    Public Sub OttieniFileF24Sync_DaIlFileDelCassettoFiscale()
        ' Disposing the portal at the end of the Using stops it for the next test.
        Using lPortale As New CPortale(CDatiPortale.Predefiniti())
            Dim lSessione As CGestoreGeCoWebScaping_Sessione = Sessione(lPortale)
            Dim lLogin As CGestoreGeCoWebScaping_Login = lSessione.Login
            ' Without the condominium's delegation the drawer is closed: an error with its reason, no file.
            Dim lSenzaDelega As CEsitoOperazione = lSessione.Form.OttieniFileF24Sync(lLogin.Utente, lLogin.Password, lLogin.PIN, "80012345676", lLogin.CodiceSegretoIntermediario, #1/1/2025#, #12/31/2025#, TipoFileF24Enum.VersamentiCassettoFiscale, FormatoFile.XLS, New CancellationTokenSource, "", "", False, lLogin.ModalitàAccesso, lLogin.SuggerisciMostraBrowser, False, 30)
            ' The first call is made before any delegation exists, so the portal refuses it and
            ' the log must give the reason.
            Assert.Equal(EsitoOperazioneEnum.errore, lSenzaDelega.esito)
            Assert.Contains(Testi(lSenzaDelega), Function(t) t.Contains("delega"))

            ' Both calls share the same session and portal, so the second one differs from the
            ' first only by this delegation added to the live data.
            lPortale.Dati.Deleghe.Add(New CDelegaPortale With {.CodiceFiscaleCondominio = "80012345676", .Intermediario = "RSSMRA80A01H501U"})
            Dim vEsito As CEsitoOperazione = lSessione.Form.OttieniFileF24Sync(lLogin.Utente, lLogin.Password, lLogin.PIN, "80012345676", lLogin.CodiceSegretoIntermediario, #1/1/2025#, #12/31/2025#, TipoFileF24Enum.VersamentiCassettoFiscale, FormatoFile.XLS, New CancellationTokenSource, "", "", False, lLogin.ModalitàAccesso, lLogin.SuggerisciMostraBrowser, False, 30)

            Assert.Equal(EsitoOperazioneEnum.Completata, vEsito.esito)
            ' The downloaded file arrives in datoAggiuntivo as Base64 of UTF-8 text.
            Dim lTesto As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(vEsito.datoAggiuntivo))
            ' The row dated 17/02/2025 falls in the requested 1/1/2025–12/31/2025 range and must
            ' appear. The 16/12/2024 row falls before the range and must not.
            Assert.Contains("17/02/2025;1040;2025;200,00;0,00", lTesto)
            Assert.DoesNotContain("16/12/2024", lTesto)
        End Using
    End Sub

    <Fact>
    Public Async Function OttieniStatoAssociazioneSDIAsync_DaLoStatoPerCondominio() As Task
        Using lPortale As New CPortale(CDatiPortale.Predefiniti())
            Dim lSessione As CGestoreGeCoWebScaping_Sessione = Sessione(lPortale)
            Dim lLogin As CGestoreGeCoWebScaping_Login = lSessione.Login
            ' The empty commas leave the optional arguments at their defaults.
            Dim lEsito As CEsitoOperazione = Await lSessione.Form.OttieniStatoAssociazioneSDIAsync(lLogin.Utente, lLogin.Password, lLogin.PIN, Soggetti("80012345676", "91234567898"), New CancellationTokenSource,,,, lLogin.ModalitàAccesso, lLogin.SuggerisciMostraBrowser, False, New Progress(Of CProgressoElaborazione))

            ' A single call reports each subject apart. The first has no recipient code at all.
            Assert.Equal(TipoErroreEnum.NessunCodiceSDIAssociato, lEsito.listaEsitiSoggetti.Single(Function(s) s.identificativoSoggetto = "80012345676").codiceErrore)
            Dim lAltro As CEsitoSoggetto = lEsito.listaEsitiSoggetti.Single(Function(s) s.identificativoSoggetto = "91234567898")
            ' The second subject has a code that does not match, and the code found comes back in
            ' datoAggiuntivo.
            Assert.Equal(TipoErroreEnum.CodiceSDIAssociatoNonCoerente, lAltro.codiceErrore)
            Assert.Equal("ABC1234", CStr(lAltro.datoAggiuntivo))
            Dim lTesti As List(Of String) = Testi(lEsito)
            ' Each subject's log messages start with its fiscal code and " - ".
            Assert.Contains(lTesti, Function(t) t.StartsWith("80012345676 - "))
            Assert.Contains(lTesti, Function(t) t.StartsWith("91234567898 - "))
        End Using
    End Function

    <Fact>
    Public Async Function SettaAssociazioneSDIAsync_ImpostaIlCodiceDestinatario() As Task
        Using lPortale As New CPortale(CDatiPortale.Predefiniti())
            Dim lSessione As CGestoreGeCoWebScaping_Sessione = Sessione(lPortale)
            Dim lLogin As CGestoreGeCoWebScaping_Login = lSessione.Login
            Dim lEsito As CEsitoOperazione = Await lSessione.Form.SettaAssociazioneSDIAsync(lLogin.Utente, lLogin.Password, lLogin.PIN, Soggetti("80012345676"), "KRRH6B9", New CancellationTokenSource,,,, lLogin.ModalitàAccesso, lLogin.SuggerisciMostraBrowser, False, New Progress(Of CProgressoElaborazione))

            ' On failure the log texts explain why.
            Assert.True(lEsito.IsOk, String.Join(vbCrLf, Testi(lEsito)))
            ' The effect is checked on the portal's own data, keyed by fiscal code, and not only
            ' on the reported outcome.
            Assert.Equal("KRRH6B9", lPortale.Dati.IndirizziTelematici("80012345676"))
        End Using
    End Function

    <Fact>
    Public Async Function VerificaDatiCatastaliAsync_RiportaGliIntestatari() As Task
        Using lPortale As New CPortale(CDatiPortale.Predefiniti())
            Dim lSessione As CGestoreGeCoWebScaping_Sessione = Sessione(lPortale)
            Dim lLogin As CGestoreGeCoWebScaping_Login = lSessione.Login
            ' Each unit's id_richiesta comes back as the identificativoSoggetto of its outcome.
            Dim lRichiesta As New CDatiCatastali_Richiesta With {.id_condominio = 1, .cf_condominio = "80012345676"}
            lRichiesta.listaUI.Add(New CDatiCatastaliUI_Richiesta With {.id_richiesta = "7", .codice_catastale_comune = "H501", .foglio = "12", .particella = "345", .sub = "2", .cf_proprietario = "VRDGPP60M10L219B", .percentuale_proprieta = 100})
            ' This unit differs from the first only by sub (9 instead of 2), and the portal has no
            ' such unit.
            lRichiesta.listaUI.Add(New CDatiCatastaliUI_Richiesta With {.id_richiesta = "8", .codice_catastale_comune = "H501", .foglio = "12", .particella = "345", .sub = "9", .cf_proprietario = "VRDGPP60M10L219B", .percentuale_proprieta = 100})
            Dim lEsito As CEsitoOperazione = Await lSessione.Form.VerificaDatiCatastaliAsync(lLogin.Utente, lLogin.Password, lLogin.PIN, lLogin.CodiceSegretoIntermediario, New List(Of CDatiCatastali_Richiesta) From {lRichiesta}, New CancellationTokenSource, "", "", False, lLogin.ModalitàAccesso, lLogin.SuggerisciMostraBrowser, False, New Progress(Of CProgressoElaborazione), 30)

            Dim lUI As CEsitoSoggetto = lEsito.listaEsitiSoggetti.Single(Function(s) s.identificativoSoggetto = "7")
            ' As GS_VerificaDatiCatastali reads it: the owners found are a List(Of CRigaTabellaCatasto).
            Dim lRighe As List(Of CRigaTabellaCatasto) = lUI.datoAggiuntivo
            ' Single() also asserts that exactly one owner was found for unit 7.
            Assert.Equal("VERDI", lRighe.Single().cognome)
            Assert.Equal("GIUSEPPE", lRighe.Single().nome)
            Assert.Equal(TipoErroreEnum.VerificaDatiCatastali_UI_NonEsistente, lEsito.listaEsitiSoggetti.Single(Function(s) s.identificativoSoggetto = "8").codiceErrore)
        End Using
    End Function

    <Fact>
    Public Async Function DownloadDatiBPIOLAsync_ScaricaLEstrattoConto() As Task
        Using lPoste As New CPortaleBancoPosta(CDatiBancoPosta.Predefiniti())
            ' A new folder for each run (GUID without dashes), so runs never share files.
            Dim lCartella As String = Path.Combine(Path.GetTempPath(), "SessioneWebTests_" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(lCartella)
            ' The Finally closes the window, resets the global address and removes the folder even
            ' when an assert fails.
            Try
                MainGestoreGeCoWebScaping.Impostazioni.URL_PortaleBancoPosta = lPoste.Indirizzo
                Dim lInfoSessione As New CGestoreGeCoWebScaping_Login
                lInfoSessione.Utente = "STUDIO ROSSI"
                lInfoSessione.TipoUtenza = TipologiaUtenza_Enum.BancoPostaOnline
                ' This login is built directly with a user and a type, with no administrator card.
                Dim lSessione As CGestoreGeCoWebScaping_Sessione = MainGestoreGeCoWebScaping().GetSessione(lInfoSessione, True)
                Dim lRichiesta As New CBPIOLRichiesta
                Dim lCondominio As CBPIOLRichiestaCondominio = lRichiesta.AggiungiCondominio("A0012345", "80012345676", "CONDOMINIO VIA ROMA 1")
                Dim lFile As String = Path.Combine(lCartella, "RH_VIA_ROMA.txt")
                ' One account with one document type and date range, written to lFile.
                lCondominio.AggiungiContoCorrente(CDatiBancoPosta.IbanViaRoma, PosteBPIOLTipoDocumento.EstrattoDelConto, #1/15/2025#, #2/28/2025#, lFile)
                ' The job is started and not awaited yet, so the test can log in through its
                ' window. The True sits where the other calls pass SuggerisciMostraBrowser.
                Dim lLavoro As Task(Of CEsitoOperazione) = lSessione.Form.DownloadDatiBPIOLAsync(lRichiesta, New CancellationTokenSource, "", "", False, TipoLoginEnum.BancoPostaOnline, True, False, New Progress(Of CProgressoElaborazione), 30)

                ' The job brings its page on the display in a window, where the user logs in by hand (keys typed into it).
                Dim lFinestra As String = ""
                ' Polled every 500 ms for up to 30 seconds, which is about 60 tries.
                Dim lLimite As Date = Now.AddSeconds(30)
                ' The geometry output has X= and Y= lines only once the window is visible.
                ' Multiline lets ^ and $ match each line.
                Do Until Text.RegularExpressions.Regex.IsMatch(lFinestra, "^X=\d+\nY=\d+$", Text.RegularExpressions.RegexOptions.Multiline) OrElse Now > lLimite
                    Await Task.Delay(500)
                    lFinestra = AvvioTests.Xdotool("search --onlyvisible --name ""^BancoPosta Impresa Online"" getwindowgeometry --shell %1")
                Loop
                ' Fails with the last output if the window never appeared in time.
                Assert.Matches("(?m)^X=\d+\nY=\d+$", lFinestra)
                ' Tab moves into the login fields, so the user name goes into the first one and
                ' the password into the next.
                AvvioTests.Xdotool("key Tab type studio.rossi")
                AvvioTests.Xdotool("key Tab type Poste.2025")
                ' Return submits the form, and the job then continues on its own.
                AvvioTests.Xdotool("key Return")
                ' Awaited only after the login, since the job waits for it.
                Dim lEsito As CEsitoOperazione = Await lLavoro

                Dim lLog As New List(Of CMessaggio)
                ' The newer log conversion, which is also given the output file, feeds the failure
                ' message.
                MainGestoreGeCoWebScaping().AggiornaLogConEsito(lEsito, Nothing, lLog, lFile, "", 999)
                Assert.True(lEsito.IsOk, String.Join(vbCrLf, lLog.Select(Function(m) m.Testo)))
                ' The response mirrors the request: one condominium with one account.
                Dim lRisposta As CBPIOLRisposta = lEsito.datoAggiuntivo
                Assert.Equal(lFile, lRisposta.Condomini.Single().ContiCorrenti.Single().FileOutput)
                ' The first line of the written file is the opening balance on the start date of
                ' the range.
                Assert.Equal("SALDO INIZIALE;15/01/2025;350.00", File.ReadAllLines(lFile)(0))
            Finally
                ' The user closes the browser window (chromium's Ctrl+W), so it covers nothing on the display after the test. The
                ' keys are let go by a second call: the window is gone before the first could, and a held W repeats into later windows.
                AvvioTests.Xdotool("search --onlyvisible --name ""^BancoPosta Impresa Online"" windowfocus --sync %1 keydown ctrl+w")
                AvvioTests.Xdotool("keyup ctrl+w")
                ' Clears the global address, since this portal is disposed when the Using ends.
                MainGestoreGeCoWebScaping.Impostazioni.URL_PortaleBancoPosta = ""
                ' Recursive delete, since the folder still holds the downloaded file.
                Directory.Delete(lCartella, True)
            End Try
        End Using
    End Function

End Class
