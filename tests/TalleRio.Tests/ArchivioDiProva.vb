Imports System.IO

' The program keeps its database manager, controller and installer in process-wide singletons (MainDB, MainController,
' MainInstaller) with one connection: the test collections run one after another, not side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test archive tallerio_prove_<process> on the local PostgreSQL, built fresh once per run by the program's own
''' staged installation (CMSInstaller.DoCompletaInstallazione, then EseguiInstallazioneAFasi), with the stage range in
''' the procedure's Start/End parameters as CompletaInstallazione passes them: from the first stage through the global
''' collections (connection from the XML ini, archive creation, structure of every class), and dropped at the end. The
''' outcome is kept for the tests to check.
''' </summary>
Public Class ArchivioDiProva
    Implements IDisposable

    ''' <summary>One archive per test process, so runs side by side on the same server do not build the same tables.</summary>
    Public Shared ReadOnly NOME_ARCHIVIO As String = "tallerio_prove_" & Process.GetCurrentProcess().Id

    Public ReadOnly Property InstallazioneRiuscita As Boolean
    Public ReadOnly Property MessaggioInstallazione As String
    Public ReadOnly Property CartellaIni As String

    Public Shared ReadOnly Property PasswordPostgres As String
        Get
            Dim lPwd As String = Environment.GetEnvironmentVariable("PGPASSWORD")
            Return If(String.IsNullOrEmpty(lPwd), "postgres", lPwd)
        End Get
    End Property

    Public Sub New()
        ' An archive left by an earlier run with the same process id is dropped first.
        EliminaArchivio()

        ' The installer reads the connection from the XML ini next to the program; here a folder of the test run.
        CartellaIni = Path.Combine(Path.GetTempPath(), "tallerio_prove_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(CartellaIni)
        File.WriteAllText(Path.Combine(CartellaIni, "MSInfoXMLIni.xml"),
                          "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
                          "<SoldeRia DB_Server=""localhost"" DB_Porta=""5432"" DB_Nome=""" & NOME_ARCHIVIO & """ DB_Utente=""postgres"" DB_Password=""" &
                          System.Security.SecurityElement.Escape(PasswordPostgres) & """ />")
        MainController.PathXMLIni = CartellaIni
        MainController.NomeFileXMLIni = "MSInfoXMLIni.xml"
        MainController.NomeFileXMLLog = "MSInfoXMLLog.xml"

        _InstallazioneRiuscita = Installa()
        _MessaggioInstallazione = MainInstaller.UltimoMessaggio
    End Sub

    ''' <summary>A start of the installation on this archive, through the global collections.</summary>
    Public Function Installa() As Boolean
        Dim lProcedura As New CPerProcedura(MainInstaller)
        lProcedura.ListaParametri("Start") = InstallStep.Inizio
        lProcedura.ListaParametri("End") = InstallStep.InizializzaCollezioniGlobali
        MainInstaller.DoCompletaInstallazione(lProcedura, Nothing, Nothing, Nothing)
        Return lProcedura.Risultato
    End Function

    ''' <summary>The log the installer and the framework wrote, for the failure messages.</summary>
    Public Function TestoLog() As String
        Dim lFile As String = Path.Combine(CartellaIni, "MSInfoXMLLog.xml")
        If Not File.Exists(lFile) Then Return ""
        Dim lTesto As String = File.ReadAllText(lFile)
        If lTesto.Length > 4000 Then lTesto = lTesto.Substring(lTesto.Length - 4000)
        Return lTesto
    End Function

    ''' <summary>Drops a test archive (by default this run's) on the server's model database.</summary>
    Friend Shared Sub EliminaArchivio(Optional pNome As String = Nothing)
        Dim lServer As New CGestoreDB
        lServer.DbPath = "localhost"
        lServer.DBPort = "5432"
        lServer.DBName = "postgres"
        lServer.DBNomeUtenteDB = "postgres"
        lServer.DBPasswordUtente = PasswordPostgres
        Try
            lServer.EseguiNonQuery("DROP DATABASE IF EXISTS " & If(pNome, NOME_ARCHIVIO) & " WITH (FORCE)")
        Finally
            lServer.Close()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MainDB.Close()
        PostgresModelDB().Close()
        EliminaArchivio()
        Try
            Directory.Delete(CartellaIni, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

<CollectionDefinition("Archivio")>
Public Class CollezioneArchivio
    Implements ICollectionFixture(Of ArchivioDiProva)
End Class
