Imports MessaggiTrayGeco

''' <summary>
''' The program's side of the launcher pipe (DalriNixNamedPipes.CNamedPipesClient, NP_*/Launcher_* senders) against the
''' launcher stand-in, which answers but grants no licence.
''' </summary>
<Collection("Archivio")>
Public Class NamedPipesTests

    ''' <summary>
    ''' Used as seconds for awaited replies, and as 10 × 1000 = 10000 ms for the wait on the
    ''' unsolicited message.
    ''' </summary>
    Private Const SECONDI_ATTESA As Integer = 10

    ''' <summary>
    ''' The pipe name and the client Id reach the launcher as command-line arguments. Only a client
    ''' sending this same Id is accepted.
    ''' </summary>
    Private Shared Function AvviaLauncher(pNomePipe As String, pIdClient As Guid) As StandIn
        Return New StandIn("Launcher", "--NPName " & pNomePipe & " --NPClientID " & pIdClient.ToString)
    End Function

    <Fact>
    Public Async Function IlLauncherRispondeSullaPipeMaNonConcedeLicenze() As Task
        ' The global AnagraficaStudio is replaced for the test and restored in Finally.
        Dim vStudioPrecedente As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        Dim vStudio As New CAnagraficaStudio
        vStudio.CodiceCliente = "004711"
        MainInstaller.AnagraficaStudio = vStudio
        ' A fresh pipe name per test keeps runs from reaching each other's launcher.
        Dim vNomePipe As String = "TalleRioTest_" & Guid.NewGuid.ToString("N")
        Dim vIdClient As Guid = Guid.NewGuid
        Using vLauncher As StandIn = AvviaLauncher(vNomePipe, vIdClient)
            Try
                ' Connecting with the same Id given to the launcher succeeds and sets
                ' gLauncherConnesso.
                Assert.True(Await NP_RichiediDatiServer(vNomePipe, vIdClient.ToString))
                Assert.True(gLauncherConnesso)

                ' The demo counter is answered and kept by the launcher.
                Assert.True(Await NumeratoreDemo_AggiornaNumero())
                ' After the one update, the launcher's own data folder holds the counter "1".
                Assert.Equal("1", IO.File.ReadAllText(IO.Path.Combine(vLauncher.CartellaDati, "numeratore_demo.txt")).Trim)

                ' Licence data and workstation registration are refused.
                Dim vLicenza = Await gMainNamedPipes.InviaMessaggioEAttendiRisposta(Of CMessaggioDatiLicenza)(Launcher_InizializzaMessaggio(Of CMessaggioRichiestaDatiLicenza)(), SECONDI_ATTESA)
                Assert.True(vLicenza.IsErrore)
                Assert.Contains("Nessuna licenza", Launcher_GetTestoEsito(vLicenza))
                Assert.True((Await Launcher_RegistraPostazione()).IsErrore)

                ' A message the launcher sends on its own: the call pop-up that opens the people's forms.
                Dim vRicevuto As New TaskCompletionSource(Of CMessaggioNamedPipesBase)
                ' Only the first message received completes the task; TrySetResult ignores any
                ' later ones.
                AddHandler gMainNamedPipes.OnRicezioneMessaggio, Sub(m) vRicevuto.TrySetResult(m)
                ' The "apri 7,9" line on the launcher's standard input makes it push a message
                ' whose IdAnagrafica values are 7 and 9.
                vLauncher.Processo.StandardInput.WriteLine("apri 7,9")
                vLauncher.Processo.StandardInput.Flush()
                ' WhenAny returns whichever task ends first, so on timeout it returns the delay
                ' and Assert.Same fails rather than waiting forever.
                Assert.Same(vRicevuto.Task, Await Task.WhenAny(vRicevuto.Task, Task.Delay(SECONDI_ATTESA * 1000)))
                Dim vMessaggio As CMessaggioNamedPipesBase = vRicevuto.Task.Result
                Assert.Equal(TipoMessaggioEnum.ApriListaAnagraficaUI, vMessaggio.Action)
                Dim vDati = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ClassiDati.CDatiRicezioneChiamataVoip)(vMessaggio.Dati)
                Assert.Equal({7, 9}, vDati.Anagrafiche.Select(Function(a) a.IdAnagrafica))
            Finally
                ' The pipe and the connection flag are globals. They are reset so later tests
                ' start disconnected.
                If gMainNamedPipes IsNot Nothing Then gMainNamedPipes.Chiudi()
                gMainNamedPipes = Nothing
                gLauncherConnesso = False
                MainInstaller.AnagraficaStudio = vStudioPrecedente
            End Try
        End Using
    End Function

    <Fact>
    Public Async Function IlLauncherRifiutaUnClientSconosciuto() As Task
        Dim vNomePipe As String = "TalleRioTest_" & Guid.NewGuid.ToString("N")
        Using vLauncher As StandIn = AvviaLauncher(vNomePipe, Guid.NewGuid)
            Try
                ' A client Id other than the launcher's is refused. gMainNamedPipes is still set
                ' afterwards, since IsConnesso is read on it.
                Assert.False(Await NP_RichiediDatiServer(vNomePipe, Guid.NewGuid.ToString))
                Assert.False(gLauncherConnesso)
                Assert.False(gMainNamedPipes.IsConnesso)
            Finally
                ' Globals are cleared here without calling Chiudi.
                gMainNamedPipes = Nothing
                gLauncherConnesso = False
            End Try
        End Using
    End Function

End Class
