' Runs the whole startup of the main form as a chain of stages, each guarded by one Boolean flag.
' The stages are: folder check, JSON configuration and icons, menu visibility, command-line and
' named-pipe handshake, regional date-format check, registry options, database initialisation and
' login, launcher follow-up, and finally UI setup with patches, lookups, notifications and update
' checks. Any stage that fails clears the flag, later guarded stages are skipped, and the
' application exits. Order matters: the configuration must be loaded before menus read it, and the
' launcher handshake must finish before the services check. The form is shown only after login
' succeeds.
Imports System.IO
Imports MailSenderLib
Imports System.Net.Http
Imports Newtonsoft.Json
Imports TMaxNamedPipes
Imports TMaxCommon
Imports MessaggiTrayGeco

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Handles the form's Load event. The form stays invisible until every check and the login
    ''' pass, so a failed start never shows the main window.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        Me.Visible = False
        ' Single gate for the whole startup. It starts True and each failing stage sets it to
        ' False. Every later assignment is reached only while it is still True, so once cleared it
        ' is never set back.
        Dim ControlloVersione As Boolean = True
        ' Credentials and the shared folder stay empty unless the launcher passes them on the
        ' command line. Empty credentials are later replaced in demo or development cases.
        Dim Login As String = ""
        Dim Password As String = ""
        Dim CartellaCondivisaDaLauncher As String = ""

        ' The toolbar stays hidden until the success branch near the end makes it visible again.
        tlsMain.Visible = False

        Dim s As String
        Dim NomeFileSfondoAlternativo As String

        If ControlloVersione Then

            'Verifica che esista la cartella "Data"
            '----------------------------------------
            Try

                ' The application folder must contain a "data" subfolder. If the check itself
                ' throws, the exception is swallowed and the flag stays True.
                If My.Computer.FileSystem.DirectoryExists(MainInstaller.Applicazione_GetPath() & "\data") = False Then
                    MsgBox("La posizione da cui si sta eseguendo il programma non sembra la cartella corretta, la struttura non è conforme (non esiste la cartella ""data"")", MsgBoxStyle.Exclamation, MainInstaller.Applicazione_GetNome())
                    ControlloVersione = False
                End If

            Catch ex As Exception

            End Try

        End If

        Dim err As String
        Dim e0 As String

        s = ""

        If ControlloVersione Then

            ' s holds the version folder. The logo icons and background images are read from it
            ' later. It stays empty only when this stage is skipped, and then the success branch
            ' that uses it is never reached.
            s = MainInstaller.Applicazione_GetPath_Versione
            e0 = ""

            ' e0 is passed by reference and receives any read error. An empty file and an error
            ' message are treated the same way below.
            Dim TestoConfigurazione As String = FILE_ReadAllText(FILECONFIGURAZIONE_GetPercorso, False, e0)

            If TestoConfigurazione = "" OrElse e0 <> "" Then

                e0 = Txt_ConcatenaStringa("Errore lettura file configurazione", e0, vbNewLine, False)
                MSMsgBox(e0, Nothing, MsgBoxStyle.Critical, Nothing)
                ControlloVersione = False

            Else

                Try

                    Dim SalvaFile As Boolean

                    ' A malformed JSON text throws here and is reported by the catch below as a
                    ' configuration failure.
                    gConfigurazioneVersione.File = JsonConvert.DeserializeObject(Of CFileConfigurazioneVersione)(TestoConfigurazione)

                    SalvaFile = False

                    ' If() maps a Nothing colour to "", so both a missing and an empty value get
                    ' the brand's default colour. A brand with no default keeps the empty value.
                    If If(gConfigurazioneVersione.File.ColoreBackground, "") = "" Then
                        SalvaFile = True
                        If (gConfigurazioneVersione.File.Versione = eBrand.GeCoMAX) Then
                            gConfigurazioneVersione.File.ColoreBackground = "#d6e2db"
                        ElseIf (gConfigurazioneVersione.File.Versione = eBrand.QuiCondominio) Then
                            gConfigurazioneVersione.File.ColoreBackground = "#c2d4ea"
                        ElseIf MainController.IsDebugging Then
                            Stop
                        End If
                    End If

                    ' In VB a Nothing string compares equal to "", so a missing attachments folder
                    ' name is also filled with the default.
                    If gConfigurazioneVersione.File.NomeCartellaAllegati = "" Then
                        SalvaFile = True
                        If (gConfigurazioneVersione.File.Versione = eBrand.GeCoMAX) Then
                            gConfigurazioneVersione.File.NomeCartellaAllegati = "GeCoFile"
                        Else
                            gConfigurazioneVersione.File.NomeCartellaAllegati = "GeCoFile"
                        End If
                    End If

                    ' The file is rewritten only when one of the defaults above was filled in, so
                    ' later starts find the values and skip the save.
                    If SalvaFile Then
                        FILECONFIGURAZIONE_Salva()
                    End If

                    ' A missing or unreadable icon file throws and is handled like a configuration
                    ' error, which stops startup.
                    gConfigurazioneVersione.Logo16 = New Drawing.Icon(s + "\Logo16.ico")
                    gConfigurazioneVersione.Logo32 = New Drawing.Icon(s + "\Logo32.ico")
                    gConfigurazioneVersione.Logo48 = New Drawing.Icon(s + "\Logo48.ico")

                Catch ex As Exception

                    MSMsgBox(Txt_ConcatenaStringa("JSON Configurazione", ex.Message, vbNewLine, False), Nothing, MsgBoxStyle.Critical, Nothing)
                    ControlloVersione = False

                End Try


            End If

        End If

        If ControlloVersione Then

            Dim NP_PipeName As String
            Dim NP_ClientID As String
            Dim vis As Boolean

            ' Menu items are configured from the configuration just loaded, before any launcher
            ' contact. Most visibility rules depend only on which URLs are non-empty and on
            ' feature flags of the configuration.
            Me.Text = gConfigurazioneVersione.File.Nome
            mnuProdotto.Text = MainInstaller.Applicazione_GetNome()
            mnuProdotto.Image = MainInstaller.Applicazione_GetIcona16().ToBitmap
            mnuProdotto_www.Image = MainInstaller.Applicazione_GetIcona16().ToBitmap
            cmdIAF_DALRINIX.Text = "Download automatico fatture (SDI " & gConfigurazioneVersione.File.Nome & ")"

            Me.Icon = MainInstaller.Applicazione_GetIcona16
            ' The vis variable is reused for each group of related items, such as a menu entry and
            ' the separator after it, so the items in a group always show or hide together.
            vis = gConfigurazioneVersione.File.URL_Aggiornamenti <> ""
            mnuVerificaAggiornamenti.Visible = vis
            mnuSeparatorDopoVerificaAggiornamenti.Visible = vis
            vis = gConfigurazioneVersione.File.URL_Aggiornamenti <> ""
            mnuVerificaAggiornamentiADE.Visible = vis
            mnuSeparatorDopoVerificaADLLAde.Visible = vis
            vis = gConfigurazioneVersione.File.URL_SitoProdotto <> ""
            mnuProdotto_www.Visible = vis
            mnuProdotto_www.Text = "&Visita il sito del programma"
            vis = gConfigurazioneVersione.File.URL_PannelloUtente <> ""
            mnuPannelloOnline.Visible = vis
            mnuPannelloServiziOnline.Visible = vis
            vis = gConfigurazioneVersione.File.URL_Ticket <> ""
            cmdTicket.Visible = vis
            mnuPostalizzazione.Visible = True
            vis = gConfigurazioneVersione.IsMRDocVisibile
            mnuMisterDoc.Visible = vis
            mnuSeparatorDopoMRDoc.Visible = vis
            vis = gConfigurazioneVersione.IsPrivacyVisibile
            mnuInformativaPrivacy.Visible = vis
            vis = gConfigurazioneVersione.IsBackupOnlineVisibile
            mnuServizioBackupOnline.Visible = vis
            Me.ToolStripSeparator9.Visible = vis
            vis = gConfigurazioneVersione.IsOggettoGenericoVisibile
            mnuIAF_Informazioni.Visible = vis
            mnuDuvri.Visible = vis
            cmdImportaCityCloud.Visible = vis
            cmdImportaCityUp.Visible = vis
            mnuImportaSfera.Visible = vis
            mnuCSV_ImportaFatture.Visible = vis
            Me.ToolStripMenuItem33.Visible = vis
            mnuScaricaListaCFErrati.Visible = vis
            mnuServizioVMeet.Visible = vis
            mnuImportaMunifex.Visible = False
            mnuImportaPIGC.Visible = False
            mnuImportaBuffetti_DaCSV.Visible = False
            mnuImportaBuffetti_ElaboraSQL.Visible = True
            vis = True
            mnuImportaBuffetti_EsportaSQL.Visible = vis
            mnuImportaGestionaleCondominioCloud.Visible = vis
            Me.ToolStripMenuItem74.Visible = vis
            vis = gConfigurazioneVersione.IsSitoCondominialeVisibile
            mnuGecoonline.Visible = vis
            vis = gConfigurazioneVersione.IsLavoriSinistriVisibile
            SegnalazioniESchedeLavoriToolStripMenuItem.Visible = vis
            tbrSchedeLavori.Visible = vis
            vis = gConfigurazioneVersione.IsOggettoGenericoVisibile
            mnuSchedeLavori_Servizio.Visible = vis
            mnuSchedeLavori_Informazioni.Visible = vis
            Me.ToolStripMenuItem55.Visible = vis
            ' This group is visible only for one specific brand value of the configuration.
            vis = gConfigurazioneVersione.File.Versione = eBrand.GeCoMAX
            mnuAssistenza.Visible = vis
            cmdHelp.Visible = vis
            mnuServizioCondominio360.Visible = vis
            mnuServizioCondominio360NQT.Visible = vis
            mnuServizioPrivacyPlus.Visible = vis
            mnuServizioTBoard.Visible = vis
            Me.ToolStripMenuItem20.Visible = vis
            vis = gConfigurazioneVersione.File.URL_Facebook <> ""
            mnuProdotto_Facebook.Visible = vis

            NP_PipeName = ""
            NP_ClientID = ""
            ' When debugging, the command line is not parsed, so no pipe name is set and the
            ' launcher is never contacted. The services URL default is filled only for one brand.
            If MainController.IsDebugging Then

                Stop

                If gConfigurazioneVersione.File.Versione = eBrand.QuiCondominio AndAlso gConfigurazioneVersione.File.URL_Servizi = "" Then
                    gConfigurazioneVersione.File.URL_Servizi = "servizi.example"
                End If

            Else

                ' Arguments come as flag/value pairs. Index 0 is the executable path and matches
                ' no flag. After a match the value is read from the next slot and i is advanced so
                ' the value is not examined as a flag. For example, "--NPName X --NPClientID Y"
                ' sets both pipe fields.
                Dim CommandLineArgs As String() = Environment.GetCommandLineArgs()

                For i As Integer = 0 To CommandLineArgs.Length - 1
                    Dim s1 = CommandLineArgs(i).Trim
                    If s1 = "--NPName" Then
                        ' -NPName TheName
                        NP_PipeName = CommandLineArgs(i + 1).Trim
                        i = i + 1
                    ElseIf s1 = "--NPClientID" Then
                        ' -NPClientID GUID
                        NP_ClientID = CommandLineArgs(i + 1).Trim
                        i = i + 1
                    ElseIf s1 = "--LoginUser" Then
                        ' --LoginUser TheLogin
                        Login = CommandLineArgs(i + 1).Trim
                        i = i + 1
                    ElseIf s1 = "--LoginPassword" Then
                        ' --LoginPassword ThePassword
                        Password = CommandLineArgs(i + 1).Trim
                        i = i + 1
                    ElseIf s1 = "--CartellaCondivisa" Then
                        ' --CartellaCondivisa CartellaCondivisaImpostataInLauncher
                        CartellaCondivisaDaLauncher = CommandLineArgs(i + 1).Trim
                        i = i + 1
                    End If
                Next

            End If

            ' The launcher is contacted only when both the pipe name and the client ID were
            ' supplied. The form is disabled while .Result blocks the UI thread until the pipe
            ' request on the thread pool finishes.
            If NP_PipeName <> "" AndAlso NP_ClientID <> "" Then
                Debug.WriteLine("Richiedi server")
                Me.Enabled = False
                ControlloVersione = Task.Run(Function() NP_RichiediDatiServer(NP_PipeName, NP_ClientID)).Result
                If ControlloVersione Then
                    ' Incoming pipe messages are subscribed to only after the handshake succeeded.
                    ' A failed handshake shows the error and leaves the flag False.
                    AddHandler gMainNamedPipes.OnRicezioneMessaggio, AddressOf MainNamedPipes_RicezioneMessaggio
                Else
                    Dim m As String
                    m = "Errore durante l'apertura del programma, impossibile contattare " & gConfigurazioneVersione.File.NomeLauncher & ": " & gConfigurazioneVersione.File.Nome & " sarà terminato"
                    MSMsgBox(m, Nothing, MsgBoxStyle.Critical, Nothing)
                End If
                Me.Enabled = True
            End If

        End If

        ' Without a services configuration the program can only run with a connected launcher.
        ' When neither is present, startup stops with an explanatory message.
        If ControlloVersione AndAlso Not gConfigurazioneVersione.EsisteCRMServizi AndAlso Not gLauncherConnesso Then
            Dim m As String
            m = "Non è stato configurato il il gestore dei servizi e delle licenze: è necessario che " & gConfigurazioneVersione.File.Nome & " venga eseguito tramite " & gConfigurazioneVersione.File.NomeLauncher
            MSMsgBox(m, Nothing, MsgBoxStyle.Critical, Nothing)
            ControlloVersione = False
        End If

        If ControlloVersione Then

            Me.Visible = False

            mnuProdotto.Text = MainInstaller.Applicazione_GetNome()

            ' The controller receives this form as its main form before the database and login
            ' stages that follow.
            MainController.MainForm = Me

        End If


        '================================================
        ' Verifica del formato di ora/data controllata da 
        ' System Control Panel
        '================================================
        If ControlloVersione Then

            Try

                Dim formato_data_ora_corretto As Date

                ' The literal uses a day above 12 and an hour above 12. A month-first date order
                ' makes CDate throw or give a different value, and a 12-hour clock or a different
                ' separator makes the long time string differ. The mismatch throws
                ' FormatException, so both cases reach the same message.
                formato_data_ora_corretto = CDate("13/03/2022 13:49:29")
                If formato_data_ora_corretto.ToLongTimeString() <> "13:49:29" Then Throw New FormatException()

            Catch ex As Exception

                MsgBox("Il formato di data/ora impostato nel sistema non è corretto." & vbNewLine & vbNewLine _
                        & "Verificare che il formato data sia ""giorno/mese/anno""" & vbNewLine & vbNewLine _
                        & "Verificare che il formato ora sia impostato con" & vbNewLine _
                        & "  - separatore ""due punti"" tra ore e minuti" & vbNewLine _
                        & "  - non sia attiva la funzione che inserisce AM/PM" & vbNewLine & vbNewLine _
                        , MsgBoxStyle.Exclamation, MainInstaller.Applicazione_GetNome())

                ControlloVersione = False

            End Try

        End If

        ' The key is declared outside the Try so the Finally block can close it whatever happens.
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        ' The default is True, so the pgpass rename below is skipped when the registry cannot be
        ' read.
        Dim IgnoraCheckPGPass As Boolean = True
        Dim IgnoraCheckPasswordPostgres As Boolean = False


        If ControlloVersione Then

            Try

                Dim NomeChiave As String = "SOFTWARE\" & MainInstaller.Applicazione_GetNome()

                ' The key is opened writable under the current user and created when missing.
                ' PathUltimaEsecuzione is overwritten on every start.
                key = My.Computer.Registry.CurrentUser.OpenSubKey(NomeChiave, True)

                If key Is Nothing Then
                    key = My.Computer.Registry.CurrentUser.CreateSubKey(NomeChiave)
                End If

                If Not key Is Nothing Then

                    key.SetValue("PathUltimaEsecuzione", MainInstaller.Applicazione_GetPath)


                    ' Each option is seeded with the text "False" the first time, so the following
                    ' read always finds a value.
                    If key.GetValue("IgnoraCheckPGPass") Is Nothing Then
                        key.SetValue("IgnoraCheckPGPass", CStr(False))
                    End If


                    ' The stored text is compared case-insensitively with "true". Any other text,
                    ' including a malformed value, counts as False.
                    IgnoraCheckPGPass = CBool(CStr(key.GetValue("IgnoraCheckPGPass")).ToLower = "true")


                    If key.GetValue("IgnoraCheckPasswordPostgres") Is Nothing Then
                        key.SetValue("IgnoraCheckPasswordPostgres", CStr(False))
                    End If


                    IgnoraCheckPasswordPostgres = CBool(CStr(key.GetValue("IgnoraCheckPasswordPostgres")).ToLower = "true")

                End If

            Catch ex As Exception

                ' A registry error is shown and logged but does not clear the flag, so startup
                ' continues with the defaults set above.
                MSMsgBox("errore registro: " + ex.Message, Nothing, MsgBoxStyle.Information, Nothing)

                MainController.ScriviLog(TipoLog.Errore, "Accesso registro Windows", ex.Message, "", ex)

            Finally

                If key IsNot Nothing Then key.Close()

            End Try

            ' User management is enabled before Inizializza. When Inizializza fails, the Else
            ' branch further down shows the last installer message or a generic one.
            MainController.AttivaGestioneUtenti = True

            If Inizializza() Then
                If MainDB.ConnectionIsOpen Then

                    '2012-08-29
                    If GlobParametriComuniProgramma.AbilitaDebug AndAlso Not MainController.IsPCDorrezo Then
                        GlobParametriComuniProgramma.AbilitaDebug = False
                    End If

                    ' The payment menu is shown when the configuration enables it and the launcher
                    ' is connected, or for one studio flag, or while debugging.
                    gMostraPagoPA = ((gConfigurazioneVersione.File.AbilitaPagoPA AndAlso gLauncherConnesso) OrElse MainInstaller.AnagraficaStudio.Is149 OrElse MainController.IsDebugging())
                    mnuPagoPA.Visible = gMostraPagoPA
                    If MainController.IsDebugging AndAlso MainDB.DBName.ToLower = "renlenix" Then
                        Stop
                    End If

                    ' Both log files live in the application folder and are recreated each start.
                    ' A separator header with the current time is appended only when the matching
                    ' option is on.
                    gFileLogCache = MainInstaller.Applicazione_GetPath() & "\Cache.log"
                    gFileLogSQL = MainInstaller.Applicazione_GetPath() & "\SQL.log"
                    'Cancella sempre il file all'avvio del programma
                    FILE_Delete(gFileLogSQL, "", Nothing, "", True)
                    FILE_Delete(gFileLogCache, "", Nothing, "", True)

                    If GlobParametriComuniProgramma.AbilitaDebug Then
                        My.Computer.FileSystem.WriteAllText(gFileLogSQL, vbNewLine & "=====================" & vbNewLine & Date.Now & vbNewLine & "=====================" & vbNewLine & vbNewLine, True)
                    End If

                    If GlobParametriComuniProgramma.AbilitaLogCache Then
                        My.Computer.FileSystem.WriteAllText(gFileLogCache, vbNewLine & "=====================" & vbNewLine & Date.Now & vbNewLine & "=====================" & vbNewLine & vbNewLine, True)
                    End If

                    ' Any non-empty pgpass.conf is moved aside under the first free "file.NNN"
                    ' name in the same folder. For example, if file.000 and file.001 exist, j ends
                    ' at 2 and the file becomes file.002. Errors are ignored.
                    If Not IgnoraCheckPGPass Then

                        Try

                            Dim File As String
                            Dim FilePath0 As String
                            Dim NomeFile As String
                            Dim j As Short

                            FilePath0 = Environment.GetEnvironmentVariable("appdata") & "\postgresql\"
                            File = FilePath0 & "pgpass.conf"
                            j = 0
                            NomeFile = FilePath0 & "file." & j.ToString("000")

                            If FILE_EsisteNonVuoto(File) Then
                                Do While My.Computer.FileSystem.FileExists(NomeFile)
                                    j = CShort(j + 1)
                                    NomeFile = FilePath0 & "file." & j.ToString("000")
                                Loop

                                My.Computer.FileSystem.RenameFile(File, "file." & j.ToString("000"))
                            End If

                        Catch ex As Exception

                        End Try

                    End If

                    ' License checks are enabled only after the database connection is known to be
                    ' open.
                    MainController.AttivaControlloLicenze = True

                    ' With a demo license and no credentials from the command line, a fixed demo
                    ' account is used for the login below.
                    If MainGestoreServizi.GetLicenzaGeCo.IsLicenzaDemo AndAlso _
                        Login = "" AndAlso Password = "" Then
                        Login = "Admin"
                        Password = "Admin"
                    End If

                    INTERMEDIARI_Inizializza()

                    ' This block runs only when both the database user and its password are the
                    ' default name, compared case-insensitively, and the registry option does not
                    ' skip the check.
                    If Not IgnoraCheckPasswordPostgres AndAlso _
                            MainDB.DBNomeUtenteDB.ToLower = "postgres" AndAlso _
                            MainDB.DBPasswordUtente.ToLower = "postgres" Then

                        Dim CambioPassword As Boolean
                        Dim v As Version

                        CambioPassword = False

                        ' v is the threshold version that each recently used station is compared
                        ' against.
                        v = New Version(2, 24)

                        ' A station whose last access is not a date gets a sentinel date and is
                        ' skipped. Only stations seen in the last 30 days are compared, and any
                        ' comparison result other than Uguale or Avanzata sets CambioPassword and
                        ' ends the loop. For example, a station last seen 45 days ago is never
                        ' compared.
                        For Each PC As CGestoreServizi_LicenzaGeCo_Postazione In MainGestoreServizi.GetLicenzaGeCo.Dettagli
                            Dim _ultimoAccesso As Date
                            If IsDate(PC.UltimoAccesso) Then
                                _ultimoAccesso = CDate(PC.UltimoAccesso)
                            Else
                                _ultimoAccesso = New Date(1800, 1, 1)
                            End If

                            If _ultimoAccesso <> New Date(1800, 1, 1) AndAlso _
                                    DateDiff(DateInterval.Day, _ultimoAccesso, Today.Date) < 30 Then
                                Select Case IsVersioneArispettoAVersioneB(PC.VersioneProgramma, v.ToString, True, True)
                                    Case StatoVersioneApplicazione.Uguale, StatoVersioneApplicazione.Avanzata

                                    Case Else
                                        CambioPassword = True
                                        Exit For

                                End Select
                            End If
                        Next

                        ' CambioPassword True blocks the change. Otherwise the database password
                        ' is changed with SQL and saved to the settings file, the user is told to
                        ' restart, and the run is marked cancelled, which later clears the flag
                        ' and exits.
                        If Not CambioPassword Then

                            Dim Query As String = ""

                            Query = "ALTER USER postgres WITH PASSWORD '<POSTGRES_PASSWORD>'"
                            MainDB.EseguiSql(Query, "", True, True, False, Nothing, Nothing, True, "")

                            MainDB.DBPasswordUtente = "<POSTGRES_PASSWORD>"
                            MainController.SalvaParametriNelFileXMLIni(Nothing, "", Nothing)

                            MSMsgBox("Configurazione programma: operazione di verifica archivio completata con successo." + _
                                     vbNewLine + vbNewLine + "E' necessario riavviare il programma...", Nothing, MsgBoxStyle.Information, Nothing)

                            MainInstaller.EsecuzioneApplicazioneAnnullata = True

                        End If

                    End If

                    ' The password is set in this process's environment, where PostgreSQL client
                    ' tools started as child processes will find it.
                    Environment.SetEnvironmentVariable("PGPASSWORD", MainDB.DBPasswordUtente)

                    ' Login is skipped when the password change above cancelled the run.
                    If Not MainInstaller.EsecuzioneApplicazioneAnnullata Then

                        ' On IsDebuggingDorrezo or IsPCDorrezo machines, empty credentials are
                        ' replaced with a preset account.
                        If MainController.IsDebuggingDorrezo OrElse MainController.IsPCDorrezo Then
                            If Login = "" AndAlso Password = "" Then
                                Login = "Admin"
                                Password = "<DEV_PASSWORD>"
                            End If
                        End If


                        ' On a failed login the installer's last message is shown. Under a demo
                        ' license the user is still loaded by name, and that result decides the
                        ' flag. Otherwise startup stops.
                        If Not MainController.LogIn(Login, Password) Then

                            If MainInstaller.UltimoMessaggio <> "" Then
                                MSMsgBox(MainInstaller.UltimoMessaggio, Me, MsgBoxStyle.Exclamation, Nothing)
                            End If

                            If MainGestoreServizi.GetLicenzaGeCo.IsLicenzaDemo() Then
                                ControlloVersione = MainController.LinkUtenteCorrente.CaricaDalloUsername(Login, False)
                            Else
                                ControlloVersione = False
                            End If

                        End If

                    End If

                    ' This is the only place where the form becomes visible, after cancellation,
                    ' login and the Windows version check have all passed.
                    If MainInstaller.EsecuzioneApplicazioneAnnullata OrElse Not ControlloVersione Then
                        ControlloVersione = False
                    ElseIf Not CheckWindowVersion() Then
                        ControlloVersione = False
                    Else
                        Me.Visible = True
                    End If


                Else
                    ' A database that is not open after Inizializza stops startup without a
                    ' message from this method.
                    ControlloVersione = False
                End If

            Else

                If MainInstaller.UltimoMessaggio <> "" Then
                    MSMsgBox(MainInstaller.UltimoMessaggio, Nothing, MsgBoxStyle.Exclamation, Nothing)
                Else
                    MSMsgBox("Impossibile inizializzare correttamente l'applicazione, il programma verrà terminato", Nothing, MsgBoxStyle.Exclamation, Nothing)
                End If
                ControlloVersione = False

            End If

        End If

        ' This block runs whenever the launcher is connected, even if an earlier stage already
        ' cleared the flag. A shared folder passed by the launcher is stripped of quotes, stored
        ' as a local parameter, persisted, and then rechecked.
        If gLauncherConnesso Then

            If CartellaCondivisaDaLauncher <> "" Then
                Dim p = MainInstaller.GetParametroLocale("Cartelle", "CartellaCondivisa", True, False)
                p.ValorePath = CartellaCondivisaDaLauncher.Replace("""", "")
                MainController.ParametriLocali.Persisti(False, True, True, False, "")
                CartellaCondivisa_AggiornaCheck(CartellaCondivisa_GetParametroCheck, True)
            End If

            '2017-01-25
            If MainInstaller.AnagraficaStudio.IsDemo Then
                Dim EsitoNumeratoreDemo As Boolean = Task.Run(AddressOf NumeratoreDemo_AggiornaNumero).Result
            End If

            Dim Res As CEsitoOperazione(Of CMessaggioAggiornaConfigurazione)
            ' The launcher is notified and the method blocks on the result. An error reply stops
            ' startup.
            Res = Task.Run(AddressOf NP_RichiediAggiornamentoModificheApplicazioneCompletate).Result
            If Res.IsErrore Then
                ControlloVersione = False
            End If

        End If

        ' On failure the run is marked cancelled and Application.Exit is called. The process ends
        ' once this handler returns, and the form is never shown.
        If Not ControlloVersione Then

            MainInstaller.EsecuzioneApplicazioneAnnullata = True
            Application.Exit()

        Else

            ' The cursor stays hidden during the long setup below and is shown only around steps
            ' that may interact with the user.
            System.Windows.Forms.Cursor.Hide()

            tlsMain.Visible = True

            'Provo a caricare lo sfondo

            ' Sfondo predefinito
            NomeFileSfondoAlternativo = s & "\Sfondo.png"
            ' The PNG background from the version folder is tried first. The JPG is tried only
            ' when no background image was loaded.
            If FILE_EsisteNonVuoto(NomeFileSfondoAlternativo) Then

                CaricaSfondo(NomeFileSfondoAlternativo)

            End If

            ' Sfondo alternativo
            If Me.BackgroundImage Is Nothing Then

                NomeFileSfondoAlternativo = s & "\Sfondo.jpg"
                If FILE_EsisteNonVuoto(NomeFileSfondoAlternativo) Then

                    CaricaSfondo(NomeFileSfondoAlternativo)

                End If

            End If


            Dim NomeFileManuale As String = MainInstaller.Applicazione_GetPath() & "\manuale2010.pdf"
            Dim NomeFileManualeProgramma As String = MainInstaller.Applicazione_GetPath() & "\manualegecomax.pdf"

            Try

                ' The manual is normalised to the new name: the old file is deleted when the new
                ' one already exists, otherwise it is renamed. File errors are ignored.
                If My.Computer.FileSystem.FileExists(NomeFileManuale) Then

                    If My.Computer.FileSystem.FileExists(NomeFileManualeProgramma) Then
                        My.Computer.FileSystem.DeleteFile(NomeFileManuale)
                    Else
                        My.Computer.FileSystem.RenameFile(NomeFileManuale, "manualegecomax.pdf")
                    End If

                End If


            Catch ex As Exception

            End Try


            AggiornaTitoloFormMain()

            AggiornaLblCondominio()

            ' The runtime patch is skipped while debugging and on the machines flagged by the
            ' controller. The cursor is visible while it runs.
            If Not MainController.IsDebugging AndAlso Not MainController.IsPCDorrezo Then
                System.Windows.Forms.Cursor.Show()
                PatchInstallaRuntimeWebClient2()
                System.Windows.Forms.Cursor.Hide()
            End If

            ' Initialisation is flagged as complete before the remaining optional setup, so later
            ' steps here already run with it set.
            gProgrammaInizializzato = True

            'Patch
            mnuChiediALauncherDatilicenza.Visible = gLauncherConnesso
            mnuModelliAvvisi.Visible = MainController.IsDebugging OrElse MainInstaller.AnagraficaStudio.IsZalbelio
            cmdModelliAvvisi.Visible = MainController.IsDebugging OrElse MainInstaller.AnagraficaStudio.IsZalbelio
            Me.ToolStripMenuItem62.Visible = MainController.IsDebugging
            mnuImportaCSV_CondominioSicuro.Visible = True
            mnuAA6_CreaFileTelematico.Visible = MainController.IsDebugging OrElse MainInstaller.AnagraficaStudio.IsArchivioCAF
            mnuAA6_SeparatoreCreaFileTelematico.Visible = MainController.IsDebugging OrElse MainInstaller.AnagraficaStudio.IsArchivioCAF
            mnuBackupDati_FileTesto.Visible = MainController.IsDebugging
            mnuFiscali_DURC_Download.Visible = MainController.IsDebugging
            cmdTest.Visible = MainController.IsDebugging()
            cmdTest2.Visible = MainController.IsDebugging()
            cmdImporta.Visible = MainController.IsDebugging()
            cmdCatalogo.Visible = MainController.IsDebugging()
            cmdCatalogoTesti.Visible = MainController.IsDebugging()
            cmdImporta.Visible = MainController.IsDebugging()
            cmdSinteg.Visible = MainController.IsDebugging() Or MainInstaller.AnagraficaStudio.IsAlvevik Or MainInstaller.AnagraficaStudio.IsPugliese
            mnuImportaCassettoFiscaleDaAdE.Visible = MainController.IsDebugging()
            mnuConvertiBaioXml.Visible = MainController.IsDebugging() OrElse (MainInstaller.AnagraficaStudio.IsBaio Or MainInstaller.AnagraficaStudio.IsArchivioCAF)
            lblGestoreServizi.Visible = MainController.IsDebugging OrElse MainGestoreServizi.ServerTest
            mnuArxivar.Visible = MainInstaller.AnagraficaStudio.IsLANRIRIX Or MainInstaller.AnagraficaStudio.IsSiracusa

            mnuAllegati_SeparatoreArxivar.Visible = MainController.IsDebugging() _
                                  Or MainInstaller.AnagraficaStudio.IsLANRIRIX _
                                  Or MainInstaller.AnagraficaStudio.IsSiracusa
            cmdVotazioni.Visible = MainController.IsDebugging() Or (MainInstaller.AnagraficaStudio.CodiceCliente = "000164")
            ' Enabling connections is offered only when the database path is localhost, compared
            ' case-insensitively.
            mnuDatabase_AbilitaConnessioni.Enabled = (MainDB.DbPath.ToLower = "localhost")
            mnuFixPatch.Visible = MainController.IsDebugging()
            mnuCLPC_SeparatoreStatistiche.Visible = MainController.IsDebugging()
            mnuCLPC_StatisticheFileTelematici.Visible = MainController.IsDebugging()
            mnuCLPC_ImportaFileCSV.Visible = MainController.IsDebugging()
            mnuRiepilogoInviiCLPC.Visible = MainController.IsDebugging()
            mnuRiepilogoInviiCU.Visible = MainController.IsDebugging()
            mnuIAF_CAFGECO_F24.Visible = MainController.IsDebugging() OrElse MainInstaller.AnagraficaStudio.IsRenlenix
            ' v is reused as a Boolean for several unrelated groups of items below.
            Dim v = (MainController.IsDebugging() OrElse MainInstaller.AnagraficaStudio.IsArchivioCAF OrElse MainInstaller.AnagraficaStudio.IsZenvaNor)
            cmbRappresentanteFiscale.Visible = v
            cmdAnnullaRappresentanteFiscale.Visible = v

            AggiornaStatoGecoonline()

            AggiornaStatoPulsantiOpzionali()

            lblInformazioni.Text = ""

            mnuFatturazioneElettronica.Text = "Fatturazione Elettronica " & MainInstaller.Applicazione_GetNome()
            ' err is reused here only as a shared label prefix for the two download menu items.
            err = "Scarica e importa fatture"
            mnuIAF_FattureElettroniche_ScaricaEImportaADE.Visible = gConfigurazioneVersione.IsEFattVisibile
            mnuIAF_FattureElettroniche_ScaricaEImportaADE.Text = err & " (tramite ADE)"
            mnuIAF_FattureElettroniche_ScaricaEImportaTMAX.Visible = gConfigurazioneVersione.IsEFattVisibile
            mnuIAF_FattureElettroniche_ScaricaEImportaTMAX.Text = err & " (tramite " & MainInstaller.Applicazione_GetNome & ")"
            v = (gConfigurazioneVersione.File.URL_PannelloUtente <> "")
            mnuIAF_FattureElettroniche_CollegatiAlSito.Visible = v
            Me.ToolStripMenuItem69.Visible = v

            ' The system parameters in group 'PATCH' are loaded and passed to EseguiPatch together
            ' with the address-fix routine and its descriptive texts.
            Dim listaPatch1 As CPerCollection = New CPerCollection(True, Me, MainDB)
            listaPatch1.TipoScelta = eTipoSceltaCollection.Test
            listaPatch1.ListaCondizioni.AggiungiFiltro(
                "",
                "Gruppo",
                "=",
                "'PATCH'",
                "",
                True,
                " AND ",
                "",
                "",
                Nothing,
                Nothing)
            listaPatch1.CaricaElementi(GetType(CParametroSistema), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            EseguiPatch(Me, Nothing, Nothing, listaPatch1, True, False, AddressOf PatchEliminaIndirizziErratiPolizze, "Aggiornamento indirizzi polizze", "Installer", "Polizze", "Indirizzo")

            If MainInstaller.AnagraficaStudio.IsQuavetra Then
                cmdSituazionePersonale.ToolTipText = "Caricamento rate"
            End If

            ' The settings are loaded first, so the local-settings upgrade below runs only when
            ' the FileExe local parameter is assigned.
            MainArxivar.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
            If AssignedAndSet(MainInstaller.GetParametroLocale("Arxivar", "FileExe", False, False)) Then
                Patch_ArxivarUpgradeImpostazioniLocali(Me, Nothing)
            End If

            ' Lookup lists (postal codes, state codes, municipalities and tax-code homocodes) are
            ' loaded once at startup for later use.
            gListaCAP = INDIRIZZI_CaricaListaCAP()
            MainPostalizzazione.CaricaCodiciStati()

            ' The remote folder list is downloaded only when the ONL service is in use.
            If MainGestoreServizi.GetServizioPrincipale("ONL", True, False).InUso Then
                MainGecoonline.ScaricaElencoCartelle()
            End If

            MainGestoreFiscali.CaricaElencoComuni(False)
            MainGestoreFiscali.CaricaElencoCFOmocodici(False)

            ' Everything in this branch needs the services server. Without it, only the cursor is
            ' restored.
            If MainGestoreServizi.EsisteConnessioneConServer() Then

                Dim gfe As CGestoreFattureTelematiche

                gfe = New CGestoreFattureTelematiche

                ' Invoices are downloaded at startup only when the PC settings ask for it. The
                ' same settings decide whether one channel is excluded.
                If gfe.LinkImpostazioniPC.ScaricaAllAvvio Then
                    System.Windows.Forms.Cursor.Show()
                    IAF_Scarica(IAF_GetGestoriDaElaborare(True, gfe.LinkImpostazioniPC.ScaricaAllAvvio_EscludiADE), True, True)
                    System.Windows.Forms.Cursor.Hide()
                End If

                'Gli avvisi in calce alla form principale sono nascosti
                'lo spazio è occupato da gecoonline
                v = gConfigurazioneVersione.IsOggettoGenericoVisibile
                lblAvvisi.Visible = v

                Dim listaNotifiche As New CPerCollection(GetType(CNotifica), Nothing, Nothing)

                If v Then

                    Dim avvisi As New CAvvisiWeb

                    Dim DataMin As Date
                    ' The notices start from the last-seen date, but never earlier than three
                    ' months before today. A MinValue or older date is replaced by that limit.
                    DataMin = (Today.Date).AddMonths(-3)
                    avvisi.DataInizio = avvisi.GetVistiFinoA
                    If avvisi.DataInizio = Date.MinValue Or avvisi.DataInizio < DataMin Then avvisi.DataInizio = DataMin
                    avvisi.ServerTest = MainGestoreServizi.ServerTest

                    ' The label reads differently for zero, one or several notices. The timer and
                    ' the highlighted notifications are used only when there is at least one.
                    If avvisi.Avvisi.Count = 0 Then
                        lblAvvisi.Text = "Nessun nuovo avviso"
                    Else
                        If avvisi.Avvisi.Count = 1 Then
                            lblAvvisi.Text = "C'è un nuovo avviso!"
                        Else
                            lblAvvisi.Text = "Ci sono " & CStr(avvisi.Avvisi.Count) & " nuovi avvisi!"
                        End If

                        tmrAvvisi.Start()

                        listaNotifiche.AggiungiSottoCollezione(
                                          avvisi.GetNotificheInEvidenza(MainInstaller.AnagraficaStudio.IsQuatenex),
                                          True,
                                          False,
                                          False,
                                          True)
                    End If

                End If

                ' Outside demo licenses, a password whose expiry date is before today adds an
                ' expiry notification.
                If Not MainGestoreServizi.GetLicenzaGeCo.IsLicenzaDemo Then

                    If MainController.LinkUtenteCorrente.GetDataScadenzaPassword < Today.Date Then

                        listaNotifiche.AggiungiNuovo(
                                        MainController.LinkUtenteCorrente.CreaNotificaScadenzaPassord,
                                        -1,
                                        Nothing,
                                        True,
                                        Nothing,
                                        True)

                    End If

                End If

                System.Windows.Forms.Cursor.Show()
                ' The notification manager is opened only when at least one notification was
                ' collected.
                If listaNotifiche.Count > 0 Then
                    Dim gn As New CGestoreNotifiche
                    gn.Notifiche.AggiungiSottoCollezione(listaNotifiche, True, False, False, True)
                    gn.RichiamaModifica(Nothing, Nothing)
                End If

                ' The self-update check runs only without a launcher. The site is queried at most
                ' once a day through DataUltimoControllo, while the DLL check runs whenever update
                ' search is enabled.
                If Not gLauncherConnesso Then

                    Dim sp As New CServicePack

                    sp.Carica(TipoCaricamentoFigli.Delegato, Nothing, Nothing, False)

                    If sp.RicercaAggiornamenti Then

                        If sp.DataUltimoControllo < Date.Today Then

                            If sp.LeggiVersioneSuSito(True) Then

                                If sp.AggiornamentoNecessario(My.Application.Info.Version, sp.VersionePiùRecenteSuSito) Then

                                    If MSMsgBox("E' disponibile una nuova versione di " & MainInstaller.Applicazione_GetNome() & ": si desidera effettuare l'aggiornamento del programma" _
                                            & " o visionare le novità introdotte dalla versione " & sp.VersionePiùRecenteSuSito.ToString & "?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
                                        MostraServicePack(sp)
                                    End If

                                End If

                            End If

                        End If

                        VerificaVersioneDLLADE(True)

                    End If

                End If

            Else

                System.Windows.Forms.Cursor.Show()

            End If

            ' Visibility depends only on whether the birthday feature is released for everyone.
            mnuServizioCompleanni.Visible = MainCompleanniImpostazioni.RilasciatoPerTutti

        End If

    End Sub

End Class
