Imports System.IO

''' <summary>
''' The program as a user starts it: TalleRio.exe (My.Application opening frmMain) run with mono from a copy of its
''' build folder, on the test display, against the services stand-in; frmMain's title tells what the start-up chain
''' reached (archive, licence state, logged-in user). Started by the launcher's stand-in, its call-in message opens the
''' person's form. Each copy runs with a home of its own (an empty Mono registry: a machine where the program never
''' ran), so its first start goes as frmMain.Avvio.vb has it: the server's postgres password is changed, written into the
''' copy's ini and a restart asked for; the test answers, starts the program again, and at the end gives the server the
''' tests' password back.
''' </summary>
<Collection("Archivio")>
Public Class AvvioTests

    ''' <summary>A copy of the program's build folder whose ini and configuration point at the archive and the stand-in.</summary>
    Private Shared Function CopiaProgramma(pArchivio As String, pIndirizzoServizi As String) As String
        Dim lOrigine As String = Path.Combine(StandIn.CartellaRadice(), "TalleRio", "src", "bin", "Debug", "net48")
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

    ''' <summary>What xdotool prints for pArgomenti (on the test display).</summary>
    Friend Shared Function Xdotool(pArgomenti As String) As String
        Dim lAvvio As New ProcessStartInfo("xdotool", pArgomenti)
        lAvvio.UseShellExecute = False
        lAvvio.RedirectStandardOutput = True
        Using lProcesso As Process = Process.Start(lAvvio)
            Dim lUscita As String = lProcesso.StandardOutput.ReadToEnd()
            lProcesso.WaitForExit()
            Return lUscita
        End Using
    End Function

    ''' <summary>The names of the windows on the display that contain pTesto, waiting for one up to pSecondi.</summary>
    Private Shared Function AttendiFinestre(pTesto As String, pSecondi As Integer) As List(Of String)
        Dim lLimite As Date = Now.AddSeconds(pSecondi)
        Do
            Dim lNomi As List(Of String) = Xdotool("search --name """ & pTesto & """ getwindowname %@").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
            If lNomi.Count > 0 OrElse Now > lLimite Then Return lNomi
            Threading.Thread.Sleep(1000)
        Loop
    End Function

    ''' <summary>Starts the copy's program with mono, with the copy's folder casa as its home (its Mono registry).</summary>
    Private Shared Function AvviaProgramma(pCopia As String) As Process
        Dim lAvvio As New ProcessStartInfo("mono", """" & Path.Combine(pCopia, "TalleRio.exe") & """")
        lAvvio.UseShellExecute = False
        lAvvio.WorkingDirectory = pCopia
        lAvvio.EnvironmentVariables("MONO_IOMAP") = "all"
        lAvvio.EnvironmentVariables("HOME") = Directory.CreateDirectory(Path.Combine(pCopia, "casa")).FullName
        Return Process.Start(lAvvio)
    End Function

    ''' <summary>
    ''' The first start on a new archive as a user goes through it: the program writes a new postgres password into the
    ''' copy's ini and asks for a restart; its OK is clicked and the program ends.
    ''' </summary>
    Private Shared Sub PrimoAvvio(pCopia As String)
        Using lProgramma As Process = AvviaProgramma(pCopia)
            Assert.True(AttendiFinestre("^OK$", 180).Count = 1, "Riavvio non chiesto: " & String.Join(" | ", AttendiFinestre(".", 0)))
            Using lClic As Process = Process.Start("xdotool", "search --name ""^OK$"" mousemove --window %1 5 5 click 1")
                lClic.WaitForExit()
            End Using
            Assert.True(lProgramma.WaitForExit(60000), "Il programma non si chiude dopo il messaggio")
        End Using
        Assert.DoesNotContain("DB_Password=""postgres""", File.ReadAllText(Path.Combine(pCopia, "MSInfoXMLIni.xml")))
    End Sub

    ''' <summary>
    ''' Ends every program started from the copy; gives the server's postgres user the tests' password back, connecting
    ''' with the one the program wrote into the copy's ini (when it changed it); and removes the copy.
    ''' </summary>
    Private Shared Sub ChiudiProgramma(pCopia As String)
        Using lKill As Process = Process.Start("pkill", "-f """ & pCopia & """")
            lKill.WaitForExit()
        End Using
        Threading.Thread.Sleep(500)
        Try
            Dim lIni As New Xml.XmlDocument
            lIni.Load(Path.Combine(pCopia, "MSInfoXMLIni.xml"))
            Dim lPassword As String = lIni.DocumentElement.GetAttribute("DB_Password")
            If lPassword <> ArchivioDiProva.PasswordPostgres Then
                Dim lServer As New CGestoreDB
                lServer.DbPath = lIni.DocumentElement.GetAttribute("DB_Server")
                lServer.DBPort = lIni.DocumentElement.GetAttribute("DB_Porta")
                lServer.DBName = "postgres"
                lServer.DBNomeUtenteDB = "postgres"
                lServer.DBPasswordUtente = lPassword
                Try
                    lServer.EseguiNonQuery(lServer.LeggiDaSqlConParametri("SELECT format('ALTER USER postgres PASSWORD %L', @p0)", ArchivioDiProva.PasswordPostgres))
                Catch ex As Npgsql.PostgresException When ex.SqlState = "28P01"
                    ' The server no longer has the program's password (set back meanwhile): nothing to give back.
                Finally
                    lServer.Close()
                End Try
            End If
        Finally
            Try
                Directory.Delete(pCopia, True)
            Catch ex As IOException
            End Try
        End Try
    End Sub

    <Fact>
    Public Sub IlProgrammaAvviatoSuUnArchivioVuotoArrivaAllaFinestraPrincipaleInDemo()
        Dim lArchivio As String = "tallerio_avvio_" & Process.GetCurrentProcess().Id
        Dim lIndirizzo As String = Nothing
        Using lServizi As StandIn = StandIn.AvviaServiziServer(lIndirizzo)
            Dim lCopia As String = CopiaProgramma(lArchivio, lIndirizzo)
            Try
                PrimoAvvio(lCopia)
                AvviaProgramma(lCopia).Dispose()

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
                PrimoAvvio(lCopia)
                Using lLauncher As New StandIn("Launcher", "--avvia """ & Path.Combine(lCopia, "TalleRio.exe") & """ --apri 1 --dopo 20", Path.Combine(lCopia, "casa"))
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
