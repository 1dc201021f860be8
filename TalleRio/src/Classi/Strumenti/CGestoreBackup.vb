Imports System.IO

''' <summary>
''' Backup and restore of the archive with PostgreSQL's own tools (pg_dump / pg_restore, found on the PATH or in
''' the folder of the "cartella_programmi_postgres" setting), the settings of the automatic backup (kept as system
''' parameters) and the optional online backup, which sends the local archive to the services server and is
''' allowed only by the licence of the "BAK" service.
''' </summary>
Public Class CGestoreBackup
    Inherits CSetDiParametri

    Public Const CODICE_SERVIZIO_BACKUP As String = "BAK"

    Public Enum eTipoBackup
        eTB_Locale = 0
        eTB_Online = 1
    End Enum

    ''' <summary>Compresso: pg_dump's custom format (restored by pg_restore); Testo: plain SQL.</summary>
    Public Enum eTipoFileBackupPostgres
        eTFB_Compresso = 0
        eTFB_Testo = 1
    End Enum

    ''' <summary>Set while the manager runs a backup (the user's, or the automatic one at close), not a restore.</summary>
    Public Property OperazioneBackUp As Boolean
    ''' <summary>Messages of the backup are shown to the user.</summary>
    Public Property ParametroBackup_Verboso As Boolean
    ''' <summary>The file of the last local backup, without the ".zip" of its archive.</summary>
    Public Property PercorsoFileBackup As String = ""
    Public Property UltimoMessaggio As String = ""

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni backup"
        ElencoCampi.CreaEAggiungiCampo("cartella_backup", PerFieldType.ftPath, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("cartella_programmi_postgres", PerFieldType.ftPath, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("backup_automatico", PerFieldType.ftStrBool, 1, False, True, "S")
        ElencoCampi.CreaEAggiungiCampo("giorni_backup_locale", PerFieldType.ftInteger, 0, False, True, 1)
        ElencoCampi.CreaEAggiungiCampo("numero_backup_da_conservare", PerFieldType.ftInteger, 0, False, True, 10)
        ElencoCampi.CreaEAggiungiCampo("data_ultimo_backup_locale", PerFieldType.ftDateTime, 0, False, True, Nothing)
        ElencoCampi.CreaEAggiungiCampo("data_ultimo_backup_online", PerFieldType.ftDateTime, 0, False, True, Nothing)
        Me.Carica()
    End Sub

    Public Overrides Function GetValoreChiave() As String
        Return "Backup"
    End Function

    Public Overrides Sub Annulla(vSender As Object)
        MainController.ChiudiForm(Me)
    End Sub

    Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)
    End Sub

#Region "Impostazioni"

    Public Property CartellaBackup As String
        Get
            Dim lCartella As String = getCampo("cartella_backup").AsString
            If lCartella = "" Then lCartella = Path.Combine(GetCartellaMyDocument(), "Backup")
            Return lCartella
        End Get
        Set(value As String)
            getCampo("cartella_backup").AsString = value
        End Set
    End Property

    Public Property CartellaProgrammiPostgres As String
        Get
            Return getCampo("cartella_programmi_postgres").AsString
        End Get
        Set(value As String)
            getCampo("cartella_programmi_postgres").AsString = value
        End Set
    End Property

    Public Property BackupAutomatico As Boolean
        Get
            Return getCampo("backup_automatico").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("backup_automatico").AsBoolean = value
        End Set
    End Property

    Public Property GiorniBackupLocale As Integer
        Get
            Return getCampo("giorni_backup_locale").AsInteger
        End Get
        Set(value As Integer)
            getCampo("giorni_backup_locale").AsInteger = value
        End Set
    End Property

    Public Property NumeroBackupDaConservare As Integer
        Get
            Return getCampo("numero_backup_da_conservare").AsInteger
        End Get
        Set(value As Integer)
            getCampo("numero_backup_da_conservare").AsInteger = value
        End Set
    End Property

    Public Property DataUltimoBackupLocale As Date
        Get
            Return getCampo("data_ultimo_backup_locale").AsDateTime
        End Get
        Set(value As Date)
            getCampo("data_ultimo_backup_locale").AsDateTime = value
        End Set
    End Property

    ''' <summary>Date of the last online backup made from any workstation (Date.MinValue: never).</summary>
    Public Function GetDataUltimoBackupOnlineGlobale() As Date
        Dim lData As Date = getCampo("data_ultimo_backup_online").AsDateTime
        If lData.Year < 1900 Then Return Date.MinValue
        Return lData
    End Function

    ''' <summary>The principal service of the online backup (made from the catalogue when the licence lacks it).</summary>
    Public Function GetServizio() As CGestoreServizi_Principale
        Return MainGestoreServizi.GetServizioPrincipale(CODICE_SERVIZIO_BACKUP, True, False)
    End Function

#End Region

#Region "Backup"

    ''' <summary>
    ''' Local: when the automatic backup is on and the days of the interval have passed since the last one. Online: when the service may be used on this
    ''' workstation and the days of the local parameter Backup/GiorniOnline have passed; with
    ''' pChiediConferma the user confirms.
    ''' </summary>
    Public Function IsBackUpDaEseguire(pTipo As eTipoBackup, Optional pMostraAvviso As Boolean = False, Optional pChiediConferma As Boolean = True) As Boolean
        If pTipo = eTipoBackup.eTB_Locale Then
            If Not BackupAutomatico Then Return False
            Dim lUltimo As Date = DataUltimoBackupLocale
            If lUltimo.Year < 1900 Then Return True
            Return DateDiff(DateInterval.Day, lUltimo.Date, Today) >= Math.Max(GiorniBackupLocale, 0)
        End If

        If Not gConfigurazioneVersione.IsBackupOnlineVisibile Then Return False
        If GetServizio() Is Nothing Then Return False
        If Not MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, CODICE_SERVIZIO_BACKUP, pMostraAvviso, False, Nothing, False, "BACKUP REMOTO") Then Return False
        Dim lGiorni As Integer = CInt(MainInstaller.GetParametroLocale("Backup", "GiorniOnline").ValoreNumerico)
        Dim lUltimoOnline As Date = GetDataUltimoBackupOnlineGlobale()
        If lUltimoOnline <> Date.MinValue AndAlso DateDiff(DateInterval.Day, lUltimoOnline.Date, Today) < Math.Max(lGiorni, 1) Then Return False
        If pChiediConferma Then
            Return MSMsgBox("Eseguire ora il backup remoto dell'archivio?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes
        End If
        Return True
    End Function

    ''' <summary>The program of PostgreSQL pNome (pg_dump, pg_restore, psql) with its folder when set.</summary>
    Public Function GetEseguibilePostgres(pNome As String) As String
        If CartellaProgrammiPostgres <> "" Then
            For Each lNome As String In {pNome, pNome & ".exe"}
                Dim lFile As String = Path.Combine(CartellaProgrammiPostgres, lNome)
                If File.Exists(lFile) Then Return lFile
            Next
        End If
        Return pNome
    End Function

    ''' <summary>Runs a PostgreSQL program on the archive's server; pErrore gets its error output.</summary>
    Private Function EseguiProgrammaPostgres(pNome As String, pArgomenti As String, ByRef pErrore As String) As Boolean
        Dim lInfo As New ProcessStartInfo(GetEseguibilePostgres(pNome))
        lInfo.Arguments = "-h " & ArgomentoQuotato(MainDB.DbPath) & " -p " & ArgomentoQuotato(MainDB.DBPort) & " -U " & ArgomentoQuotato(MainDB.DBNomeUtenteDB) & " " & pArgomenti
        lInfo.UseShellExecute = False
        lInfo.CreateNoWindow = True
        lInfo.RedirectStandardError = True
        lInfo.RedirectStandardOutput = True
        lInfo.EnvironmentVariables("PGPASSWORD") = MainDB.DBPasswordUtente
        Try
            Using lProcesso As Process = Process.Start(lInfo)
                Dim lUscitaErrore As Task(Of String) = lProcesso.StandardError.ReadToEndAsync()
                lProcesso.StandardOutput.ReadToEnd()
                lProcesso.WaitForExit()
                pErrore = lUscitaErrore.Result
                Return lProcesso.ExitCode = 0
            End Using
        Catch ex As Exception
            pErrore = pNome & ": " & ex.Message
            Return False
        End Try
    End Function

    Private Shared Function ArgomentoQuotato(pTesto As String) As String
        Return """" & If(pTesto, "").Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' Dumps the archive into the backup folder (file "&lt;database&gt;_yyyyMMdd_HHmmss.backup", or ".sql" for plain
    ''' text), packs it into "&lt;file&gt;.zip", keeps only the newest NumeroBackupDaConservare archives and records the
    ''' date. PercorsoFileBackup is the file made.
    ''' </summary>
    Public Function DoBackupLocale(pTipoFile As eTipoFileBackupPostgres, pMostraAttesa As Boolean, pMostraEsito As Boolean) As Boolean
        Dim lCartella As String = CartellaBackup
        Dim lEsito As Boolean = False
        Dim lErrore As String = ""
        Dim lAttesa As frmAttesa = Nothing
        Try
            Directory.CreateDirectory(lCartella)
            Dim lEstensione As String = If(pTipoFile = eTipoFileBackupPostgres.eTFB_Compresso, ".backup", ".sql")
            Dim lFile As String = Path.Combine(lCartella, MainDB.DBName & "_" & Now.ToString("yyyyMMdd_HHmmss") & lEstensione)
            If pMostraAttesa Then
                lAttesa = New frmAttesa
                lAttesa.Mostra("Backup dell'archivio in corso...", "")
            End If
            Dim lFormato As String = If(pTipoFile = eTipoFileBackupPostgres.eTFB_Compresso, "-Fc", "-Fp --clean --if-exists")
            lEsito = EseguiProgrammaPostgres("pg_dump", lFormato & " -f " & ArgomentoQuotato(lFile) & " " & ArgomentoQuotato(MainDB.DBName), lErrore)
            If lEsito Then
                Using lZip As New Ionic.Zip.ZipFile
                    lZip.AddFile(lFile, "")
                    lZip.Save(lFile & ".zip")
                End Using
                File.Delete(lFile)
                PercorsoFileBackup = lFile
                DataUltimoBackupLocale = Now
                Persisti(True, False)
                EliminaBackupVecchi(lCartella)
            End If
        Catch ex As Exception
            lEsito = False
            lErrore = ex.Message
        Finally
            If lAttesa IsNot Nothing Then lAttesa.Close()
        End Try

        If lEsito Then
            UltimoMessaggio = "Backup eseguito: " & PercorsoFileBackup & ".zip"
            MainController.ScriviLog(TipoLog.Notifica, UltimoMessaggio, "Backup")
        Else
            UltimoMessaggio = "Backup non riuscito"
            MainController.ScriviLog(TipoLog.Errore, UltimoMessaggio, lErrore, "Backup")
        End If
        If pMostraEsito AndAlso (ParametroBackup_Verboso OrElse Not lEsito) Then
            MSMsgBox(UltimoMessaggio & If(lEsito, "", vbCrLf & vbCrLf & lErrore), Nothing, If(lEsito, MsgBoxStyle.Information, MsgBoxStyle.Critical), Nothing)
        End If
        Return lEsito
    End Function

    Private Sub EliminaBackupVecchi(pCartella As String)
        If NumeroBackupDaConservare <= 0 Then Exit Sub
        Dim lFile = New DirectoryInfo(pCartella).GetFiles(MainDB.DBName & "_*.zip").OrderByDescending(Function(f) f.LastWriteTimeUtc).Skip(NumeroBackupDaConservare)
        For Each lVecchio As FileInfo In lFile
            Try
                lVecchio.Delete()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sends the local archive pPercorsoFileLocale (made now when empty) to the services server, if the
    ''' licence of the backup service allows it; the date is recorded for every workstation.
    ''' </summary>
    Public Function DoBackupOnline(pTipoFile As eTipoFileBackupPostgres, pPercorsoFileLocale As String, pMostraEsito As Boolean) As Boolean
        If Not MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, CODICE_SERVIZIO_BACKUP, pMostraEsito, False, Nothing, False, "BACKUP REMOTO") Then Return False
        If pPercorsoFileLocale = "" OrElse Not File.Exists(pPercorsoFileLocale) Then
            If Not DoBackupLocale(pTipoFile, True, False) Then Return False
            pPercorsoFileLocale = PercorsoFileBackup & ".zip"
        End If
        Dim lErrore As String = ""
        Dim lEsito As Boolean
        Try
            Using lClient As New System.Net.WebClient
                lClient.QueryString.Add("cliente", MainInstaller.AnagraficaStudio.CodiceCliente)
                lClient.UploadFile(MainGestoreServizi.GetURLBase(True) & "/upload_backup.php", pPercorsoFileLocale)
            End Using
            lEsito = True
        Catch ex As Exception
            lErrore = ex.Message
        End Try
        If lEsito Then
            getCampo("data_ultimo_backup_online").AsDateTime = Now
            Persisti(True, False)
            UltimoMessaggio = "Backup remoto eseguito"
        Else
            UltimoMessaggio = "Backup remoto non riuscito"
            MainController.ScriviLog(TipoLog.Errore, UltimoMessaggio, lErrore, "Backup")
        End If
        If pMostraEsito Then MSMsgBox(UltimoMessaggio & If(lEsito, "", vbCrLf & vbCrLf & lErrore), Nothing, If(lEsito, MsgBoxStyle.Information, MsgBoxStyle.Critical), Nothing)
        Return lEsito
    End Function

