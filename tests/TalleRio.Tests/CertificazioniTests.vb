''' <summary>
''' The certification of the extraordinary (bonus) expenses: a certified entry of the year allocated over the millesimi to
''' the units and, in each unit, to the persons by their share of the deduction; the CLPC telematic file written from it
''' (record B of the condominium, a record D per communication) and sent to the services stand-in.
''' </summary>
<Collection("Archivio")>
Public Class CertificazioniTests

    ''' <summary>
    ''' The archive fixture shared by the "Archivio" collection. Each test first asserts that its
    ''' installation succeeded, so a failed install fails with its own message.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    ''' <summary>
    ''' xUnit passes in the collection fixture. ElencoComuni is shared state that stays replaced
    ''' after this constructor, so only ROMA/RM can be resolved from the list while these tests run,
    ''' and every person and address below uses it.
    ''' </summary>
    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
        ' The program reads the comuni from the file in its own folder; the test host runs from another one.
        MainGestoreFiscali.ElencoComuni = New List(Of CFiscali_DatiComune) From {New CFiscali_DatiComune With {.CodiceCatastale = "H501", .Nome = "ROMA", .Provincia = "RM"}}
    End Sub

    ''' <summary>
    ''' The person is saved at once, and the save must return srOk. The returned record therefore
    ''' already has the Id that bridges, quotas and the later lookup by id_anagrafica depend on.
    ''' RagioneSociale is the surname, a space, then the name.
    ''' </summary>
    Private Shared Function NuovaPersona(pCognome As String, pNome As String, pCodiceFiscale As String) As CAnagrafica
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        lPersona.Cognome = pCognome
        lPersona.Nome = pNome
        lPersona.RagioneSociale = pCognome & " " & pNome
        lPersona.CodiceFiscale = pCodiceFiscale
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))
        Return lPersona
    End Function

    ''' <summary>
    ''' A condominium in Rome with its administrator as fiscal representative, its year 2024 with a table of millesimi
    ''' and a unit per entry of pUnità (millesimi, then person and deduction share pairs), each person on its unit as
    ''' owner with the quota of the year, saved. Returns the year.
    ''' </summary>
    Private Shared Function NuovoCondominio(pNome As String, pCodiceFiscale As String, ParamArray pUnità As Object()()) As CEsercizio
        ' The administrator's person is saved twice: once inside NuovaPersona, and again after
        ' sex, birth date and birth place are set, so those fields reach the archive too. The
        ' administrator itself is saved only after that. The ?. on the TipiSesso lookup leaves
        ' LinkSesso as Nothing, with no exception, if the catalogue is missing.
        Dim lAmministratore As New CAmministratore
        lAmministratore.GestoreDb = MainDB
        lAmministratore.LinkAnagrafica = NuovaPersona("Neri", "Luca", "NRELCU75E10H501F")
        lAmministratore.LinkAnagrafica.LinkSesso = MainDB.TrovaCollezioneGlobale("TipiSesso")?.TrovaIlPrimoDalValoreDelCampo("Valore", "1")
        lAmministratore.LinkAnagrafica.DataNascita = New Date(1975, 5, 10)
        lAmministratore.LinkAnagrafica.LuogoNascita = "ROMA"
        lAmministratore.LinkAnagrafica.ProvinciaNascita = "RM"
        Assert.Equal(SqlRisultato.srOk, lAmministratore.LinkAnagrafica.Persisti(True, False))
        Assert.Equal(SqlRisultato.srOk, lAmministratore.Persisti(True, False))

        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = pNome
        ' The code is the last four characters of the name, so "Condominio Cappotto 0001" gives
        ' "0001". A name shorter than four characters would make Substring throw.
        lCondominio.Codice = pNome.Substring(pNome.Length - 4)
        lCondominio.CodiceFiscale = pCodiceFiscale
        lCondominio.LinkRappresentanteFiscale770 = lAmministratore
        ' The first address is taken as already present on a new CCondominio and filled in place
        ' rather than added. The condominium is then saved with its children (second True).
        Dim lIndirizzo As CIndirizzo = CType(lCondominio.Indirizzi(0), CIndirizzo)
        lIndirizzo.TipoIndirizzo = eTipoIndirizzo.eTI_Residenza
        lIndirizzo.Indirizzo = "Via dei Lavori 1"
        lIndirizzo.Comune = "ROMA"
        lIndirizzo.Provincia = "RM"
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, True))

        ' The year's DataInizio and DataFine, set by EsercizioInMemoria(2024), later bound the
        ' millesimi given to every unit.
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(2024)
        lEsercizio.LinkCondominio = lCondominio
        lEsercizio.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaIlPrimoDalValoreDelCampo("Valore", "ORD")
        lEsercizio.Attivo = True
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        ' The table is filled unit by unit in the loop and saved with its children only once,
        ' after the loop.
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
        Dim lProprietario As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", "PR")

        Dim lEdificio As New CEdificio
        lEdificio.GestoreDb = MainDB
        lEdificio.LinkCondominio = lCondominio
        lEdificio.Codice = "A"
        Assert.Equal(SqlRisultato.srOk, lEdificio.Persisti(True, False))
        Dim lScala As New CScala
        lScala.GestoreDb = MainDB
        lScala.LinkEdificio = lEdificio
        lScala.Codice = "A"
        Assert.Equal(SqlRisultato.srOk, lScala.Persisti(True, False))
        ' Units are numbered from 1 in the order of pUnità. The number becomes the name "Int. n",
        ' the Interno and the Subalterno.
        Dim lInterno As Integer = 0
        For Each lDati As Object() In pUnità
            lInterno += 1
            Dim lUI As New CUnitàImmobiliare
            lUI.GestoreDb = MainDB
            lUI.LinkScala = lScala
            lUI.Nome = "Int. " & lInterno
            lUI.Interno = CStr(lInterno)
            lUI.Accatastato = True
            lUI.Foglio = "12"
            lUI.Mappale = "345"
            lUI.Subalterno = CStr(lInterno)
            ' lDati(0) holds the millesimi; after it come person and percentage pairs. For {600.0,
            ' lRossi, 100.0} the loop runs once with i = 1. One number sets the ownership,
            ' cadastral and common-parts deduction shares alike, so a later test can change the
            ' deduction share alone.
            For i As Integer = 1 To lDati.Length - 1 Step 2
                Dim lLegame As CPonteQuotaUI = lUI.QuotePonte.AggiungiNuovo()
                lLegame.LinkAnagrafica = CType(lDati(i), CAnagrafica)
                lLegame.LinkTipoRuolo = lProprietario
                lLegame.Percentuale = CDbl(lDati(i + 1))
                lLegame.PercentualeCatastale = CDbl(lDati(i + 1))
                lLegame.PercentualeDetrazionePartiComuni = CDbl(lDati(i + 1))
            Next
            ' The unit is saved together with its QuotePonte bridges before the millesimi and the
            ' quotas of the year are linked to it.
            Assert.Equal(SqlRisultato.srOk, lUI.Persisti(True, True))
            AnagraficaTests.AggiungiMillesimi(lTabella, lUI, CDbl(lDati(0)), lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
            ' One CQuotaPersona is made per bridge. It links the year, the unit, the person, the
            ' owner role and the bridge itself, and copies the ownership percentage. The deduction
            ' share stays on the bridge only.
            For Each lLegame As CPonteQuotaUI In lUI.QuotePonte
                Dim lQuota As CQuotaPersona = lEsercizio.QuotePersona.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                lQuota.LinkEsercizio = lEsercizio
                lQuota.LinkUI = lUI
                lQuota.LinkAnagrafica = lLegame.LinkAnagrafica
                lQuota.LinkTipoRuolo = lProprietario
                lQuota.LinkPonteUI = lLegame
                lQuota.Percentuale = lLegame.Percentuale
                Assert.Equal(SqlRisultato.srOk, lQuota.Persisti(True, False))
            Next
        Next
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, True))
        Return lEsercizio
    End Function

    ''' <summary>
    ''' An extraordinary expense of the year certified as intervention pCodiceIntervento: an entry of pImporto on a
    ''' sub-account of the year's table, paid on pDataPagamento, saved.
    ''' </summary>
    Private Shared Function NuoviLavori(pEsercizio As CEsercizio, pCodiceIntervento As String, pImporto As Decimal, pDataPagamento As Date) As CRegistrazioneContabile
        ' The table is found by the year's Id. NuovoCondominio creates exactly one table per year,
        ' so this is that table, and linking the chapter to it decides how the entry is spread
        ' over the units.
        Dim lTabella As CTabellaMillesimale = MainDB.CaricaOggettoDaCampoNumerico(GetType(CTabellaMillesimale), "id_esercizio", pEsercizio.Id, True)
        Dim lCapitolo As New CCapitolo
        lCapitolo.GestoreDb = MainDB
        lCapitolo.LinkEsercizio = pEsercizio
        lCapitolo.Nome = "Lavori straordinari"
        lCapitolo.LinkTabellaMillesimale = lTabella
        Assert.Equal(SqlRisultato.srOk, lCapitolo.Persisti(True, False))
        Dim lSottocapitolo As New CSottocapitolo
        lSottocapitolo.GestoreDb = MainDB
        lSottocapitolo.LinkCapitolo = lCapitolo
        lSottocapitolo.LinkEsercizio = pEsercizio
        lSottocapitolo.Descrizione = "Cappotto termico"
        Assert.Equal(SqlRisultato.srOk, lSottocapitolo.Persisti(True, False))

        ' The entry is a consuntivo flagged CertificazioneStraordinaria. Its type is a catalogue
        ' item whose value is pCodiceIntervento. The single detail line, the header Importo and
        ' the single payment all equal pImporto, so the expense is fully paid on pDataPagamento.
        Dim lReg As New CRegistrazioneContabile
        lReg.GestoreDb = MainDB
        lReg.LinkEsercizio = pEsercizio
        lReg.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)))
        lReg.Data = pDataPagamento
        lReg.Descrizione = "Fattura lavori cappotto"
        lReg.CertificazioneStraordinaria = True
        lReg.LinkTipoCertificazioneStraordinaria = CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", pCodiceIntervento, "Intervento " & pCodiceIntervento, True, Nothing, True, False, pCodiceIntervento)
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lReg.Dettagli.AggiungiNuovo()
        lRiga.LinkSottocapitolo = lSottocapitolo
        lRiga.Importo = pImporto
        lRiga.Descrizione = lReg.Descrizione
        lReg.Importo = pImporto
        Dim lPagamento As CRegistrazioneContabile_Pagamento = lReg.Pagamenti.AggiungiNuovo()
        lPagamento.LinkEsercizio = pEsercizio
        lPagamento.Data = pDataPagamento
        lPagamento.Importo = pImporto
        lPagamento.Descrizione = "Bonifico"
        ' The patch runs before the MP05 lookup on the next line, which searches TipiPagamento as
        ' the patch leaves it.
        mMSPatch.PatchAggiornaTipoPagamentoPerFatturaElettronica(Nothing, Nothing)
        lPagamento.LinkTipoPagamento = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "MP05")
        Assert.Equal(SqlRisultato.srOk, lReg.Persisti(True, False))
        Return lReg
    End Function

    ''' <summary>The certification of the condominium's year as the menu opens it (fiscal year 2024) with its condominium chosen.</summary>
    Private Shared Function Certificazione(pEsercizio As CEsercizio) As CCertificazioneSpeseStraordinarie
        ' The year and its quotas are read again from the archive, as when the user opens the certification later.
        FunzioniEStampeBralaTix.MainGarbage.Rimuovi()
        ' The fiscal year 2024 matches the payment dates that the tests use.
        Dim lCertificazione As New CCertificazioneSpeseStraordinarie
        lCertificazione.AnnoFiscale = 2024
        ' Only the condominium of pEsercizio is chosen, so GetRegistrazioni collects only its
        ' entries.
        lCertificazione.Condomini.AggiungiNuovo(pEsercizio.LinkCondominio, , , , , True)
        ' The certification is built from the collected entries, sorted by year. This fills
        ' Riparto, which splits over units, and Record1, which splits per person, both read by the
        ' assertions.
        lCertificazione.CreaCertificazioneTelematica(lCertificazione.GetRegistrazioni(True, eTipoOrdinamento.eTO_Esercizio))
        Return lCertificazione
    End Function

    ''' <summary>
    ''' Rows with the same Soggetto_CodiceFiscale are summed, so the dictionary holds one total per
    ''' subject even if a subject appears on several rows.
    ''' </summary>
    Private Shared Function Importi(pCertificazione As CCertificazioneSpeseStraordinarie) As Dictionary(Of String, Decimal)
        Return pCertificazione.Record1.Cast(Of CCertificazioneSpeseStraordinarie_Telematica_Dettaglio).
            GroupBy(Function(d) d.Soggetto_CodiceFiscale).ToDictionary(Function(g) g.Key, Function(g) g.Sum(Function(d) d.ImportoAssegnato))
    End Function

    ''' <summary>
    ''' The split is 10000 over 600 and 400 millesimi: 10000 × 600 / 1000 = 6000 and 10000 × 400 /
    ''' 1000 = 4000. Each owner holds 100% of the deduction, so nothing is left unassigned, and
    ''' Riparto still sums to the whole 10000.
    ''' </summary>
    <Fact>
    Public Sub LeSpeseStraordinarieSiCertificanoPerProprietarioESiInviaIlFileCLPC()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lRossi As CAnagrafica = NuovaPersona("Rossi", "Mario", "RSSMRA80A01H501U")
        Dim lBianchi As CAnagrafica = NuovaPersona("Bianchi", "Laura", "BNCLRA85M41F205C")
        Dim lEsercizio As CEsercizio = NuovoCondominio("Condominio Cappotto 0001", "80000140006", {600.0, lRossi, 100.0}, {400.0, lBianchi, 100.0})
        NuoviLavori(lEsercizio, "22", 10000D, New Date(2024, 5, 10))

        Dim lCertificazione As CCertificazioneSpeseStraordinarie = Certificazione(lEsercizio)

        Assert.Equal(10000D, lCertificazione.Riparto.Cast(Of CCertificazioneSpeseStraordinarie_Riparto).Sum(Function(r) r.Spesa))
        Dim lImporti As Dictionary(Of String, Decimal) = Importi(lCertificazione)
        Assert.Equal(6000D, lImporti("RSSMRA80A01H501U"))
        Assert.Equal(4000D, lImporti("BNCLRA85M41F205C"))

        ' The file as the certification's command writes it: head A, the condominium's record B, a record D per owner, tail Z.
        Dim lInvio As New CFiscali_Invio_CLPC
        lInvio.AnnoFiscale = 2024
        ' The models come from the certification's telematic data.
        ' AccorpaListaRecord1PerInvioTelematico runs before ElaboraDati, in the same order as the
        ' certification's command.
        lInvio.Modelli.AggiungiSottoCollezione(lCertificazione.CertificazioneTelematica.InizializzaModelliCLPC, True)
        lInvio.DatiPresentazione = New CFiscali_DatiPresentazione With {.Intermediario_CF = "RSSMRA80A01H501U"}
        lCertificazione.AccorpaListaRecord1PerInvioTelematico()
        ' The check disables the program's main window while it runs.
        Dim lPrincipale As Object = MainController.MainForm
        ' A throwaway Form stands in as MainForm during the check. The Finally restores the
        ' original even if ElaboraDati throws.
        MainController.MainForm = New System.Windows.Forms.Form
        Try
            lInvio.ElaboraDati(False, True)
        Finally
            MainController.MainForm = lPrincipale
        End Try
        ' The failure message joins each log group and text, so a failed check shows its reasons.
        Assert.True(lInvio.RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Ok, String.Join(" | ", lInvio.Log.Select(Function(m) m.Gruppo & ": " & m.Testo)))
        ' A GUID makes the temporary name unique. The Finally deletes both the file and its log
        ' file.
        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "clpc_" & Guid.NewGuid.ToString("N") & "." & lInvio.GetEstensioneFile)
        Try
            Assert.True(lInvio.CreaFile(lFile), String.Join(" | ", lInvio.Log.Select(Function(m) m.Testo)))
            Dim lRighe As String() = IO.File.ReadAllLines(lFile)
            ' Every one of the five records is fixed at 1898 characters. Record B begins with the
            ' condominium's fiscal code padded to 16 characters. The two D records repeat that
            ' prefix and differ in the last eight digits, 00000001 and 00000002, in the order
            ' asserted here.
            Assert.Equal(5, lRighe.Length)
            Assert.All(lRighe, Sub(r) Assert.Equal(1898, r.Length))
            Assert.StartsWith("A" & Space(14) & "CLP", lRighe(0))
            Assert.StartsWith("B80000140006     00000001", lRighe(1))
            Assert.StartsWith("D80000140006     0000000100000001", lRighe(2))
            ' Each owner's record D is found by the CP004001 tag followed by the fiscal code. The
            ' owner of unit 1 comes first.
            Assert.Contains("CP004001RSSMRA80A01H501U", lRighe(2))
            Assert.StartsWith("D80000140006     0000000100000002", lRighe(3))
            Assert.Contains("CP004001BNCLRA85M41F205C", lRighe(3))
            Assert.StartsWith("Z", lRighe(4))

            ' Sent to the services stand-in, which records it among the customer's sendings.
            StandIn.ConCentroServizi("004712", New CCatalogo With {.Valore = "CS", .Descrizione = "Certificazione spese straordinarie", .DescrizioneBreve = "CS"}, Sub(lServer As StandIn)
                Dim lLog As New List(Of CMessaggio)
                lInvio.UploadFile(lLog, lFile, False)
                Assert.Contains(lLog, Function(m) m.Testo.Contains("file ricevuto correttamente dal server ""Certificazione spese straordinarie (CLPC)"""))
                Dim lRegistrati As String() = IO.Directory.GetFiles(lServer.CartellaDati, "*_fiscali_cs.txt", IO.SearchOption.AllDirectories)
                Assert.Equal(IO.File.ReadAllText(lFile), IO.File.ReadAllText(Assert.Single(lRegistrati)))
            End Sub)
        Finally
            ' Cleanup runs whether the assertions pass or fail.
            IO.File.Delete(lFile)
            IO.File.Delete(lInvio.GetPercorsoFileLog(lFile))
        End Try
    End Sub

    ''' <summary>
    ''' The split is 10000 over 700 and 300 millesimi. Unit 1 gives 7000, all to its owner at 100%.
    ''' Unit 2 gives 3000; at a 50% deduction share, 1500 goes to its owner and the other 1500 is
    ''' assigned to no fiscal code.
    ''' </summary>
    <Fact>
    Public Sub LaQuotaDellUnitaVaAiSoggettiPerLaLoroPercentualeDiDetrazioneEIlRestoSenzaNominativoNonSiComunica()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lVerdi As CAnagrafica = NuovaPersona("Verdi", "Giuseppe", "VRDGPP70C15L219C")
        Dim lBianchi As CAnagrafica = NuovaPersona("Bianchi", "Laura", "BNCLRA85M41F205C")
        Dim lEsercizio As CEsercizio = NuovoCondominio("Condominio Facciata 0002", "90000250002", {700.0, lVerdi, 100.0}, {300.0, lBianchi, 100.0})
        ' Bianchi holds only half of the deduction of unit 2: the other half goes to nobody.
        Dim lLegame As CPonteQuotaUI = MainDB.CaricaOggettoDaCampoNumerico(GetType(CPonteQuotaUI), "id_anagrafica", lBianchi.Id, True)
        lLegame.PercentualeDetrazionePartiComuni = 50
        Assert.Equal(SqlRisultato.srOk, lLegame.Persisti(True, False))
        NuoviLavori(lEsercizio, "22", 10000D, New Date(2024, 6, 3))

        Dim lCertificazione As CCertificazioneSpeseStraordinarie = Certificazione(lEsercizio)

        Dim lImporti As Dictionary(Of String, Decimal) = Importi(lCertificazione)
        Assert.Equal(7000D, lImporti("VRDGPP70C15L219C"))
        Assert.Equal(1500D, lImporti("BNCLRA85M41F205C"))
        Assert.Equal(1500D, lImporti(""))

        ' Record D of each person with a fiscal code: intervention, amount, paid in full, credit not transferred.
        Dim lModello As CFiscali_Modello_CLPC = lCertificazione.CertificazioneTelematica.InizializzaModelliCLPC.Cast(Of CFiscali_Modello_CLPC).Single()
        ' CreaTesto gives only the model's own records, B and the D records, without head and
        ' tail. Splitting on CRLF with empty entries removed leaves three records, so the
        ' unassigned 1500 gets no record D.
        Dim lRecord As String() = lModello.CreaTesto("CLPC").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, lRecord.Length)
        Assert.All(lRecord, Sub(r) Assert.Equal(1898, r.Length))
        Assert.StartsWith("B90000250002     00000001", lRecord(0))
        ' Each field is an eight-character tag followed by a 16-character value. The intervention
        ' code is left-aligned. The amount uses a decimal comma and is right-aligned, like the
        ' flags "1" and "0".
        For Each lAtteso In {(lRecord(1), "VRDGPP70C15L219C", "7000,00"), (lRecord(2), "BNCLRA85M41F205C", "1500,00")}
            Assert.Contains("CP002001" & "22".PadRight(16), lAtteso.Item1)
            Assert.Contains("CP004001" & lAtteso.Item2, lAtteso.Item1)
            Assert.Contains("CP004003" & lAtteso.Item3.PadLeft(16), lAtteso.Item1)
            Assert.Contains("CP004004" & "1".PadLeft(16), lAtteso.Item1)
            Assert.Contains("CP004005" & "0".PadLeft(16), lAtteso.Item1)
        Next
    End Sub

End Class
