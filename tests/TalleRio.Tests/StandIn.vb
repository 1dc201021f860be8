Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A stand-in program of stubs/ (services server, launcher) run with mono by a test, and stopped by it (Dispose kills
''' the process it started, by its id, and waits for it a bounded time).
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Processo As Process
    Public ReadOnly CartellaDati As String

    ''' <summary>Starts stubs/pNomeStub with mono; with pCasa as the home of it and of what it starts, when given.</summary>
    Public Sub New(pNomeStub As String, pArgomenti As String, Optional pCasa As String = Nothing)
        Dim vEseguibile As String = Path.Combine(CartellaRadice(), "stubs", pNomeStub, "bin", "Debug", "net48", pNomeStub & ".exe")
        If Not File.Exists(vEseguibile) Then Throw New FileNotFoundException("Stand-in non compilato (dotnet build TalleRio.sln)", vEseguibile)
        CartellaDati = Path.Combine(Path.GetTempPath(), "tallerio-test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(CartellaDati)
        Dim vInfo As New ProcessStartInfo("mono", """" & vEseguibile & """ " & pArgomenti & " --dati """ & CartellaDati & """")
        vInfo.UseShellExecute = False
        vInfo.RedirectStandardInput = True
        vInfo.RedirectStandardOutput = True
        vInfo.WorkingDirectory = CartellaDati
        If pCasa IsNot Nothing Then vInfo.EnvironmentVariables("HOME") = pCasa
        Processo = Process.Start(vInfo)
        AddHandler Processo.OutputDataReceived, AddressOf RigaRicevuta
        Processo.BeginOutputReadLine()
    End Sub

    ''' <summary>What the stand-in printed so far.</summary>
    Public ReadOnly Property Uscita As String
        Get
            SyncLock mUscita
                Return mUscita.ToString
            End SyncLock
        End Get
    End Property

    Private ReadOnly mUscita As New Text.StringBuilder

    Private Sub RigaRicevuta(sender As Object, e As DataReceivedEventArgs)
        If e.Data Is Nothing Then Exit Sub
        SyncLock mUscita
            mUscita.AppendLine(e.Data)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The services server stand-in on a free 127.0.0.1 port, ready to answer (its ping answered); started again on
    ''' another port (pTentativi times in all) when it ends at once: the port, free when chosen, was taken before it listened.
    ''' </summary>
    Public Shared Function AvviaServiziServer(ByRef pIndirizzo As String, Optional pTentativi As Integer = 3) As StandIn
        Dim vAscolto As New TcpListener(IPAddress.Loopback, 0)
        vAscolto.Start()
        Dim vPorta As Integer = CType(vAscolto.LocalEndpoint, IPEndPoint).Port
        vAscolto.Stop()
        pIndirizzo = "http://127.0.0.1:" & vPorta
        Dim vServer As New StandIn("ServiziServer", vPorta.ToString)
        Dim vLimite As Date = Now.AddSeconds(60)
        Do
            Try
                Using vClient As New WebClient
                    If vClient.DownloadString(pIndirizzo & "/servizi/ping.php").StartsWith("00|") Then Return vServer
                End Using
            Catch ex As WebException
                If vServer.Processo.HasExited AndAlso pTentativi > 1 Then
                    vServer.Dispose()
                    Return AvviaServiziServer(pIndirizzo, pTentativi - 1)
                End If
                If vServer.Processo.HasExited OrElse Now > vLimite Then
                    vServer.Dispose()
                    Throw New TimeoutException("Il server dei servizi sostitutivo non risponde su " & pIndirizzo, ex)
                End If
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Runs pCorpo with the program pointed at a services stand-in started for it, as customer pCodiceCliente whose only
    ''' service is pServizio; then puts back the version settings, the studio and the services catalogue, and stops the
    ''' stand-in. pCorpo gets the stand-in (its CartellaDati holds what it recorded).
    ''' </summary>
    Public Shared Sub ConCentroServizi(pCodiceCliente As String, pServizio As CCatalogo, pCorpo As Action(Of StandIn))
        Dim vConfigurazione As CConfigurazioneVersione = gConfigurazioneVersione
        Dim vStudio As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        Dim vIndirizzo As String = ""
        gConfigurazioneVersione = New CConfigurazioneVersione
        MainGestoreServizi.ServerTest = False
        MainGestoreServizi.ResetServizi()
        Dim vServer As StandIn = AvviaServiziServer(vIndirizzo)
        Try
            gConfigurazioneVersione.File.URL_Servizi = vIndirizzo
            MainInstaller.AnagraficaStudio = New CAnagraficaStudio With {.CodiceCliente = pCodiceCliente, .CodiceControlloOnline = "prova"}
            Dim vServizi As New CPerCollection(GetType(CCatalogo))
            vServizi.AggiungiNuovo(pServizio)
            MainDB.CollezioniGlobali("ServiziGeCo") = vServizi
            pCorpo(vServer)
        Finally
            MainDB.CollezioniGlobali.Remove("ServiziGeCo")
            gConfigurazioneVersione = vConfigurazione
            MainInstaller.AnagraficaStudio = vStudio
            MainGestoreServizi.ResetServizi()
            vServer.Dispose()
        End Try
    End Sub

    Friend Shared Function CartellaRadice() As String
        Dim vCartella As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do While vCartella IsNot Nothing AndAlso Not File.Exists(Path.Combine(vCartella.FullName, "TalleRio.sln"))
            vCartella = vCartella.Parent
        Loop
        If vCartella Is Nothing Then Throw New DirectoryNotFoundException("TalleRio.sln non trovato")
        Return vCartella.FullName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not Processo.HasExited Then
                Processo.Kill()
                Processo.WaitForExit(5000)
            End If
        Catch ex As InvalidOperationException
        End Try
        Processo.Dispose()
        Try
            Directory.Delete(CartellaDati, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