#End Region

#Region "Ripristino"

    ''' <summary>
    ''' Restores the archive from a backup made by DoBackupLocale (".zip", ".backup" or ".sql"): the connection
    ''' is closed, pg_restore (or psql for plain SQL) replaces the archive's objects.
    ''' </summary>
    Public Function DoRestore(pFile As String, ByRef pErrore As String) As Boolean
        Dim lCartellaTemp As String = ""
        Try
            Dim lFile As String = pFile
            If pFile.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) Then
                lCartellaTemp = Path.Combine(Path.GetTempPath(), "ripristino_" & Guid.NewGuid.ToString("N"))
                Using lZip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(pFile)
                    lZip.ExtractAll(lCartellaTemp)
                End Using
                lFile = Directory.GetFiles(lCartellaTemp).FirstOrDefault()
                If lFile Is Nothing Then
                    pErrore = "L'archivio non contiene un backup"
                    Return False
                End If
            End If
            MainDB.Close()
            If lFile.EndsWith(".sql", StringComparison.OrdinalIgnoreCase) Then
                Return EseguiProgrammaPostgres("psql", "-v ON_ERROR_STOP=1 -f " & ArgomentoQuotato(lFile) & " " & ArgomentoQuotato(MainDB.DBName), pErrore)
            End If
            Return EseguiProgrammaPostgres("pg_restore", "--clean --if-exists --no-owner -d " & ArgomentoQuotato(MainDB.DBName) & " " & ArgomentoQuotato(lFile), pErrore)
        Catch ex As Exception
            pErrore = ex.Message
            Return False
        Finally
            If lCartellaTemp <> "" Then
                Try
                    Directory.Delete(lCartellaTemp, True)
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' From the restore menu item, the restore window: the user picks a backup, confirms, the archive is restored
    ''' and the program is closed (the data in memory are those before the restore). Otherwise the settings editor.
    ''' </summary>
    Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        ' Opened from the restore menu item (frmMain.DoRestore): the restore; otherwise the settings editor.
        Dim lVoce As ToolStripItem = TryCast(vCallerObject, ToolStripItem)
        If lVoce Is Nothing OrElse Not lVoce.Name.StartsWith("mnuRipristino", StringComparison.OrdinalIgnoreCase) Then
            Return MyBase.RichiamaModificaModale(vSender, vCallerObject)
        End If
        Using lDialogo As New OpenFileDialog
            lDialogo.Title = "Selezionare il backup da ripristinare"
            lDialogo.Filter = "Backup (*.zip;*.backup;*.sql)|*.zip;*.backup;*.sql|Tutti i file|*.*"
            If Directory.Exists(CartellaBackup) Then lDialogo.InitialDirectory = CartellaBackup
            If lDialogo.ShowDialog() <> DialogResult.OK Then Return False
            If MSMsgBox("Tutti i dati attuali dell'archivio """ & MainDB.DBName & """ saranno sostituiti da quelli del backup:" & vbCrLf & lDialogo.FileName & vbCrLf & vbCrLf & "Proseguire?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, Nothing) <> MsgBoxResult.Yes Then Return False
            Dim lErrore As String = ""
            Dim lAttesa As New frmAttesa
            lAttesa.Mostra("Ripristino dell'archivio in corso...", "")
            Dim lEsito As Boolean = DoRestore(lDialogo.FileName, lErrore)
            lAttesa.Close()
            If lEsito Then
                MSMsgBox("Ripristino eseguito: il programma sarà chiuso", Nothing, MsgBoxStyle.Information, Nothing)
                MainInstaller.EsecuzioneApplicazioneAnnullata = True
                If MainController.MainForm IsNot Nothing Then MainController.MainForm.Close()
            Else
                MainController.ScriviLog(TipoLog.Errore, "Ripristino non riuscito", lErrore, "Backup")
                MSMsgBox("Ripristino non riuscito" & vbCrLf & vbCrLf & lErrore, Nothing, MsgBoxStyle.Critical, Nothing)
            End If
            Return lEsito
        End Using
    End Function

#End Region

End Class
