Imports Microsoft.Win32

Partial Public Class CMSInstaller
    Inherits CBaseInstaller

    ''' <summary>
    ''' Database name that both branches of InizializzaMainDb assign to MainDB.DBName, so the choice
    ''' of accounts never changes which database is opened.
    ''' </summary>
    Private Const NomeDefaultDB As String = "giac"

    Private Const NOME_FILE_POSTGRES_INSTALLER_32 As String = "postgresql-9.2.3-2-windows.exe"
    Private Const NOME_FILE_POSTGRES_INSTALLER_64 As String = "postgresql-9.2.3-2-windows-x64.exe"

    ''' <summary>
    ''' Executable file names in the form the remote-assistance methods take as pNomeProgramma: a
    ''' bare file name with extension, joined both to the application folder and to the download
    ''' URL.
    ''' </summary>
    Public NomeExeSupremo As String = "Supremo.exe"
    Public NomeExeLivecare As String = "LiveLet.exe"
    Public NomeExeRustDesk As String = "RustDesk.exe"

    ''' <summary>
    ''' Flag with no logic of its own; it starts False and changes only through the DBAppenaCreato
    ''' setter.
    ''' </summary>
    Private mDBAppenaCreato As Boolean = False
    Public Property DBAppenaCreato As Boolean
        Get
            Return mDBAppenaCreato
        End Get
        Set(ByVal value As Boolean)
            mDBAppenaCreato = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the local copy of pNomeProgramma with the one on the remote-assistance host. It
    ''' returns True only when FILE_Delete reports success and DownloadFile completes. Any exception
    ''' shows a critical message box and returns False.
    ''' </summary>
    Public Function ScaricaSoftwareAssistenzaRemota(pNomeProgramma As String, Optional pMostraMessaggioOK As Boolean = True) As Boolean
        Dim vPathScaricaExe As String = MainInstaller().Applicazione_GetPath() & "\" & pNomeProgramma
        Dim vURLScaricaExe As String = MainInstaller().Applicazione_GetURLAssistenzaRemota(True) & "/" & pNomeProgramma

        Try
            ' The old file is removed before downloading. If FILE_Delete returns False, nothing is
            ' downloaded and the method falls through to False without any message.
            If FILE_Delete(vPathScaricaExe, "", Nothing, "", True) Then
                My.Computer.Network.DownloadFile(vURLScaricaExe, vPathScaricaExe)
                If pMostraMessaggioOK Then
                    MSMsgBox("E' stata scaricata l'ultima versione disponibile di " & pNomeProgramma, Nothing, MsgBoxStyle.Information, Nothing)
                End If
                Return True
            End If
        Catch ex As Exception
            MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Critical, Nothing)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Copies the executable to a sibling named with a "_tmp" suffix, overwriting any earlier copy;
    ''' for example "LiveLet.exe" becomes "LiveLet_tmp.exe". Copy errors are swallowed and the temp
    ''' path is returned anyway, so the caller must check that the file exists, as
    ''' LanciaAssistenzaRemota does.
    ''' </summary>
    Public Function CreaExeTempAssistenzaRemota(pNomeProgramma As String) As String
        Dim vPathEXEIniziale As String = MainInstaller().Applicazione_GetPath() & "\" & pNomeProgramma
        Dim vPathEXETmp As String = MainInstaller().Applicazione_GetPath() & "\" & FILE_GetNomeSenzaEstensione(pNomeProgramma, False) & "_tmp.exe"

        Try
            My.Computer.FileSystem.CopyFile(vPathEXEIniziale, vPathEXETmp, True)
            Return vPathEXETmp
        Catch ex As Exception

        End Try

        Return vPathEXETmp
    End Function

    ''' <summary>
    ''' Makes sure the executable is present, downloading it once if it is missing or empty, then
    ''' starts the temporary copy. It returns True only when a process Id was obtained. Because the
    ''' copy is what runs, the original file is not held by the running process, so
    ''' ScaricaSoftwareAssistenzaRemota can later delete and replace it.
    ''' </summary>
    Public Function LanciaAssistenzaRemota(pNomeProgramma As String) As Boolean
        Dim vPathEXE As String = MainInstaller().Applicazione_GetPath() & "\" & pNomeProgramma
        If Not FILE_EsisteNonVuoto(vPathEXE) Then
            ScaricaSoftwareAssistenzaRemota(pNomeProgramma, True)
        End If

        ' Checked again after the download attempt. If the file is still missing or empty, the
        ' user gets the exclamation message naming the folder it was expected in.
        If FILE_EsisteNonVuoto(vPathEXE) Then
            Dim vProcessId As Integer = 0
            Try
                Dim vPathEXETmp As String = CreaExeTempAssistenzaRemota(pNomeProgramma)
                If My.Computer.FileSystem.FileExists(vPathEXETmp) Then
                    ' Process.Start returns Nothing when no new process is started. The With block
                    ' would then throw, and the Catch below reports that exception.
                    With System.Diagnostics.Process.Start(vPathEXETmp)
                        vProcessId = .Id
                    End With
                End If

                ' vProcessId stays 0 when the temporary copy does not exist, which leads to the
                ' "could not start" message.
                If vProcessId = 0 Then
                    MSMsgBox("Non è stato possibile avviare """ & pNomeProgramma & """, operazione annullata", Nothing, MsgBoxStyle.Critical, Nothing)
                Else
                    Return True
                End If
            Catch ex As Exception
                MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Critical, Nothing)
            End Try
        Else
            MSMsgBox("Il software per l'assistenza remota """ & pNomeProgramma & """ non è presente nella cartella """ & My.Computer.FileSystem.GetParentPath(vPathEXE) & """, operazione annullata", Nothing, MsgBoxStyle.Exclamation, Nothing)
        End If

        Return False
    End Function

    Public Function Applicazione_GetDNSName() As String
        Return "GIAC"
    End Function

    Public Function Applicazione_GetURLGestioneOnline(pServerTest As Boolean, Optional pIncludiHTTP As Boolean = True) As String
        Dim vStringa_http As String = IIf(pIncludiHTTP, "http://", "")

        If pServerTest Then
            Return vStringa_http & "192.168.0.250/condominio"
        Else
            Return vStringa_http & "www.gestioneonline.example"
        End If
    End Function

    Public Function Applicazione_GetURLPrivacyOnline(pServerTest As Boolean, Optional pIncludiHTTP As Boolean = True) As String
        Dim vStringa_http As String = IIf(pIncludiHTTP, "http://", "")

        If pServerTest Then
            Return vStringa_http & "192.168.0.250/condominioprivacy/geco"
        Else
            ' The production host comes from the version configuration file rather than from a
            ' literal in this method.
            Return vStringa_http & gConfigurazioneVersione.File.URL_Privacy
        End If
    End Function

    Public Function Applicazione_GetURLPostalizzazione(Optional pIncludiHTTP As Boolean = True) As String
        ' Result is an https prefix (optional), then the configured product site, then
        ' "/postalizzazione.php".
        Return IIf(pIncludiHTTP, "https://", "") & gConfigurazioneVersione.File.URL_SitoProdotto & "/postalizzazione.php"
    End Function

    Public Function Applicazione_GetURLServizi(Optional pIncludiHTTP As Boolean = True, Optional pServerTest As Boolean = False) As String
        Dim vStringa_http As String = ""

        If pServerTest Then
            vStringa_http = IIf(pIncludiHTTP, "http://", "")
        Else
            vStringa_http = IIf(pIncludiHTTP, "https://", "")
        End If

        If pServerTest Then
            Return vStringa_http & Applicazione_GetIndirizzoServerTest() & "/servizitmax"
        Else
            Return vStringa_http & gConfigurazioneVersione.File.URL_Servizi
        End If
    End Function

    ''' <summary>
    ''' pServerTest does not change the result; both branches build the same https address ending in
    ''' "/esterno".
    ''' </summary>
    Public Function Applicazione_GetURLStatistiche(Optional pIncludiHTTP As Boolean = True, Optional pServerTest As Boolean = False) As String
        Dim vStringa_http As String

        If pServerTest Then
            vStringa_http = IIf(pIncludiHTTP, "https://", "")

            Return vStringa_http & "statistiche.gestionale.example" & "/esterno"

        Else
            vStringa_http = IIf(pIncludiHTTP, "https://", "")

            Return vStringa_http & "statistiche.gestionale.example" & "/esterno"
        End If
    End Function

    ''' <summary>
    ''' Uses plain http in both cases; only the production address ends with a trailing slash.
    ''' </summary>
    Public Function Applicazione_GetURLOldFiscaliOnline(Optional pIncludiHTTP As Boolean = True, Optional pServerTest As Boolean = False) As String
        Dim vStringa_http As String = IIf(pIncludiHTTP, "http://", "")

        If pServerTest Then
            Return vStringa_http & "www.sviluppo.example/f24"
        Else
            Return vStringa_http & "www.gestionale.example/f24/"
        End If
    End Function

    Public Function Applicazione_GetPathTracciatiCSV() As String
        ' Path is built under the folder returned by Applicazione_GetPath, so it moves whenever
        ' the application folder moves.
        Return Applicazione_GetPath() & "\CSV\Tracciati importazione"
    End Function

    Public Function Applicazione_GetURLSitoProgramma(Optional pIncludiHTTP As Boolean = True, Optional pServerTest As Boolean = False, Optional pUsaGECOMAX As Boolean = True) As String
        ' pUsaGECOMAX chooses the scheme, "https" when True and "http" when False. pServerTest is
        ' not read.
        Return IIf(pIncludiHTTP, IIf(pUsaGECOMAX, "https", "http") & "://", "") & gConfigurazioneVersione.File.URL_SitoProdotto
    End Function

    Public Sub Applicazione_ApriCanaleYoutube()
        ' Process.Start with a URL hands it to the shell, which opens the default browser.
        System.Diagnostics.Process.Start("https://" & gConfigurazioneVersione.File.URL_YouTube)
    End Sub

    Public Function Applicazione_GetURLBignaminoSpotify(Optional pIncludiHTTPS As Boolean = True) As String
        Dim vURL As String = "open.spotify.com/show/EXAMPLE_SHOW_ID?si=EXAMPLE_SHARE_ID&nd=1"
        If pIncludiHTTPS Then vURL = "https://" & vURL

        Return vURL
    End Function

    Public Sub Applicazione_ApriBignaminoSpotify()
        Dim vURL As String = Applicazione_GetURLBignaminoSpotify(True)
        Web_OpenURL(vURL, Nothing, "")
    End Sub

    Public Function Applicazione_GetURLBignaminoSito(Optional pIncludiHTTPS As Boolean = True) As String
        Dim vURL As String = "www.guidacondominio.example"
        If pIncludiHTTPS Then vURL = "https://" & vURL

        Return vURL
    End Function

    Public Sub Applicazione_ApriBignaminoSito()
        Dim vURL As String = Applicazione_GetURLBignaminoSito(True)
        Web_OpenURL(vURL, Nothing, "")
    End Sub

    Public Sub Applicazione_ApriSitoManualiConfigurazione()
        ' The configuration-manual page is a fixed path appended to the same site address that
        ' Applicazione_GetURLBignaminoSito returns.
        Dim vURL As String = Applicazione_GetURLBignaminoSito(True) & "/project/configurazione-gestionale"
        Web_OpenURL(vURL, Nothing, "")
    End Sub

    Public Function Applicazione_GetURLFaq_Sito(Optional pIncludiHTTP As Boolean = True, Optional pServerTest As Boolean = False) As String
        ' The result depends only on pIncludiHTTP and the configured product site; pServerTest is
        ' not read.
        Return IIf(pIncludiHTTP, "https://", "") & gConfigurazioneVersione.File.URL_SitoProdotto & "/faq.php"
    End Function

    Public Sub ApriGestioneTicket()
        ' Demo licenses get a warning instead of the ticket panel, so ticket handling is reachable
        ' only with a real license.
        If Not MainInstaller.AnagraficaStudio.IsDemo Then
            MainGestoreServizi().ApriPannelloTicket()
        Else
            MainInstaller.AnagraficaStudio.MostraAvvisoNoOperazioneConLicenzaDemo("")
        End If
    End Sub

    Public Function Applicazione_GetURLFaq_Cerca(Optional pIncludiHTTP As Boolean = True, Optional pServerTest As Boolean = False) As String
        Return IIf(pIncludiHTTP, "https://", "") & gConfigurazioneVersione.File.URL_SitoProdotto & "/cercafaq.php"
    End Function

    Public Function Applicazione_GetURLAggiornamenti(Optional pIncludiHTTP As Boolean = True, Optional pUsaPercorsoFileTest As Boolean = False) As String
        Dim vStringa_http As String = IIf(pIncludiHTTP, "https://", "")

        If pUsaPercorsoFileTest Then
            Return vStringa_http & gConfigurazioneVersione.File.URL_AggiornamentiSuQuestaMacchina & "/versioni/test/" & MainInstaller.AnagraficaStudio.CodiceCliente
        Else
            Return vStringa_http & gConfigurazioneVersione.File.URL_AggiornamentiSuQuestaMacchina & "/versioni"
        End If
    End Function

    Public Function Applicazione_GetURLDllAdE(Optional pIncludiHTTP As Boolean = True) As String
        Dim vStringa_http As String = IIf(pIncludiHTTP, "https://", "")

        ' The brand decides the folder: GeCoMAX uses the "/versioni" subfolder and QuiCondominio
        ' uses the host root. Any other brand returns an empty string and, under a debugger,
        ' breaks into it first.
        If gConfigurazioneVersione.File.Versione = eBrand.GeCoMAX Then
            Return vStringa_http & gConfigurazioneVersione.File.URL_AggiornamentiSuQuestaMacchina & "/versioni"

        ElseIf gConfigurazioneVersione.File.Versione = eBrand.QuiCondominio Then
            Return vStringa_http & gConfigurazioneVersione.File.URL_AggiornamentiSuQuestaMacchina

        Else
            If MainController().IsDebugging Then
                System.Diagnostics.Debugger.Break()
            End If
            Return ""

        End If

    End Function

    Public Function Applicazione_GetURLAssistenzaRemota(Optional pIncludiHTTP As Boolean = True) As String
        Dim vStringa_http As String = IIf(pIncludiHTTP, "https://", "")

        ' Uses the same host as the updates, at its root. ScaricaSoftwareAssistenzaRemota appends
        ' "/" and the file name to this value.
        Return vStringa_http & gConfigurazioneVersione.File.URL_AggiornamentiSuQuestaMacchina
    End Function

    Public Function Applicazione_GetURLDocumenti(Optional pIncludiHTTP As Boolean = True) As String
        Dim vStringa_http As String = IIf(pIncludiHTTP, "https://", "")

        Return vStringa_http & gConfigurazioneVersione.File.URL_AggiornamentiSuQuestaMacchina & "/documenti"
    End Function

    ''' <summary>
    ''' Cached name of the detected report runtime; an empty value means it has not been found yet.
    ''' </summary>
    Private fCRDriversInstallato As String
    Public ReadOnly Property IsDriverCRInstallato As Boolean
        Get
            ' The registry is probed only while the cache is empty. After a successful find, later
            ' reads skip the registry, but a failed probe is repeated on every read.
            If fCRDriversInstallato = "" Then
                Try
                    Dim vBONode As RegistryKey
                    vBONode = Registry.LocalMachine.OpenSubKey("Software")
                    ' On a 64-bit system with no Wow6432Node subkey under Software, finding the
                    ' Crystal Reports key also sets MainController.ForzaCome32Bit. In every other
                    ' case only the cache is filled. Any registry exception leaves the cache
                    ' empty, so the property returns False.
                    If Not MainController.IsSystem32Bit Then
                        If Not Assigned(vBONode.OpenSubKey("Wow6432Node")) Then
                            If Assigned(vBONode.OpenSubKey("SAP BusinessObjects\Crystal Reports for .NET Framework 4.0")) Then
                                MainController.ForzaCome32Bit = True
                                fCRDriversInstallato = "Crystal Reports for .NET Framework 4.0"
                            End If
                        Else
                            If Assigned(vBONode.OpenSubKey("SAP BusinessObjects\Crystal Reports for .NET Framework 4.0")) Then
                                fCRDriversInstallato = "Crystal Reports for .NET Framework 4.0"
                            End If
                        End If
                    Else
                        If Assigned(vBONode.OpenSubKey("SAP BusinessObjects\Crystal Reports for .NET Framework 4.0")) Then
                            fCRDriversInstallato = "Crystal Reports for .NET Framework 4.0"
                        End If
                    End If

                Catch ex As Exception

                End Try

            End If
            Return fCRDriversInstallato <> ""
        End Get
    End Property

#Region "Gestione Anagrafica Studio"
    Private fAnagraficaStudio As CAnagraficaStudio
    Public Property AnagraficaStudio As CAnagraficaStudio
        Get
            ' Loaded from the database on first read. Assigning Nothing through the setter causes
            ' a reload on the next read.
            If Not Assigned(fAnagraficaStudio) Then
                fAnagraficaStudio = GetAnagraficaStudio()
            End If
            Return fAnagraficaStudio
        End Get
        Set(value As CAnagraficaStudio)
            fAnagraficaStudio = value
        End Set
    End Property

    ''' <summary>
    ''' Loads every CAnagraficaStudio record from MainDB and keeps the first one. When there are
    ''' none it returns a fresh, empty instance, never Nothing.
    ''' </summary>
    Public Function GetAnagraficaStudio() As CAnagraficaStudio
        Dim vAnagr As New CAnagraficaStudio
        Dim vListaAnagrafiche As New CPerCollection(True, Me, MainDB())
        vListaAnagrafiche.CaricaElementi(GetType(CAnagraficaStudio), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        If vListaAnagrafiche.Count > 0 Then vAnagr = CType(vListaAnagrafiche.Item(0), CAnagraficaStudio)
        Return vAnagr
    End Function
#End Region

#Region "Gestione PostgresDB"
    ''' <summary>
    ''' Copies port, host and the service and user credentials from MainDB into PostgresModelDB, but
    ''' points it at the "postgres" database. MainDB therefore has to be configured first, for
    ''' example by InizializzaMainDb. The method always returns True.
    ''' </summary>
    Public Function InizializzaPostgresDb(vCheckList As CheckedListBox, vLabel As Label, vProgressBar As ProgressBar) As Boolean
        PostgresModelDB().DBType = PerDbType.Postgres
        PostgresModelDB().DBName = "postgres"
        PostgresModelDB().DBPort = MainDB().DBPort
        PostgresModelDB().DbPath = MainDB().DbPath

        PostgresModelDB().DBNomeServizio = MainDB().DBNomeServizio
        PostgresModelDB().PasswordServizio = MainDB().PasswordServizio
        PostgresModelDB().DBAccountServizio = MainDB().DBAccountServizio
        PostgresModelDB().DBNomeUtenteDB = MainDB().DBNomeUtenteDB
        PostgresModelDB().DBPasswordUtente = MainDB().DBPasswordUtente

        Return True
    End Function
#End Region

    Private fListaModuli As Dictionary(Of String, Integer)
    Public ReadOnly Property ListaModuli As Dictionary(Of String, Integer)
        Get
            ' Created empty on first access, so the property never returns Nothing.
            If Not Assigned(fListaModuli) Then
                fListaModuli = New Dictionary(Of String, Integer)

            End If
            Return fListaModuli
        End Get
    End Property

    ''' <summary>
    ''' Fills MainDB with connection settings chosen from the running version and returns True. When
    ''' a checklist is supplied, the progress text is added to it already checked.
    ''' </summary>
    Public Function InizializzaMainDb(vCheckList As CheckedListBox, vLabel As Label, vProgressBar As ProgressBar) As Boolean
        If Assigned(vCheckList) Then
            If Assigned(vLabel) Then vLabel.Text = "Inizializzazione MAIN DB..."
            vCheckList.Items.Add(vLabel.Text, True)
            Application.DoEvents()
        End If

        ' Threshold version compared against Application.ProductVersion to decide which set of
        ' accounts is used.
        Dim vVersionePortMovimentata As String = "1.0.8.6"
        Dim vVersione As String = Application.ProductVersion
        Dim vPortaDB As String = "5432"
        ' 5432 is the PostgreSQL default port; when MainController.IsPCDorrezo() returns True,
        ' 5434 is used instead.
        If MainController.IsPCDorrezo() Then
            vPortaDB = "5434"
        End If

        ' Ottiene il tipo di database da utilizzare
        If IsVersioneArispettoAVersioneB(vVersione, vVersionePortMovimentata, False, True) = StatoVersioneApplicazione.Avanzata Then
            MainDB.DBType = PerDbType.Postgres
            MainDB.DBPort = vPortaDB
            MainDB.DBNomeServizio = "postgres"
            MainDB.PasswordServizio = "<DB_POSTGRES_PASSWORD>"
            MainDB.DBAccountServizio = "postgres"

            MainDB.DBName = NomeDefaultDB
            MainDB.DBNomeUtenteDB = "postgres"
            MainDB.DBPasswordUtente = "<DB_POSTGRES_PASSWORD>"
            MainDB.DbPath = "localhost"

        Else
            MainDB.DBType = PerDbType.Postgres
            MainDB.DBPort = vPortaDB
            MainDB.DBNomeServizio = "Ns_giac_1"
            MainDB.PasswordServizio = "<DB_SERVICE_PASSWORD>"
            MainDB.DBAccountServizio = "As_giac_1"
            MainDB.DBName = NomeDefaultDB
            MainDB.DBNomeUtenteDB = "us_giac_1"
            MainDB.DBPasswordUtente = "<DB_USER_PASSWORD>"
            MainDB.DbPath = "localhost"
        End If

        Return True
    End Function

    ''' <summary>
    ''' Inserts the step title at the top of the checklist, then appends ": OK" and ticks the item,
    ''' or appends ": FALLITO". Without a checklist the driver is never probed and the method
    ''' returns True.
    ''' </summary>
    Public Function VerificaPresenzaCrystalReport(vCheckList As CheckedListBox, vLabel As Label, vProgressBar As ProgressBar, ByRef vErrorCode As String) As Boolean
        Dim vRet As Boolean = True
        Dim vTitolo As String = "Verifica inizializzazione Report"
        Dim vIndex As Integer = 0

        If Assigned(vCheckList) Then
            vCheckList.Items.Insert(vIndex, vTitolo)
            vLabel.Text = vTitolo & " in corso..."
            Application.DoEvents()
        End If

        If Assigned(vCheckList) Then
            ' The index is found again by the title text. A value below zero means the inserted
            ' item could not be found, and an error box is shown.
            vIndex = vCheckList.Items.IndexOf(vTitolo)
            If vIndex < 0 Then MSMsgBox("Errore Index: " & vTitolo, Me, MsgBoxStyle.OkOnly, Nothing)
            If IsDriverCRInstallato Then
                vCheckList.Items(vIndex) &= ": OK"
                vCheckList.SetItemChecked(vIndex, True)
                vRet = True
            Else
                vCheckList.Items(vIndex) &= ": FALLITO"
                vRet = False
            End If
        End If

        Return vRet
    End Function

#Region "Parametri Locali"
    Public Overrides Function GetParametroLocale(pSottoGruppo As String, pProprietà As String, Optional pCreaSeMancante As Boolean = True, Optional vSalvaSubito As Boolean = False) As CParametroSistema
        ' Looks up an existing parameter whose Sotto_Gruppo and Nome_Proprieta equal the
        ' arguments, with both values quoted through MainDB.SqlString.
        Dim vListaElementi As CPerCollection = MainController.ParametriLocali.TrovaDalValoreDeiCampi("Sotto_Gruppo = " & MainDB.SqlString(pSottoGruppo) & _
                                                                                                      ";Nome_Proprieta = " & MainDB.SqlString(pProprietà), True, True, True)

        If vListaElementi.Count > 0 Then
            Dim vParam As CParametroSistema = CType(vListaElementi.Item(0), CParametroSistema)

            ' An existing "Cartelle" parameter with an empty path is filled with a default, and
            ' only that field is saved through SelfUpdate. The match is by substring, so a name
            ' such as "PathFlussiPagamentiF24Export" also gets the Documents folder.
            If vParam.ValorePath = "" Then
                Select Case pSottoGruppo
                    Case "Cartelle"
                        If pProprietà.IndexOf("FlussiPagamentiF24") > -1 Then
                            vParam.ValorePath = GetCartellaMyDocument()
                            vParam.getCampo("valore_path").SelfUpdate(False)
                        ElseIf pProprietà.IndexOf("FlussiDisposizioniPagamenti") > -1 Then
                            vParam.ValorePath = RegPathApplicazione & "\PAGGenerati"
                            vParam.getCampo("valore_path").SelfUpdate(False)
                        End If

                End Select
            End If
            Return vParam

        ElseIf pCreaSeMancante Then
            ' The new parameter is grouped under "Parametri locali" with NomeClasse set to the
            ' computer name, which keeps each machine's values separate.
            Dim vParam As New CParametroSistema

            vParam = New CParametroSistema
            vParam.Descrizione = pSottoGruppo
            Dim vSistema As String = "Parametri locali"
            vParam.Gruppo = vSistema
            vParam.NomeClasse = MainController.GetComputerName
            vParam.NomeOggetto = vSistema
            vParam.NomeProprietà = pProprietà
            vParam.SottoGruppo = pSottoGruppo

            ' Defaults are set per subgroup and property. Any combination not listed keeps the
            ' defaults of a new CParametroSistema, while every "Cartelle" property starts at the
            ' Documents folder.
            Select Case pSottoGruppo
                Case "Cartelle"
                    vParam.ValorePath = GetCartellaMyDocument()

                Case "Arxivar"
                    If pProprietà = "CartellaEsporta" Then
                        vParam.ValorePath = GetCartellaMyDocument()
                    ElseIf pProprietà = "FileExe" Then
                        vParam.ValorePath = MainInstaller.Applicazione_GetPath
                    End If

                Case "Performance"
                    If pProprietà = "VariazionePercentualeCache" Then
                        vParam.ValoreNumerico = 0
                    End If

                Case "CFattureStudio"
                    If pProprietà = "MostraRiferimentiRendiconto" Then
                        vParam.ValoreStringa = "S"
                    End If

                Case "Agenda"
                    If pProprietà = "SecondiCheckAlert" Then
                        vParam.ValoreNumerico = 30
                    End If

                Case "CRViewer_Esporta"
                    If pProprietà = "AvvisaSeAllegatiGiàPresenti" Then
                        vParam.ValoreBooleano = True
                    End If

                Case "Debug"
                    If pProprietà = "Abilita" Then
                        vParam.ValoreBooleano = False
                    ElseIf pProprietà = "OttimizzazioniTipo1" Then
                        vParam.ValoreBooleano = True
                    End If

                Case "Interfaccia"
                    If pProprietà = "FocusCodiceRicercaCondominio" Then
                        vParam.ValoreBooleano = True
                    End If

                Case "frmSottocapitolo"
                    If pProprietà = "ConfrontaImporti" Then
                        vParam.ValoreBooleano = True
                    End If

            End Select

            ' The new parameter is added to the in-memory ParametriLocali collection. It is
            ' written to the database here only when vSalvaSubito is True.
            MainController.ParametriLocali.AggiungiNuovo(vParam, -1, Nothing, True, Nothing, True)

            If vSalvaSubito Then
                vParam.Persisti(True, False, True, Nothing, False, True, True)
            End If
            Return vParam

        Else
            ' Returns Nothing only when the parameter is missing and pCreaSeMancante is False, so
            ' callers that pass False must handle Nothing.
            Return Nothing
        End If
    End Function
#End Region

End Class
