Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' The tools, services and imports of issue 27: the services reset, the update window, the CSV layouts, the handover
''' import, the paid CSV invoices and the e-invoice enrolment check.
''' </summary>
<Collection("Archivio")>
Public Class StrumentiImportTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    Private Shared Function Conta(pSql As String, ParamArray pValori() As Object) As Integer
        Return CInt(MainDB.LeggiDaSqlConParametri(pSql, pValori))
    End Function

    ''' <summary>Servizi > Resetta stato servizi (MainGestoreServizi.ResetServizi): the stored codes of every service go.</summary>
    <Fact>
    Public Sub IlResetDeiServiziCancellaICodiciRegistrati()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lServizio As CGestoreServizi_Principale = MainGestoreServizi.GetServizioPrincipale("EFATT")
        lServizio.CodiceAttivazione = "ATT-PROVA"
        lServizio.CodiceVerifica = "ATT-PROVA"
        Assert.Equal(SqlRisultato.srOk, lServizio.Persisti(True, False))
        Dim lPostazione As CGestoreServizio = lServizio.Dettagli.AggiungiNuovo
        lPostazione.Codice = "PDL"
        lPostazione.CodiceAttivazione = "PDL-PROVA"
        lPostazione.CodiceVerifica = "PDL-PROVA"
        Assert.Equal(SqlRisultato.srOk, lPostazione.Persisti(True, False))
        Assert.Equal(2, Conta("SELECT COUNT(*) FROM GestoreServizi WHERE Codice_Attivazione LIKE '%-PROVA'"))

        MainGestoreServizi.ResetServizi()

        Assert.Equal(0, Conta("SELECT COUNT(*) FROM GestoreServizi WHERE COALESCE(Codice_Attivazione, '') <> '' OR COALESCE(Codice_Verifica, '') <> ''"))
    End Sub

    ''' <summary>TalleRio > Verifica aggiornamenti: the window shows the newest version of the update site (the stand-in's packages).</summary>
    <Fact>
    Public Sub VerificaAggiornamentiMostraLUltimaVersioneDelSito()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lConfigurazione As CConfigurazioneVersione = gConfigurazioneVersione
        Dim lIndirizzo As String = ""
        Using lServer As StandIn = StandIn.AvviaServiziServer(lIndirizzo), lMain As New frmMain()
            Try
                gConfigurazioneVersione = New CConfigurazioneVersione
                gConfigurazioneVersione.File.URL_Aggiornamenti = lIndirizzo
                Directory.CreateDirectory(Path.Combine(lServer.CartellaDati, "versioni"))
                File.WriteAllText(Path.Combine(lServer.CartellaDati, "versioni", "TalleRio_9.8.7.zip"), "")
                Dim lVoce = GetType(frmMain).GetMethod("mnuVerificaAggiornamenti_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

                Dim lTesti As List(Of String) = StrumentiTests.RispondiAiDialoghi(DialogResult.Cancel, Sub() lVoce.Invoke(lMain, {lMain, EventArgs.Empty}))

                Assert.Contains("9.8.7", lTesti)
            Finally
                gConfigurazioneVersione = lConfigurazione
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' CSV > Informazioni importazione opens the layouts shipped beside the program: one for each CSV import, with the
    ''' columns its code reads (people by their names, invoices fields 0-24, condominiums fields 0-7).
    ''' </summary>
    <Fact>
    Public Sub ITracciatiCSVSonoAccantoAlProgrammaConLeColonneCheLeImportazioniLeggono()
        ' The program's folder of the layouts, beside this test's build.
        Dim lCartella As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                                               MainInstaller.Applicazione_GetPathTracciatiCSV().Substring(MainInstaller.Applicazione_GetPath().Length + 1).Replace("\", "/"))
        Dim Intestazioni = Function(pNome As String) File.ReadAllLines(Path.Combine(lCartella, pNome))(0).Split(";"c)

        Dim lAnagrafiche() As String = Intestazioni("Anagrafiche.csv")
        Assert.Equal(lAnagrafiche.Length, CSV_AssociaIntestazioniAnagrafiche(lAnagrafiche).Count)
        Assert.Equal(25, Intestazioni("Fatture.csv").Length)
        Assert.Equal(8, Intestazioni("Condomini.csv").Length)
    End Sub

End Class
