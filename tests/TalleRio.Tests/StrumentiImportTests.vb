Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' The tools, services and imports: the services reset, the update window, the CSV layouts, the handover
''' import, the paid CSV invoices and the e-invoice enrolment check.
''' </summary>
<Collection("Archivio")>
Public Class StrumentiImportTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>Servizi > Resetta stato servizi (MainGestoreServizi.ResetServizi): the stored codes of every service go.</summary>
    <Fact>
    Public Sub IlResetDeiServiziCancellaICodiciRegistrati()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The services read once, then a service and its workstation stored with their codes (as an earlier session left them).
        Assert.NotNull(MainGestoreServizi.Servizi)
        Dim lId As Integer = 900000 + New Random().Next(99999)
        MainDB.EseguiNonQuery("INSERT INTO GestoreServizi (Id, Codice, Codice_Attivazione, Codice_Verifica, Id_Servizio_Principale) VALUES (@p0, 'EFATT', 'ATT-PROVA', 'ATT-PROVA', 0), " &
                              "(@p1, 'PDL', 'PDL-PROVA', 'PDL-PROVA', @p0)", lId, lId + 1)

        MainGestoreServizi.ResetServizi()

        Assert.Equal(0, StrumentiTests.Conta("SELECT COUNT(*) FROM GestoreServizi WHERE COALESCE(Codice_Attivazione, '') <> '' OR COALESCE(Codice_Verifica, '') <> ''"))
    End Sub

    ''' <summary>TalleRio > Verifica aggiornamenti: the window shows the newest version of the update site (the stand-in's packages), reached
    ''' through the setting that points the site's name, as the archive's patch writes it, at this machine.</summary>
    <Fact>
    Public Sub VerificaAggiornamentiMostraLUltimaVersioneDelSito()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lConfigurazione As CConfigurazioneVersione = gConfigurazioneVersione
        Dim lIndirizzo As String = ""
        Using lServer As StandIn = StandIn.AvviaServiziServer(lIndirizzo), lMain As New frmMain()
            Try
                gConfigurazioneVersione = New CConfigurazioneVersione
                ' What the archive's first patch writes (PatchAggiornaURL_Aggiornamento), pointed at the stand-in by the setting.
                gConfigurazioneVersione.File.URL_Aggiornamenti = "download.gestionale.example"
                gConfigurazioneVersione.File.ServerSuQuestaMacchina = New Dictionary(Of String, String) From {{"download.gestionale.example", lIndirizzo}}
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

    ''' <summary>
    ''' CSV > Importa fatture, a paid invoice: the cash account that the import gives the condominium is saved with it,
    ''' so the payment is recorded on it. A paid invoice with a withholding code gives the supplier that code, and the
    ''' rows after it are imported too.
    ''' </summary>
    <Fact>
    Public Sub FattureCSV_LaFatturaPagataArrivaColSuoPagamentoInCassa()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCodice As String = StrumentiTests.Unico()
        Dim lCondominio As CCondominio = StrumentiTests.CondominioConEdificio("FP" & lCodice)
        lCondominio.LinkRappresentanteFiscale = StrumentiTests.Amministratore()
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Dim lFornitore As New CAnagrafica With {.GestoreDb = MainDB, .RagioneSociale = "IDRAULICO " & lCodice, .PartitaIva = StrumentiTests.CodiceFiscaleCondominio(), .Fornitore = True}
        Assert.Equal(SqlRisultato.srOk, lFornitore.Persisti(True, False))
        ' Paid on 15/03/2026 (fields 14-15), no account given (field 24): the payment goes to the cash account. Then one paid
        ' with 60.00 withheld, paid in April with code 1040 for March (fields 16-20), and one unpaid.
        Dim lFile As String = StrumentiTests.FileDiProva("fatture.csv",
            File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CSV", "Tracciati importazione", "Fatture.csv")).TrimEnd() & vbCr &
            "1;" & lCondominio.CodiceFiscale & ";IDRAULICO " & lCodice & ";;" & lFornitore.PartitaIva & ";10/03/2026;P" & lCodice & ";0;100;0;22;122;0;122;15/03/2026;122;;0;0;;;;;;" & vbCr &
            "2;" & lCondominio.CodiceFiscale & ";;;" & lFornitore.PartitaIva & ";11/03/2026;R" & lCodice & ";0;300;0;0;240;60;300;15/03/2026;240;16/04/2026;60;0;1040;3;;;;" & vbCr &
            "3;" & lCondominio.CodiceFiscale & ";;;" & lFornitore.PartitaIva & ";12/03/2026;S" & lCodice & ";0;50;0;11;61;0;61;;;;0;0;;;;;;" & vbCr)

        Dim lTesti As String = String.Join(vbLf, StrumentiTests.RispondiAiDialoghi(DialogResult.OK, Sub() CSV_ImportaFatture(lFile, False, True)))

        Assert.True(lTesti.Contains("Importate 3 fatture su 3"), lTesti)
        Assert.DoesNotContain("impossibile trovare il conto standard", lTesti)
        Assert.Equal(1, StrumentiTests.Conta("SELECT COUNT(*) FROM ContiCondominio p JOIN ContiCorrenti c ON c.Id = p.Id_Conto WHERE p.Id_Condominio = @p0", lCondominio.Id))
        Assert.Equal(1, StrumentiTests.Conta("SELECT COUNT(*) FROM RegistrazioniContabiliPagamenti g JOIN Fatture f ON f.Id_Registrazione_Contabile = g.Id_Registrazione_Contabile " &
                                             "WHERE f.Numero_Fattura = @p0 AND g.Importo = 122", "P" & lCodice))
        Assert.Equal(1, StrumentiTests.Conta("SELECT COUNT(*) FROM Anagrafica a JOIN Catalogo c ON c.Id = a.Id_Codice_Tributo_F24 WHERE a.Id = @p0 AND c.Valore = '1040'", lFornitore.Id))
    End Sub

    ''' <summary>
    ''' Importazione dei recapiti da gsi.it: a contact row whose second contact is one character long (an extension) is
    ''' imported with both contacts, and the import goes on.
    ''' </summary>
    <Fact>
    Public Sub RecapitiGSI_UnSecondoRecapitoDiUnaSolaCifraSiImporta()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCodice As String = StrumentiTests.Unico()
        Dim lFornitore As New CAnagrafica With {.GestoreDb = MainDB, .RagioneSociale = "IDRAULICO " & lCodice, .Fornitore = True}
        Assert.Equal(SqlRisultato.srOk, lFornitore.Persisti(True, False))
        Dim lFile As String = StrumentiTests.FileDiProva("recapiti.csv", "IDRAULICO||" & lCodice & "|" & vbCrLf & "0612345678|tel|5|interno " & lCodice & vbCrLf)

        StrumentiTests.RispondiAiDialoghi(DialogResult.OK, Sub() CSV_GSI_ImportaRecapitilAnagrafiche(lFile, False))

        Assert.Equal(1, StrumentiTests.Conta("SELECT COUNT(*) FROM Recapiti WHERE Valore = '5' AND Contatto = @p0", "interno " & lCodice))
    End Sub


    ''' <summary>
    ''' Fatturazione elettronica > Verifica stato condomini, after its licence and service checks: the enrolment state of
    ''' each condominium as the portal shows it (one enrolled, one pending), not its telematic address.
    ''' </summary>
    <Fact>
    Public Async Function LoStatoDellAdesioneDeiCondominiSiLeggeDalPortale() As Task
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Using lPortale As New PortaleAdE.CPortale(PortaleAdE.CDatiPortale.Predefiniti())
            Dim lImpostazioni As CGestoreGeCoWebScaping_Impostazioni = MainGestoreGeCoWebScaping.Impostazioni
            Dim sPrecedente As String = lImpostazioni.URL_PortaleAdE
            lImpostazioni.URL_PortaleAdE = lPortale.Indirizzo
            Try
                Dim lAmm As New CAmministratore
                lAmm.MasterGuid = Guid.NewGuid.ToString
                lAmm.SetId(900003)
                lAmm.SetADE_Utente("AMMINISTRATORE1")
                lAmm.SetADE_Password("Password.2025")
                lAmm.SetADE_PIN("1234567890")
                Dim lCondomini As New CPerCollection(GetType(CCondominio))
                For Each lCF As String In {"80012345676", "91234567898"}
                    lCondomini.AggiungiNuovo(New CCondominio With {.GestoreDb = MainDB, .Nome = "Condominio " & lCF, .CodiceFiscale = lCF})
                Next

                Dim lLog As List(Of CMessaggio) = Await MainGestoreGeCoWebScaping.VerificaAdesioneCondomini(MainGestoreGeCoWebScaping.InizializzaLogin(lAmm, Nothing), lCondomini, "Prova")

                Dim lTesti As String = String.Join(vbLf, lLog.Select(Function(m) m.Testo))
                Assert.True(lLog.Any(Function(m) m.Testo.StartsWith("80012345676 - Hai aderito in data 01/02/2024")), lTesti)
                Assert.True(lLog.Any(Function(m) m.Testo.StartsWith("91234567898 - La richiesta di adesione è in corso di elaborazione")), lTesti)
                Assert.DoesNotContain("ABC1234", lTesti)
            Finally
                lImpostazioni.URL_PortaleAdE = sPrecedente
            End Try
        End Using
    End Function


    Private Const VARIABILE_PASSAGGIO As String = "TALLERIO_PROVA_PASSAGGIO_CONSEGNE"

    ''' <summary>
    ''' Passaggio di consegne, behind its GECOCAN check: two condominiums exported with a person and their addresses (the
    ''' studio's own address among them) are imported into a second archive, renumbered and with their own guids. A
    ''' finished import ends the program (End), so the import runs in a test process of its own, on its own archive
    ''' (PassaggioDiConsegne_ImportaNelSecondoArchivio).
    ''' </summary>
    <Fact>
    Public Sub IlPassaggioDiConsegneEsportatoSiImportaInUnSecondoArchivio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lAmm As CAmministratore = StrumentiTests.Amministratore()
        Dim lCodici As New List(Of String)
        For Each lNome As String In {"Parco Verde", "Via Roma 1"}
            Dim lCondominio As New CCondominio With {.GestoreDb = MainDB, .CodiceFiscale = StrumentiTests.CodiceFiscaleCondominio(), .Codice = "PC" & StrumentiTests.Unico(),
                                                     .Nome = "Condominio " & lNome, .LinkRappresentanteFiscale = lAmm}
            CType(lCondominio.Indirizzi.AggiungiNuovo(), CIndirizzo).Indirizzo = "Via " & lNome
            Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, True))
            lCodici.Add(lCondominio.Codice)
        Next
        Dim lPersona As New CAnagrafica With {.GestoreDb = MainDB, .Cognome = "ROSSI", .Nome = "MARIO", .RagioneSociale = "ROSSI MARIO " & lCodici(0), .CodiceFiscale = StrumentiTests.CodiceFiscalePersona()}
        CType(lPersona.Indirizzi.AggiungiNuovo(), CIndirizzo).Indirizzo = "Via dei Rossi 3"
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, True))
        Dim lStudio As New CIndirizzo With {.GestoreDb = MainDB, .Indirizzo = "Via dello Studio 9"}
        lStudio.getCampo("Id_Oggetto").AsString = "1-CAnagraficaStudio"
        Assert.Equal(SqlRisultato.srOk, lStudio.Persisti(True, False))

        ' Export (PassaggioConsegne_ApriEsportazione with every condominium, then the editor's Esporta).
        Dim lCartella As String = Path.Combine(Path.GetTempPath(), "passaggio_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lCartella)
        Dim lFileSQL As String = Path.Combine(lCartella, "PassaggioConsegne.gcpc")
        Dim lEsporta As New CPassaggioConsegne_Esporta
        MainDB.PassaggioConsegne = New CPassaggioConsegne With {.Esporta = lEsporta}
        For Each lCodice As String In lCodici
            MainDB.PassaggioConsegne.Condomini.AggiungiNuovo(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", lCodice, False))
        Next
        Dim lZip As String = ""
        Dim lEsportato As Boolean
        StrumentiTests.RispondiAiDialoghi(DialogResult.Yes, Sub() lEsportato = lEsporta.Esporta(lZip), lFileSQL)
        MainDB.PassaggioConsegne = Nothing
        Assert.True(lEsportato)

        ' Import, in a second test process.
        Dim lInfo As New ProcessStartInfo("dotnet", "test """ & Path.Combine(StandIn.CartellaRadice(), "tests", "TalleRio.Tests") & """ --no-build -m:1 --filter " &
                                          "FullyQualifiedName=TalleRio.Tests.StrumentiImportTests.PassaggioDiConsegne_ImportaNelSecondoArchivio")
        lInfo.UseShellExecute = False
        lInfo.RedirectStandardOutput = True
        lInfo.EnvironmentVariables(VARIABILE_PASSAGGIO) = lFileSQL
        Dim lUscita As String
        Using lProcesso As Process = Process.Start(lInfo)
            lUscita = lProcesso.StandardOutput.ReadToEnd()
            lProcesso.WaitForExit(300000)
        End Using
        Dim lEsito As String = Path.Combine(lCartella, "archivio.txt")
        Assert.True(File.Exists(lEsito), lUscita)
        Dim lArchivio As String = File.ReadAllText(lEsito).Trim
        Assert.True(PostgresModelDB().EsisteDatabase(lArchivio), lUscita)
        Dim lSecondo As New CGestoreDB With {.DbPath = "localhost", .DBPort = "5432", .DBName = lArchivio, .DBNomeUtenteDB = "postgres", .DBPasswordUtente = ArchivioDiProva.PasswordPostgres}
        Try
            For Each lNome As String In {"Condominio Parco Verde", "Condominio Via Roma 1"}
                Assert.Equal(1, CInt(lSecondo.LeggiDaSqlConParametri("SELECT COUNT(*) FROM Condomini c JOIN Indirizzi i ON i.Id_Oggetto = c.Id || '-CCondominio' " &
                                                                      "WHERE c.Id > 0 AND c.Nome = @p0 AND c.Master_Guid NOT LIKE 'PCTMP%' AND i.Indirizzo = @p1", lNome, lNome.Replace("Condominio", "Via"))))
            Next
            Assert.Equal(1, CInt(lSecondo.LeggiDaSqlConParametri("SELECT COUNT(*) FROM Anagrafica a JOIN Indirizzi i ON i.Id_Oggetto = a.Id || '-CAnagrafica' " &
                                                                  "WHERE a.Id > 0 AND a.Ragione_Sociale = @p0 AND i.Indirizzo = 'Via dei Rossi 3'", lPersona.RagioneSociale)))
            Assert.Equal(0, CInt(lSecondo.LeggiDaSqlConParametri("SELECT COUNT(*) FROM Condomini WHERE Id < 0")))
        Finally
            lSecondo.Close()
            ArchivioDiProva.EliminaArchivio(lArchivio)
        End Try
    End Sub

    ''' <summary>
    ''' The import half of IlPassaggioDiConsegneEsportatoSiImportaInUnSecondoArchivio, run only in the process it starts
    ''' (with the data file in VARIABILE_PASSAGGIO): the window's Importa with the administrator chosen and the file picked.
    ''' </summary>
    <Fact>
    Public Sub PassaggioDiConsegne_ImportaNelSecondoArchivio()
        Dim lFileSQL As String = Environment.GetEnvironmentVariable(VARIABILE_PASSAGGIO)
        If String.IsNullOrEmpty(lFileSQL) Then Return
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(lFileSQL), "archivio.txt"), ArchivioDiProva.NOME_ARCHIVIO)
        MainDB.PassaggioConsegne = New CPassaggioConsegne With {.Importa = New CPassaggioConsegne_Importa With {.LinkAmministratore = StrumentiTests.Amministratore()}}
        Dim lTesti As List(Of String) = StrumentiTests.RispondiAiDialoghi(DialogResult.OK, Sub() ImportaOggetti(True), lFileSQL)
        Assert.True(False, "Importazione non conclusa:" & vbLf & String.Join(vbLf, lTesti))
    End Sub

End Class
