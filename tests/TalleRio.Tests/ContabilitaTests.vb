''' <summary>
''' The rules the accounting rests on: an amount allocated over a millesimal table by unit, role and person and rounded
''' to the cent, the year-end balance carried into the next year, instalments rounded to the euro, an entry's amount
''' spread over its lines in proportion, late interest. The quotas, units and tables are kept in memory with an Id of
''' their own, as the allocation keys them by Id.
''' </summary>
<Collection("Archivio")>
Public Class ContabilitaTests

    ''' <summary>
    ''' Fixture shared by the "Archivio" collection; each test first asserts that its setup
    ''' succeeded and reports the setup message if it did not.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    ''' <summary>
    ''' xUnit passes the collection fixture to the constructor, so every test class in the
    ''' "Archivio" collection receives the same instance.
    ''' </summary>
    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>
    ''' The optional dates default to Date.MinValue, the value Nothing gives a Date. The first test
    ''' uses that for quotas that hold their unit for the whole year.
    ''' </summary>
    Private Shared Function NuovaQuota(pEsercizio As CEsercizio, pId As Integer, pUI As CUnitàImmobiliare, pRuolo As CCatalogo, pPercentuale As Double,
                                       Optional pDal As Date = Nothing, Optional pAl As Date = Nothing) As CQuotaPersona
        ' The person gets the quota's Id, so each quota has its own person. The residual test
        ' compares people by this Id.
        Dim lPersona As New CAnagrafica
        lPersona.SetId(pId)
        ' Adding the quota to the year's QuotePersona is what lets GetQuotaPersonaCorrispondente2
        ' find it there in the carry-over test.
        Dim lQuota As CQuotaPersona = pEsercizio.QuotePersona.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lQuota.SetId(pId)
        lQuota.LinkEsercizio = pEsercizio
        lQuota.LinkUI = pUI
        lQuota.LinkAnagrafica = lPersona
        lQuota.LinkTipoRuolo = pRuolo
        lQuota.Percentuale = pPercentuale
        lQuota.DataInizio = pDal
        lQuota.DataFine = pAl
        Return lQuota
    End Function

    <Fact>
    Public Sub UnaSpesaSiRipartiscePerMillesimiPerRuoloEPerPeriodoAlCentesimo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPR As CCatalogo = AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lIN As CCatalogo = AnagraficaTests.Ruolo("IN", "Inquilino")
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(2034)
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
        lTabella.SetId(8200)
        Dim lUI1 As CUnitàImmobiliare = AnagraficaTests.NuovaUI(8201, "Int. 1")
        Dim lUI2 As CUnitàImmobiliare = AnagraficaTests.NuovaUI(8202, "Int. 2")
        Dim lUI3 As CUnitàImmobiliare = AnagraficaTests.NuovaUI(8203, "Int. 3")
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI1, 500, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        ' Unit 2's 300 millesimi of 1,000.02 give 300.006. Split 70/30 by role, that is 210.0042
        ' and 90.0018, which round to 210.00 and 90.00.
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI2, 300, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 70, "IN", 30)
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI3, 200, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        Dim lUno As CQuotaPersona = NuovaQuota(lEsercizio, 8301, lUI1, lPR, 100)
        Dim lDueProp As CQuotaPersona = NuovaQuota(lEsercizio, 8302, lUI2, lPR, 100)
        Dim lDueInq As CQuotaPersona = NuovaQuota(lEsercizio, 8303, lUI2, lIN, 100)
        ' Unit 3 is sold at the end of April (120 days of 365 to the seller), the buyer holds it from May.
        Dim lVenditore As CQuotaPersona = NuovaQuota(lEsercizio, 8304, lUI3, lPR, 100, New Date(2034, 1, 1), New Date(2034, 4, 30))
        ' May 1 to December 31 is 245 days. 245/365 of unit 3's 200.004 is 134.2493, rounded to
        ' 134.25. The seller's 120/365 gives 65.7547, rounded to 65.75.
        Dim lAcquirente As CQuotaPersona = NuovaQuota(lEsercizio, 8305, lUI3, lPR, 100, New Date(2034, 5, 1), New Date(2034, 12, 31))

        Dim lRiparto As New CRipartizioni
        ' The arguments are the amount, the table, the period it covers and a description. The
        ' table's millesimi and the quotas' dates decide the shares.
        lRiparto.AggiungiImportoDaRipartire(1000.02, lTabella, lEsercizio.DataInizio, lEsercizio.DataFine, "Pulizie")
        lRiparto.Ripartisci(False)

        ' The log is checked first, so an allocation that reported problems fails here with its
        ' messages joined, before any amount is compared.
        Assert.True(lRiparto.LOG.Count = 0, String.Join("; ", lRiparto.LOG.Select(Function(m) m.Testo)))
        ' The shares rounded to the cent add up to 1,000.01: the missing cent goes to the largest share.
        Assert.Equal(500.02D, lRiparto.GetImportoQuotaPersona(lUno))
        Assert.Equal(210.0D, lRiparto.GetImportoQuotaPersona(lDueProp))
        Assert.Equal(90.0D, lRiparto.GetImportoQuotaPersona(lDueInq))
        Assert.Equal(65.75D, lRiparto.GetImportoQuotaPersona(lVenditore))
        Assert.Equal(134.25D, lRiparto.GetImportoQuotaPersona(lAcquirente))
        ' After the cent is moved, the shares add back to exactly the amount entered.
        Assert.Equal(1000.02D, lRiparto.GetTotaleRipartito())
    End Sub

    <Fact>
    Public Sub IlSaldoDiFineAnnoSiCalcolaESiRiportaSullaQuotaCorrispondenteDelNuovoEsercizio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPR As CCatalogo = AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lIN As CCatalogo = AnagraficaTests.Ruolo("IN", "Inquilino")
        Dim lUI As CUnitàImmobiliare = AnagraficaTests.NuovaUI(8401, "Int. 7")
        Dim lVecchio As CEsercizio = RegolaDiRipartizioneTests.NuovoEsercizio("2039")
        Dim lProprietario As CQuotaPersona = NuovaQuota(lVecchio, 8411, lUI, lPR, 100)
        Dim lInquilino As CQuotaPersona = NuovaQuota(lVecchio, 8412, lUI, lIN, 100)
        ' The opening balance is part of the final balance: 100.00 + 250.50 charged − 200.00 paid
        ' = 150.50.
        lProprietario.SaldoIniziale = 100D

        ' The statement of the year charges 250.50 to the owner, who pays 200.00 in the year.
        Dim lRendiconto As New CRipartizioni
        ' With no table, pQuotaPersona charges the whole amount straight to that quota. With
        ' neither, the amount is only logged, as a later test shows.
        lRendiconto.AggiungiImportoDaRipartire(250.5, Nothing, Date.MinValue, Date.MinValue, "Spese personali", pQuotaPersona:=lProprietario)
        lRendiconto.Ripartisci(False)
        ' Attaching the statement to the year is how the 250.50 charge reaches the balance
        ' computed below.
        lVecchio.RipartizioneRendiconto = lRendiconto
        Dim lIncasso As New CRegistrazioneContabile
        lIncasso.GestoreDb = MainDB
        lIncasso.LinkEsercizio = lVecchio
        ' The entry type is looked up in the global "TipiRegistrazione" catalogue by Valore, the
        ' enum's integer written as a string.
        lIncasso.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)))
        lIncasso.Data = New Date(2039, 6, 1)
        lIncasso.Descrizione = "Versamento rata"
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo()
        lRiga.LinkQuota = lProprietario
        lRiga.Importo = 200D
        lIncasso.Importo = 200D
        ' The payment must be saved for its 200.00 to count against the owner's balance.
        Assert.Equal(SqlRisultato.srOk, lIncasso.Persisti(True, False))

        Assert.Equal(150.5D, lProprietario.SaldoFinaleCalcolato())
        ' The tenant has no charge and no payment, so the balance is zero.
        Assert.Equal(0D, lInquilino.SaldoFinaleCalcolato())

        ' In the new year the owner is found again by unit, person and role; the tenant has left and gets a residual
        ' quota of his own on the first day of the year.
        Dim lNuovo As CEsercizio = AnagraficaTests.EsercizioInMemoria(2040)
        Dim lStesso As CQuotaPersona = NuovaQuota(lNuovo, 8421, lUI, lPR, 100)
        ' NuovaQuota gave this quota a new person with Id 8421. The old owner's person replaces
        ' it, because the match needs unit, person and role to agree.
        lStesso.LinkAnagrafica = lProprietario.LinkAnagrafica
        ' Same, not Equal: the match returns the quota already in the new year, not a copy of it.
        Assert.Same(lStesso, lNuovo.GetQuotaPersonaCorrispondente2(lProprietario, True))
        ' No tenant quota exists in the new year, so the lookup creates a residual one instead of
        ' returning Nothing.
        Dim lResiduo As CQuotaPersona = lNuovo.GetQuotaPersonaCorrispondente2(lInquilino, True)
        Assert.NotSame(lStesso, lResiduo)
        Assert.True(lResiduo.Residuo)
        Assert.Equal(lInquilino.LinkAnagrafica.Id, lResiduo.LinkAnagrafica.Id)
        Assert.Equal(lIN.Id, lResiduo.LinkTipoRuolo.Id)
        Assert.Equal({New Date(2040, 1, 1), New Date(2040, 1, 1)}, {lResiduo.DataInizio, lResiduo.DataFine})
        ' The residual quota carries no share of the unit; it only holds the carried balance.
        Assert.Equal(0.0, lResiduo.Percentuale)
    End Sub

    <Fact>
    Public Sub LeRateArrotondateAllEuroRaccolgonoIDecimaliSullaPrimaRataSenzaPerdereCentesimi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPR As CCatalogo = AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(2041)
        lEsercizio.SetId(8500)
        Dim lQuota As CQuotaPersona = NuovaQuota(lEsercizio, 8511, AnagraficaTests.NuovaUI(8501, "Int. 8"), lPR, 100, lEsercizio.DataInizio, lEsercizio.DataFine)
        lQuota.LinkAnagrafica.RagioneSociale = "Rossi Mario"

        ' Extraordinary instalments of 1,234.56 charged to the owner, in three instalments of 40%, 30% and 30%.
        Dim lGruppo As New CGruppoRate
        lGruppo.GestoreDb = MainDB
        lGruppo.LinkEsercizio = lEsercizio
        lGruppo.Straordinarie = True
        lGruppo.ApprossimaEuro = True
        lGruppo.RaccogliDecimali = True
        Dim lMese As Integer = 3
        For Each lPercentuale As Double In {40.0, 30.0, 30.0}
            Dim lScadenza As CGruppoRate_Scadenza = lGruppo.Scadenze.AggiungiNuovo()
            lScadenza.Tipo = eTipoScadenzaRata.eTSR_Normale
            ' Months 3, 6 and 9 divided by 3 give instalment numbers 1, 2 and 3.
            lScadenza.Numero = lMese \ 3
            lScadenza.Data = New Date(2041, lMese, 1)
            lScadenza.Percentuale = lPercentuale
            lMese += 3
        Next
        Dim lImporto As CGruppoRate_Ripartizione = lGruppo.Ripartizioni.AggiungiNuovo()
        lImporto.LinkQuotaPersona = lQuota
        lImporto.Importo = 1234.56

        ' The shares are 493.824, 370.368 and 370.368. Rounding to the euro makes the last two
        ' 370, and the first collects the rest: 1,234.56 − 740 = 494.56.
        lGruppo.CalcolaRate(Nothing, Nothing, eTipoSpalmaImportoSuRate.eTSISR_Equamente)

        ' Cancelled instalments are left out, and the rest are sorted by date so the first
        ' instalment comes first.
        Dim lRate = lGruppo.GetRate(False).Cast(Of CRata).Where(Function(r) Not r.Annullata).OrderBy(Function(r) r.Data).Select(Function(r) r.Importo).ToArray()
        Assert.Equal({494.56D, 370D, 370D}, lRate)
    End Sub

    <Fact>
    Public Sub UnaSpesaSenzaTabellaNeNominativoNonSiRipartisceEFinisceNelLog()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lRiparto As New CRipartizioni
        lRiparto.AggiungiImportoDaRipartire(50, Nothing, Date.MinValue, Date.MinValue, "Cancelleria")
        lRiparto.Ripartisci(False)

        ' Nothing is allocated when the amount has no destination, and exactly one log message
        ' explains why.
        Assert.Equal(0D, lRiparto.GetTotaleRipartito())
        Assert.Single(lRiparto.LOG)
        Assert.Contains("senza tabella millesimale né nominativo", lRiparto.LOG(0).Testo)
    End Sub

    <Fact>
    Public Sub RaggruppandoPerTabellaUnAddebitoPersonaleRestaSullaSuaRigaELaTabellaSullaPropria()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPR As CCatalogo = AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(2044)
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
        lTabella.SetId(8700)
        Dim lUI1 As CUnitàImmobiliare = AnagraficaTests.NuovaUI(8701, "Int. 1")
        Dim lUI2 As CUnitàImmobiliare = AnagraficaTests.NuovaUI(8702, "Int. 2")
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI1, 600, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI2, 400, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        Dim lUno As CQuotaPersona = NuovaQuota(lEsercizio, 8711, lUI1, lPR, 100)
        ' The second quota is not kept; it only gives unit 2's 400 millesimi an owner.
        NuovaQuota(lEsercizio, 8712, lUI2, lPR, 100)

        ' A personal charge has no table, chapter or sub-account: its line has no key of its own.
        Dim lRiparto As New CRipartizioni With {.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerTabellaMillesimale}
        lRiparto.AggiungiImportoDaRipartire(10, Nothing, Date.MinValue, Date.MinValue, "Spese personali", pQuotaPersona:=lUno)
        lRiparto.AggiungiImportoDaRipartire(100, lTabella, lEsercizio.DataInizio, lEsercizio.DataFine, "Pulizie")
        lRiparto.Ripartisci(False)

        ' Two rows come out in the order the amounts were added. The 10.00 personal charge is not
        ' merged into the table's 100.00 row even though it has no key.
        Assert.Equal({10D, 100D}, lRiparto.ImportiRipartiti.Cast(Of CRipartizione).Select(Function(r) r.Importo).ToArray())
    End Sub

    <Fact>
    Public Sub LImportoDiUnaRegistrazioneSiDistribuisceSulleRigheInProporzioneELUltimaAssorbeIlResto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lRegistrazione As New CRegistrazioneContabile
        lRegistrazione.GestoreDb = MainDB
        For Each lImporto As Decimal In {10D, 10D, 10D}
            Dim lRiga As CRegistrazioneContabile_Dettaglio = lRegistrazione.Dettagli.AggiungiNuovo()
            lRiga.Importo = lImporto
        Next

        ' Each line is 10 of 30, a third of 100.00, which rounds to 33.33. The last line takes 100
        ' − 66.66 = 33.34.
        lRegistrazione.ApplicaImportoInProporzioneAiDettagli(lRegistrazione, 100D)

        Dim lRighe = lRegistrazione.Dettagli.Validi(True).Cast(Of CRegistrazioneContabile_Dettaglio).Select(Function(r) r.Importo).ToArray()
        Assert.Equal({33.33D, 33.33D, 33.34D}, lRighe)
        Assert.Equal(100D, lRegistrazione.Importo)
        ' The stored amount and the one GetImporto returns must agree after the lines change.
        Assert.Equal(lRegistrazione.Importo, lRegistrazione.GetImporto())
    End Sub

    <Fact>
    Public Sub GliInteressiDiMoraCorronoDopoLaTolleranzaSuiSaldiDelleRateESiAddebitanoSopraLImportoMinimo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPR As CCatalogo = AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(2042)
        lEsercizio.SetId(8600)
        Dim lRossi As CQuotaPersona = NuovaQuota(lEsercizio, 8611, AnagraficaTests.NuovaUI(8601, "Int. 9"), lPR, 100)
        Dim lBianchi As CQuotaPersona = NuovaQuota(lEsercizio, 8612, AnagraficaTests.NuovaUI(8602, "Int. 10"), lPR, 100)
        Dim lGruppo As New CGruppoRate
        lGruppo.GestoreDb = MainDB
        lGruppo.SetId(8620)
        lGruppo.LinkEsercizio = lEsercizio
        ' The interest calculation is linked only to the year, so the group must be in the year's
        ' GruppiRate for its instalments to be found.
        lEsercizio.GruppiRate.AggiungiNuovo(lGruppo)
        For Each r In {(lRossi, New Date(2042, 3, 1), 0D), (lRossi, New Date(2042, 6, 1), 1000D), (lRossi, New Date(2042, 12, 25), 1000D),
                       (lBianchi, New Date(2042, 12, 1), 300D)}
            Dim lRata As CRata = lGruppo.AggiungiRata(r.Item1)
            lRata.Data = r.Item2
            lRata.Importo = 1000D
            ' Interest runs on SaldoRata, not Importo: the second owner's 1,000.00 instalment
            ' bears interest only on its 300.00 balance, and the first owner's March instalment
            ' has a balance of zero.
            lRata.SaldoRata = r.Item3
        Next

        Dim lInteressi As New CInteressiDiMora
        lInteressi.LinkEsercizio = lEsercizio
        lInteressi.AllaData = New Date(2042, 12, 31)
        lInteressi.TassoAnnuo = 10
        lInteressi.GiorniTolleranza = 10
        lInteressi.ImportoMinimo = 5D

        ' Rossi: 1,000.00 late from 11 June, 203 days at 10% = 55.62; the December instalment is within the tolerance
        ' and the paid one owes nothing. Bianchi: 20 days on 300.00 = 1.64, under the minimum.
        Dim lDettagli = lInteressi.Dettagli.Cast(Of CInteressiDiMora_Dettaglio).ToList()
        Assert.Single(lDettagli)
        ' The June 1 due date plus 10 days of tolerance is June 11. From there to December 31 is
        ' 19+31+31+30+31+30+31 = 203 days. 1,000 × 10% × 203/365 = 55.6164, which rounds to 55.62.
        Assert.Equal(203, lDettagli(0).Giorni)
        Assert.Equal(55.62D, lInteressi.GetTotale())

        ' Charging produces one expense entry with a line for each quota whose interest passed the
        ' minimum.
        Dim lAddebito As CRegistrazioneContabile = lInteressi.AddebitaInteressi(New Date(2043, 1, 15))
        Dim lRighe = lAddebito.Dettagli.Validi(True).Cast(Of CRegistrazioneContabile_Dettaglio).ToList()
        Assert.Single(lRighe)
        Assert.Equal(lRossi.Id, lRighe(0).LinkQuota.Id)
        Assert.Equal(55.62D, lRighe(0).Importo)
        Assert.Equal(55.62D, lAddebito.Importo)
        ' The entry type is compared through its catalogue Valore, the enum's integer written as a
        ' string.
        Assert.Equal(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)), lAddebito.LinkTipo.Valore)
    End Sub

    <Fact>
    Public Sub GliInteressiDiMoraSonoProRataGiornoAlCentesimoESoloSuSaldiScaduti()
        ' 1,000.00 at 5% a year for 73 days is 10.00; 0.005 of a cent rounds away from zero.
        Assert.Equal(10D, CInteressiDiMora.CalcolaInteresse(1000D, 5, 73))
        ' 36.50 × 5% × 1/365 is exactly 0.005.
        Assert.Equal(0.01D, CInteressiDiMora.CalcolaInteresse(36.5D, 5, 1))
        ' A negative balance, money owed to the person, earns no interest and never a negative
        ' amount.
        Assert.Equal(0D, CInteressiDiMora.CalcolaInteresse(-1000D, 5, 73))
        ' Zero days gives zero interest whatever the balance.
        Assert.Equal(0D, CInteressiDiMora.CalcolaInteresse(1000D, 5, 0))
    End Sub

End Class
