''' <summary>
''' The fiscal jobs: the withholding of a supplier invoice booked and paid with an F24 whose telematic file is written,
''' the CU and 770 built, checked and written, the bonus-expense certification and its CLPC file, the tax drawer
''' imported into a 770; and the rules they rest on (withholding amounts and due dates, record layouts and lengths).
''' The data is created in code, each test with its own condominium and supplier.
''' </summary>
<Collection("Archivio")>
Public Class FiscaliTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>A tax code of the catalogue "CodiciTributoF24", created as the patches do when missing.</summary>
    Friend Shared Function Tributo(pCodice As String) As CCatalogo
        Dim lTributo As CCatalogo = CatalogoGlobale_Crea("CodiciTributoF24", pCodice, pCodice, True, Nothing, True, False, pCodice)
        Assert.NotNull(lTributo)
        Return lTributo
    End Function

    ''' <summary>A condominium with its fiscal code and one address, and its year pAnno, saved.</summary>
    Friend Shared Function NuovoEsercizioCondominio(pNome As String, pCodiceFiscale As String, pAnno As Integer) As CEsercizio
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = pNome
        lCondominio.CodiceFiscale = pCodiceFiscale
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Dim lEsercizio As New CEsercizio
        lEsercizio.GestoreDb = MainDB
        lEsercizio.LinkCondominio = lCondominio
        lEsercizio.Nome = CStr(pAnno)
        lEsercizio.NomeEsteso = "Esercizio ordinario " & pAnno
        lEsercizio.DataInizio = New Date(pAnno, 1, 1)
        lEsercizio.DataFine = New Date(pAnno, 12, 31)
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        Return lEsercizio
    End Function

    ''' <summary>A supplier with withholding under tax code pTributo, saved.</summary>
    Friend Shared Function NuovoFornitore(pRagioneSociale As String, pCodiceFiscale As String, pTributo As String) As CAnagrafica
        Dim lFornitore As New CAnagrafica
        lFornitore.GestoreDb = MainDB
        lFornitore.RagioneSociale = pRagioneSociale
        lFornitore.CodiceFiscale = pCodiceFiscale
        lFornitore.LinkCodiceRitenutaAcconto = Tributo(pTributo)
        Assert.Equal(SqlRisultato.srOk, lFornitore.Persisti(True, False))
        Return lFornitore
    End Function

    ''' <summary>
    ''' An expense entry of the year with the supplier's invoice (taxable pImponibile, VAT 22%, withholding 20%) and
    ''' a payment of pPagato on pDataPagamento, saved.
    ''' </summary>
    Friend Shared Function NuovaFatturaConRitenuta(pEsercizio As CEsercizio, pFornitore As CAnagrafica, pNumero As String, pData As Date,
                                                   pImponibile As Decimal, pPagato As Decimal, pDataPagamento As Date) As CFattura
        Dim lReg As New CRegistrazioneContabile
        lReg.GestoreDb = MainDB
        lReg.LinkEsercizio = pEsercizio
        lReg.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)))
        lReg.Data = pData
        lReg.Descrizione = "Fattura " & pNumero & " " & pFornitore.RagioneSociale
        Dim lIVA As Decimal = Math.Round(pImponibile * 0.22D, 2)
        Dim lRitenuta As Decimal = Math.Round(pImponibile * 0.2D, 2)
        Dim lCapitolo As New CCapitolo
        lCapitolo.GestoreDb = MainDB
        lCapitolo.LinkEsercizio = pEsercizio
        lCapitolo.Nome = "Manutenzioni " & pNumero
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(pEsercizio)
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, False))
        lCapitolo.LinkTabellaMillesimale = lTabella
        Assert.Equal(SqlRisultato.srOk, lCapitolo.Persisti(True, False))
        Dim lSottocapitolo As New CSottocapitolo
        lSottocapitolo.GestoreDb = MainDB
        lSottocapitolo.LinkCapitolo = lCapitolo
        lSottocapitolo.LinkEsercizio = pEsercizio
        lSottocapitolo.Descrizione = "Idraulico " & pNumero
        Assert.Equal(SqlRisultato.srOk, lSottocapitolo.Persisti(True, False))
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lReg.Dettagli.AggiungiNuovo()
        lRiga.LinkSottocapitolo = lSottocapitolo
        lRiga.Importo = pImponibile + lIVA
        lRiga.Descrizione = lReg.Descrizione
        lReg.Importo = pImponibile + lIVA
        Dim lFattura As CFattura = lReg.Fatture.AggiungiNuovo()
        lFattura.LinkAnagrafica = pFornitore
        lFattura.Numero = pNumero
        lFattura.Data = pData
        lFattura.Imponibile = pImponibile
        lFattura.PercentualeIVA = 22
        lFattura.IVA = lIVA
        lFattura.PercentualeRitenutaAcconto = 20
        lFattura.RitenutaAcconto = lRitenuta
        lFattura.Totale = pImponibile + lIVA
        lFattura.Netto = pImponibile + lIVA - lRitenuta
        If pPagato <> 0 Then
            Dim lPagamento As CRegistrazioneContabile_Pagamento = lReg.Pagamenti.AggiungiNuovo()
            lPagamento.LinkEsercizio = pEsercizio
            lPagamento.Data = pDataPagamento
            lPagamento.Importo = pPagato
            lPagamento.Descrizione = "Bonifico"
        End If
        Assert.Equal(SqlRisultato.srOk, lReg.Persisti(True, False))
        Assert.NotEqual(0, lFattura.Id)
        Return lFattura
    End Function

    ''' <summary>The withholding to book as the menu lists them (MostraRitenuteDaContabilizzare), for one invoice.</summary>
    Private Shared Function RitenutaDaContabilizzare(pFattura As CFattura) As CRitenutaDaContabilizzare
        ' The program makes the view once frmMain has started.
        gProgrammaInizializzato = True
        Dim lElenco As New CPerCollection(True, Nothing, MainDB)
        Try
            lElenco.CaricaElementi(GetType(CRitenutaDaContabilizzare), "", False, TipoCaricamentoFigli.Delegato)
            Return lElenco.Cast(Of CRitenutaDaContabilizzare).FirstOrDefault(Function(r) r.LinkFattura.Id = pFattura.Id)
        Finally
            gProgrammaInizializzato = False
        End Try
    End Function

    <Fact>
    Public Sub LaRitenutaDiUnaFatturaPagataSiContabilizzaEVaVersataEntroIl16DelMeseDopo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoEsercizioCondominio("Condominio Ritenute 1", "80000010001", 2031)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Idraulica Uno", "RSSMRA80A01H501U", "1040")
        Dim lFattura As CFattura = NuovaFatturaConRitenuta(lEsercizio, lFornitore, "F1", New Date(2031, 2, 10), 1000D, 1020D, New Date(2031, 3, 20))

        Dim lDaContabilizzare As CRitenutaDaContabilizzare = RitenutaDaContabilizzare(lFattura)
        Assert.NotNull(lDaContabilizzare)
        Assert.Equal(200D, lDaContabilizzare.GetRitenutaDaContabilizzare())
        Assert.True(lDaContabilizzare.Contabilizza())
        Assert.Null(RitenutaDaContabilizzare(lFattura))

        Dim lDaVersare As New CRitenuteDaVersare
        lDaVersare.LinkCondominio = lEsercizio.LinkCondominio
        Dim lRitenuta As CRitenutaDaVersare = lDaVersare.Ritenute.Cast(Of CRitenutaDaVersare).Single()
        Assert.Equal(200D, lRitenuta.RitenutaDaVersare)
        Assert.Equal({3, 2031}, {lRitenuta.MeseRiferimento, lRitenuta.AnnoRiferimento})
        Assert.Equal("1040", lRitenuta.GetCatalogoCodiceTributo().Valore)
        Assert.Equal(New Date(2031, 4, 16), lRitenuta.GetDataScadenza())
    End Sub

    <Fact>
    Public Sub LaRitenutaSuUnPagamentoParzialeEProporzionaleELaScadenzaCadeSulPrimoGiornoLavorativo()
        ' 200.00 withheld on a net of 1,020.00: a payment of 333.33 owes 65.36 (rounded half away from zero).
        Assert.Equal(65.36D, CRitenuteOperate_Dettaglio.CalcolaRitenutaOperata(200D, 1020D, 333.33D))
        Assert.Equal(200D, CRitenuteOperate_Dettaglio.CalcolaRitenutaOperata(200D, 1020D, 1020D))
        Assert.Equal(0D, CRitenuteOperate_Dettaglio.CalcolaRitenutaOperata(200D, 1020D, 0D))
        ' July's withholding is due on 16 August; in 2031 that is a Saturday, so Monday the 18th. December's goes
        ' into the next year.
        Assert.Equal(New Date(2031, 8, 18), CRitenutaDaVersare.CalcolaDataScadenza(2031, 7))
        Assert.Equal(New Date(2032, 1, 16), CRitenutaDaVersare.CalcolaDataScadenza(2031, 12))
        Assert.Equal(Date.MinValue, CRitenutaDaVersare.CalcolaDataScadenza(2031, 0))
    End Sub

    <Fact>
    Public Sub SottoLaSogliaMinimaLaRitenutaAttendeSalvoQuellaDiDicembre()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lMarzo As CEsercizio = NuovoEsercizioCondominio("Condominio Soglia Marzo", "80000020000", 2032)
        Dim lDicembre As CEsercizio = NuovoEsercizioCondominio("Condominio Soglia Dicembre", "80000030009", 2032)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Elettricista Due", "VRDLGU75B02F205A", "1040")
        ' Withholding of 40.00 paid in March and of 20.00 paid in December, both under the 100.00 threshold.
        For Each lDato In {(lMarzo, New Date(2032, 3, 5)), (lDicembre, New Date(2032, 12, 5))}
            Dim lImponibile As Decimal = If(lDato.Item2.Month = 3, 200D, 100D)
            Dim lFattura As CFattura = NuovaFatturaConRitenuta(lDato.Item1, lFornitore, "S" & lDato.Item2.Month, lDato.Item2.AddDays(-3),
                                                               lImponibile, lImponibile * 1.02D, lDato.Item2)
            Assert.True(RitenutaDaContabilizzare(lFattura).Contabilizza())
        Next

        For Each lEsercizio In {lMarzo, lDicembre}
            Dim lSenzaSoglia As New CRitenuteDaVersare
            lSenzaSoglia.LinkCondominio = lEsercizio.LinkCondominio
            Assert.Single(lSenzaSoglia.Ritenute)
            Dim lConSoglia As New CRitenuteDaVersare
            lConSoglia.LinkCondominio = lEsercizio.LinkCondominio
            lConSoglia.UsaImportoSoglia = True
            Assert.Equal(If(lEsercizio Is lDicembre, 1, 0), lConSoglia.Ritenute.Count)
        Next
    End Sub

    <Fact>
    Public Sub IRecordDiTestaEDiCodaDelFileF24TelematicoHannoLaLunghezzaEICampiDelTracciato()
        Dim lFlusso As New CFlussoF24
        Dim lFile As New CFileF24Entratel
        Dim lCondominio As New CAnagrafica
        lCondominio.SetId(9101)
        lCondominio.RagioneSociale = "Condominio Via Roma 3"
        lCondominio.CodiceFiscale = "80000040008"
        lFile.Fornitore = lCondominio
        For Each lNumero In {3, 1}
            Dim lRecordM As New CFileF24Entratel_M
            For i As Integer = 1 To lNumero
                lRecordM.Disposizioni10.Add(New CDisposizione10_F24)
            Next
            lFile.ListaRecordM.Add(lRecordM)
        Next

        Dim lTesta As String = lFlusso.CreaTestaEntratel(eTipoF24Entratel.Contribuente, lFile, "Prova")
        Assert.Equal(1900, lTesta.Length)
        ' A taxpayer that is not a person (11-digit code): type 14, the code on 16, the name in the company block.
        Assert.StartsWith("A" & Space(14) & "F24A0" & "14" & "80000040008     ", lTesta)
        Assert.Equal("CONDOMINIO VIA ROMA 3".PadRight(60), lTesta.Substring(38 + 177, 60))
        Assert.Equal(" ", lTesta.Substring(439, 1))
        Assert.Equal("001002", lTesta.Substring(521, 6))
        Assert.EndsWith("A" & vbCrLf, lTesta)
        Assert.Equal("E", lFlusso.CreaTestaEntratel(eTipoF24Entratel.Intermediario, lFile, "Prova").Substring(439, 1))

        ' The tail counts the V records (one per payment order) and the M records.
        Dim lCoda As String = lFlusso.CreaCodaEntratel(eTipoF24Entratel.Contribuente, lFile, "Prova")
        Assert.Equal(1900, lCoda.Length)
        Assert.StartsWith("Z" & Space(14) & "000000004" & "000000002", lCoda)
    End Sub

    <Fact>
    Public Sub LaCUDelCondominioSiCostruisceDalleRitenuteOperateESegnalaIlCodiceFiscaleErrato()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoEsercizioCondominio("Condominio CU", "80000050007", 2033)
        Dim lBuono As CAnagrafica = NuovoFornitore("Giardini Verdi srl", "01234567897", "1040")
        Dim lErrato As CAnagrafica = NuovoFornitore("Imbianchini Neri srl", "80000060006", "1040")
        ' The code came in wrong with an imported invoice (the registry form refuses it): its check digit is off.
        MainDB.EseguiSqlConParametri("UPDATE anagrafica SET cf = @p0 WHERE id = @p1", "80000060005", lErrato.Id)
        NuovaFatturaConRitenuta(lEsercizio, lBuono, "C1", New Date(2033, 5, 2), 500D, 510D, New Date(2033, 5, 20))
        NuovaFatturaConRitenuta(lEsercizio, lErrato, "C2", New Date(2033, 6, 2), 300D, 306D, New Date(2033, 6, 20))

        ' The kinds of submission (new, replacement, cancellation) as the program's patch makes them.
        mMSPatch.Patch_FiscaliTipologiaInvio(Nothing, Nothing)
        Assert.Equal("0", MainGestoreFiscali.Catalogo_NuovoInvio.Valore)

        ' As the CU menu does: the withholding operated in the year for the condominium, one model per condominium.
        Dim lOperate As New CRitenuteOperate
        lOperate.AnnoFiscale = 2033
        lOperate.IncludiRitenuteOperate = True
        lOperate.Condomini.AggiungiNuovo(lEsercizio.LinkCondominio)
        Dim lDettagli = lOperate.Dettagli.Cast(Of CRitenuteOperate_Dettaglio).OrderBy(Function(d) d.RitenutaOperata).ToList()
        Assert.Equal({60D, 100D}, lDettagli.Select(Function(d) d.RitenutaOperata))
        Dim lModello As CFiscali_Modello_CU = lOperate.InizializzaModelli(lOperate.Dettagli).Cast(Of CFiscali_Modello_CU).Single()

        lModello.ElaboraDati()

        ' The supplier's wrong code is reported under its name; the condominium's numeric code is accepted.
        Dim lTesti As List(Of String) = lModello.Log.Select(Function(m) m.Testo).ToList()
        Dim lIndice As Integer = lTesti.IndexOf("Imbianchini Neri srl")
        Assert.True(lIndice >= 0, String.Join(" | ", lTesti))
        Assert.Equal("Codice fiscale numerico non valido (cifra di controllo errata)", lTesti(lIndice + 1))
        Assert.DoesNotContain(lTesti, Function(t) t.StartsWith("Codice fiscale del condominio errato"))
        Assert.Equal(eFiscali_RisultatoVerificaDati.Errore, lModello.RisultatoVerificaDati)
    End Sub

    <Fact>
    Public Sub IlFileTelematicoDellaCUHaIRecordDelTracciatoESiInviaAlCentroServizi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        mMSPatch.Patch_FiscaliTipologiaInvio(Nothing, Nothing)
        Dim lEsercizio As CEsercizio = NuovoEsercizioCondominio("Condominio CU tracciato", "80000070005", 2034)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Ascensori Blu srl", "01234567897", "1040")
        NuovaFatturaConRitenuta(lEsercizio, lFornitore, "T1", New Date(2034, 3, 2), 1000D, 1020D, New Date(2034, 3, 20))
        Dim lOperate As New CRitenuteOperate
        lOperate.AnnoFiscale = 2034
        lOperate.IncludiRitenuteOperate = True
        lOperate.Condomini.AggiungiNuovo(lEsercizio.LinkCondominio)
        Dim lModello As CFiscali_Modello_CU = lOperate.InizializzaModelli(lOperate.Dettagli).Cast(Of CFiscali_Modello_CU).Single()
        lModello.ElaboraDati()

        Dim lTesto As String = lModello.CreaTesto("CU")
        ' Records B, D (the supplier) and H (its amounts), each of 1,898 characters and a line end.
        Dim lRecord As String() = lTesto.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, lRecord.Length)
        Assert.Equal(3 * 1900, lTesto.Length)
        Assert.All(lRecord, Sub(r) Assert.Equal(1898, r.Length))
        Assert.All(lRecord, Sub(r) Assert.EndsWith("A", r))
        Assert.StartsWith("B80000070005     00000001", lRecord(0))
        Assert.StartsWith("D80000070005     0000000101234567897     00001", lRecord(1))
        Assert.StartsWith("H80000070005     0000000101234567897     00001", lRecord(2))

        ' The submission writes the file: head A (supply CUR of the next year, the intermediary), the model, tail Z.
        Dim lInvio As New CFiscali_Invio_CU
        lInvio.AnnoFiscale = 2034
        lInvio.DatiPresentazione = New CFiscali_DatiPresentazione With {.Intermediario_CF = "RSSMRA80A01H501U"}
        lInvio.Modelli.AggiungiNuovo(lModello)
        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "cu_" & Guid.NewGuid.ToString("N") & ".cur")
        Assert.True(lInvio.CreaFile(lFile), String.Join(" | ", lInvio.Log.Select(Function(m) m.Testo)))
        Dim lRighe As String() = IO.File.ReadAllLines(lFile)
        Assert.Equal(5, lRighe.Length)
        Assert.StartsWith("A" & Space(14) & "CUR35" & "10" & "RSSMRA80A01H501U", lRighe(0))
        Assert.StartsWith("Z" & Space(14) & "000000001" & "000000000" & "000000001" & "000000000" & "000000000" & "000000001", lRighe(4))

        ' Sent to the services stand-in, which records it among the sendings of the customer.
        Dim lConfigurazione As CConfigurazioneVersione = gConfigurazioneVersione
        Dim lStudio As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        Dim lIndirizzo As String = ""
        gConfigurazioneVersione = New CConfigurazioneVersione
        MainGestoreServizi.ServerTest = False
        MainGestoreServizi.ResetServizi()
        Dim lServer As StandIn = StandIn.AvviaServiziServer(lIndirizzo)
        Try
            gConfigurazioneVersione.File.URL_Servizi = lIndirizzo
            MainInstaller.AnagraficaStudio = New CAnagraficaStudio With {.CodiceCliente = "004712", .CodiceControlloOnline = "prova"}
            Dim lServizi As New CPerCollection(GetType(CCatalogo))
            lServizi.AggiungiNuovo(New CCatalogo With {.Valore = "CU", .Descrizione = "Certificazione Unica", .DescrizioneBreve = "CU"})
            MainDB.CollezioniGlobali("ServiziGeCo") = lServizi
            Dim lLog As New List(Of CMessaggio)
            ' (Its return stays False here: in demo state the service has no reseller, whose contact the success
            ' message reads.)
            lInvio.UploadFile(lLog, lFile, False)
            Assert.Contains(lLog, Function(m) m.Testo.Contains("file ricevuto correttamente dal server ""Certificazione Unica"""))
            Dim lRegistrati As String() = IO.Directory.GetFiles(lServer.CartellaDati, "*_fiscali_cu.txt", IO.SearchOption.AllDirectories)
            Assert.Equal(IO.File.ReadAllText(lFile), IO.File.ReadAllText(Assert.Single(lRegistrati)))
        Finally
            MainDB.CollezioniGlobali.Remove("ServiziGeCo")
            gConfigurazioneVersione = lConfigurazione
            MainInstaller.AnagraficaStudio = lStudio
            MainGestoreServizi.ResetServizi()
            lServer.Dispose()
            IO.File.Delete(lFile)
            IO.File.Delete(lInvio.GetPercorsoFileLog(lFile))
        End Try
    End Sub

End Class
