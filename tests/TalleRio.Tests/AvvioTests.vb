Imports System.IO

''' <summary>
''' The program as a user starts it: TalleRio.exe (My.Application opening frmMain) run with mono from a copy of its
''' build folder, on the test display, against the services stand-in; frmMain's title tells what the start-up chain
''' reached (archive, licence state, logged-in user). Started by the launcher's stand-in, its call-in message opens the
''' person's form.
''' </summary>
<Collection("Archivio")>
Public Class AvvioTests

    ''' <summary>A copy of the program's build folder whose ini and configuration point at the archive and the stand-in.</summary>
    Private Shared Function CopiaProgramma(pArchivio As String, pIndirizzoServizi As String) As String
        Dim lOrigine As String = Path.Combine(StandIn.CartellaRadice(), "002_TalleRio", "src", "bin", "Debug", "net48")
        Dim lCopia As String = Path.Combine(Path.GetTempPath(), "tallerio-avvio-" & Guid.NewGuid.ToString("N"))
        For Each lFile As String In Directory.GetFiles(lOrigine, "*", SearchOption.AllDirectories)
            Dim lDestinazione As String = Path.Combine(lCopia, lFile.Substring(lOrigine.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(lDestinazione))
            File.Copy(lFile, lDestinazione)
        Next
        Dim lIni As String = Path.Combine(lCopia, "MSInfoXMLIni.xml")
        File.WriteAllText(lIni, Text.RegularExpressions.Regex.Replace(File.ReadAllText(lIni), "DB_Nome=""[^""]*""", "DB_Nome=""" & pArchivio & """"))
        Dim lConfigurazione As String = Path.Combine(lCopia, "data", "versione", "configurazione.json")
        File.WriteAllText(lConfigurazione, File.ReadAllText(lConfigurazione).Replace("http://127.0.0.1:18080", pIndirizzoServizi).Replace("""127.0.0.1:18080", """" & pIndirizzoServizi.Substring(7)))
        Return lCopia
    End Function

    ''' <summary>The names of the windows on the display that contain pTesto, waiting for one up to pSecondi.</summary>
    Private Shared Function AttendiFinestre(pTesto As String, pSecondi As Integer) As List(Of String)
        Dim lLimite As Date = Now.AddSeconds(pSecondi)
        Do
            Dim lNomi As New List(Of String)
            Dim lCerca As New ProcessStartInfo("xdotool", "search --name """ & pTesto & """ getwindowname %@")
            lCerca.UseShellExecute = False
            lCerca.RedirectStandardOutput = True
            Using lProcesso As Process = Process.Start(lCerca)
                Dim lUscita As String = lProcesso.StandardOutput.ReadToEnd()
                lProcesso.WaitForExit()
                lNomi.AddRange(lUscita.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
            End Using
            If lNomi.Count > 0 OrElse Now > lLimite Then Return lNomi
            Threading.Thread.Sleep(1000)
        Loop
    End Function

    ''' <summary>Ends every program started from the copy, and removes it.</summary>
    Private Shared Sub ChiudiProgramma(pCopia As String)
        Using lKill As Process = Process.Start("pkill", "-f """ & pCopia & """")
            lKill.WaitForExit()
        End Using
        Threading.Thread.Sleep(500)
        Try
            Directory.Delete(pCopia, True)
        Catch ex As IOException
        End Try
    End Sub

    <Fact>
    Public Sub IlProgrammaAvviatoSuUnArchivioVuotoArrivaAllaFinestraPrincipaleInDemo()
        Dim lArchivio As String = "tallerio_avvio_" & Process.GetCurrentProcess().Id
        Dim lIndirizzo As String = Nothing
        Using lServizi As StandIn = StandIn.AvviaServiziServer(lIndirizzo)
            Dim lCopia As String = CopiaProgramma(lArchivio, lIndirizzo)
            Try
                Dim lAvvio As New ProcessStartInfo("mono", """" & Path.Combine(lCopia, "TalleRio.exe") & """")
                lAvvio.UseShellExecute = False
                lAvvio.WorkingDirectory = lCopia
                lAvvio.EnvironmentVariables("MONO_IOMAP") = "all"
                Process.Start(lAvvio).Dispose()

                Dim lTitoli = AttendiFinestre("Licenza DEMO", 180)
                Assert.True(lTitoli.Count = 1, "frmMain non raggiunta: " & String.Join(" | ", AttendiFinestre(".", 0)))
                Assert.Contains("Archivio """ & lArchivio & """ su localhost(5432)", lTitoli(0))
                Assert.Contains("Utente connesso: Admin", lTitoli(0))
            Finally
                ChiudiProgramma(lCopia)
                ArchivioDiProva.EliminaArchivio(lArchivio)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub IlMessaggioDelLauncherApreLaSchedaDellaPersona()
        ' On a new archive the installer records the studio as the person with id 1.
        Dim lArchivio As String = "tallerio_launcher_" & Process.GetCurrentProcess().Id
        Dim lIndirizzo As String = Nothing
        Using lServizi As StandIn = StandIn.AvviaServiziServer(lIndirizzo)
            Dim lCopia As String = CopiaProgramma(lArchivio, lIndirizzo)
            Try
                Using lLauncher As New StandIn("Launcher", "--avvia """ & Path.Combine(lCopia, "TalleRio.exe") & """ --apri 1 --dopo 20")
                    Assert.Single(AttendiFinestre("Licenza DEMO", 180))
                    Dim lSchede = AttendiFinestre("SCHEDA STUDIO DEMO", 60)
                    Assert.True(lSchede.Count > 0, "Scheda non aperta; launcher: " & lLauncher.Uscita)
                    Assert.Contains("Inviato ApriListaAnagraficaUI: 1", lLauncher.Uscita)
                End Using
            Finally
                ChiudiProgramma(lCopia)
                ArchivioDiProva.EliminaArchivio(lArchivio)
            End Try
        End Using
    End Sub

End Class
