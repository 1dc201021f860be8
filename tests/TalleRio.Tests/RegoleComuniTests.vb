''' <summary>
''' The common text, date and number rules, each reached through the program's own code that relies on it: the
''' amount in words of an instalment slip, the fixed-width closing record of the F24 telematic file, the F24 flow's
''' file name cut to a length, the period shared by a chapter and a person's quota in a share row, the table rows of a unit overlapping a period, the
''' message of the rows removed from a millesimal table, the VAT-number check of a company's deduction.
''' </summary>
<Collection("Archivio")>
Public Class RegoleComuniTests

    ''' <summary>
    ''' Most tests here build objects in memory with GestoreDb set and SetId instead of saving them,
    ''' so the fixture is held but not checked.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    <Fact>
    Public Sub LImportoDelBollettinoDiRataSiScriveInLettereConICentesimi()
        Dim lTesti As New List(Of String)
        ' The amounts cover ordinary cents, a one-digit cent value padded to two digits (21.08
        ' gives "/08"), a whole amount with "/00", one million, and a zero integer part
        ' ("zero/99"). The text is read from Testo3 of the slip row.
        For Each lImporto As Double In {1230.5, 21.08, 183, 1000000, 0.99}
            lTesti.Add(CR_InizializzaDettaglioBollettinoRata(1, 2, 1, New Date(2024, 3, 1), lImporto, "Rata 1", "Rate 2024").Testo3)
        Next
        Assert.Equal({"milleduecentotrenta/50", "ventuno/08", "centottantatré/00", "unmilione/00", "zero/99"}, lTesti.ToArray)
    End Sub

    <Fact>
    Public Sub IlRecordDiCodaDelFileF24RiempieIContatoriDiZeriALarghezzaFissa()
        Dim lFile As New CFileF24Entratel
        Dim lM1 As New CFileF24Entratel_M
        Dim lM2 As New CFileF24Entratel_M
        ' Three dispositions in the first M record and one in the second, so the two counters
        ' differ: 3 + 1 = 4 dispositions in total and 2 M records.
        For i As Integer = 1 To 3
            lM1.Disposizioni10.Add(New CDisposizione10_F24)
        Next
        lM2.Disposizioni10.Add(New CDisposizione10_F24)
        lFile.ListaRecordM.Add(lM1)
        lFile.ListaRecordM.Add(lM2)

        Dim lRecord As String = New CFlussoF24().CreaCodaEntratel(eTipoF24Entratel.Intermediario, lFile, "Prova")

        Assert.Equal(1900, lRecord.Length)
        ' Layout: "Z", 14 spaces, the disposition count and the M-record count each zero-padded to
        ' nine digits, 1864 spaces, "A", then CRLF, for 1 + 14 + 9 + 9 + 1864 + 1 + 2 = 1900
        ' characters.
        Assert.Equal("Z" & New String(" "c, 14) & "000000004" & "000000002" & New String(" "c, 1864) & "A" & vbCrLf, lRecord)
    End Sub

    <Fact>
    Public Sub IlNomeDelFileDelFlussoF24SiTroncaAllaLunghezzaMassima()
        Dim lFlusso As New CFlussoF24
        lFlusso.GestoreDb = MainDB
        ' The padded description shows that the spaces are trimmed before cutting: the trimmed
        ' text is 19 characters, so 12 cuts it to "Ritenute mar", 19 fits exactly, and 40 adds no
        ' padding.
        lFlusso.Descrizione = "  Ritenute marzo 2024  "
        Assert.Equal("Ritenute mar", lFlusso.SuggerisciNomeFile(Nothing, 12))
        Assert.Equal("Ritenute marzo 2024", lFlusso.SuggerisciNomeFile(Nothing, 19))
        Assert.Equal("Ritenute marzo 2024", lFlusso.SuggerisciNomeFile(Nothing, 40))
    End Sub

    ''' <summary>A share row of a chapter for a person whose quota runs pDal..pAl (Date.MinValue = open).</summary>
    Private Shared Function RigaCapitolo(pDal As Date, pAl As Date) As CCR_Item1
        Dim lCapitolo As New CCapitolo
        lCapitolo.GestoreDb = MainDB
        lCapitolo.Nome = "Pulizie"
        lCapitolo.DataInizio = New Date(2024, 1, 1)
        lCapitolo.DataFine = New Date(2024, 12, 31)
        lCapitolo.LinkTabellaMillesimale = AnagraficaTests.NuovaTabella(AnagraficaTests.EsercizioInMemoria(2024))
        Dim lSottocapitolo As New CSottocapitolo
        lSottocapitolo.GestoreDb = MainDB
        Dim lQuota As New CQuotaPersona
        lQuota.GestoreDb = MainDB
        lQuota.SetId(1)
        lQuota.DataInizio = pDal
        lQuota.DataFine = pAl
        Dim lRipartizione As New CRipartizione
        lRipartizione.GestoreDb = MainDB
        lRipartizione.LinkCapitolo = lCapitolo
        lRipartizione.LinkSottocapitolo = lSottocapitolo
        lRipartizione.LinkQuotaPersona = lQuota
        Return CR_SR_InizializzaRipartizione(eTipoRiferimentoRipartizione.eTRR_Nessuno, New CCR_Anagrafica, lRipartizione,
                                             eEvidenziaRipartizione.eER_Capitolo, True)
    End Function

    <Fact>
    Public Sub LaRigaDelCapitoloMostraIlPeriodoInComuneConLaQuotaDellaPersona()
        ' The quota is intersected with the chapter's year. An open end stops at 31/12/2024, and a
        ' start in 2023 is raised to 01/01/2024. A quota that covers the whole chapter yields the
        ' bare name, with no period.
        Assert.Equal("Pulizie dal 01/03/2024 al 31/12/2024", RigaCapitolo(New Date(2024, 3, 1), Date.MinValue).Testo3)
        Assert.Equal("Pulizie dal 01/01/2024 al 30/06/2024", RigaCapitolo(New Date(2023, 3, 1), New Date(2024, 6, 30)).Testo3)
        Assert.Equal("Pulizie", RigaCapitolo(New Date(2024, 1, 1), New Date(2024, 12, 31)).Testo3)
    End Sub

    <Fact>
    Public Sub LaRigaDiUnaSpesaAlNettoDellIVAScorporaLAliquotaDallImportoRegistrato()
        Dim lRegistrazione As New CRegistrazioneContabile
        lRegistrazione.GestoreDb = MainDB
        Dim lFattura As CFattura = lRegistrazione.Fatture.AggiungiNuovo
        lFattura.SetId(1)
        lFattura.PercentualeIVA = 22
        Dim lDettaglio As CRegistrazioneContabile_Dettaglio = lRegistrazione.Dettagli.AggiungiNuovo
        lDettaglio.LinkRegistrazioneContabile = lRegistrazione
        lDettaglio.Importo = 122
        Dim lCapitolo As New CCapitolo
        lCapitolo.GestoreDb = MainDB
        lCapitolo.LinkTabellaMillesimale = AnagraficaTests.NuovaTabella(AnagraficaTests.EsercizioInMemoria(2024))
        Dim lRipartizione As New CRipartizione
        lRipartizione.GestoreDb = MainDB
        lRipartizione.LinkCapitolo = lCapitolo
        lRipartizione.LinkSottocapitolo = New CSottocapitolo With {.GestoreDb = MainDB}
        ' The VAT rate is reached from the share through the detail's registration and its 22%
        ' invoice, not set on the share itself.
        lRipartizione.LinkRegistrazioneContabileDettaglio = lDettaglio

        ' 122 with VAT at 22% is 100 net of VAT.
        Assert.Equal(100D, CR_SR_InizializzaRipartizione(eTipoRiferimentoRipartizione.eTRR_Rendiconto, New CCR_Anagrafica, lRipartizione,
                                                         eEvidenziaRipartizione.eER_Nessuno, False, True).Importo1)
    End Sub

    <Fact>
    Public Sub LeRigheDellUnitaSonoQuelleCheSiSovrappongonoAlPeriodoEstremiCompresi()
        ' Unit 1 has two rows: 100 for the first half of the year and 120 from 1 July with an
        ' unset end (Date.MinValue). Unit 2's row must never appear when unit 1 is asked for.
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(AnagraficaTests.EsercizioInMemoria(2024))
        Dim lUI1 As CUnitàImmobiliare = AnagraficaTests.NuovaUI(1, "Rossi")
        Dim lUI2 As CUnitàImmobiliare = AnagraficaTests.NuovaUI(2, "Bianchi")
        Dim lPrimoSemestre As CMillesimiUI = AnagraficaTests.AggiungiMillesimi(lTabella, lUI1, 100, New Date(2024, 1, 1), New Date(2024, 6, 30))
        Dim lSecondoSemestre As CMillesimiUI = AnagraficaTests.AggiungiMillesimi(lTabella, lUI1, 120, New Date(2024, 7, 1), Date.MinValue)
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI2, 200, New Date(2024, 1, 1), New Date(2024, 12, 31))
        Dim lContatore As New CContatore_Lettura
        lContatore.GestoreDb = MainDB

        ' 1 to 15 June falls only inside the first-half row.
        Dim lGiugno As CPerCollection = lContatore.GetMillesimiUI(lTabella, 1, New Date(2024, 6, 1), New Date(2024, 6, 15))
        Assert.Equal(1, lGiugno.Count)
        Assert.Same(lPrimoSemestre, lGiugno(0))

        ' The last day of one row and the first of the next both count; an unset end is open.
        Assert.Equal(2, lContatore.GetMillesimiUI(lTabella, 1, New Date(2024, 6, 30), New Date(2024, 7, 1)).Count)
        ' A period in 2025 lies past every set end, so only the open-ended row matches. A period
        ' in 2023 precedes every start and matches nothing.
        Dim lAnnoDopo As CPerCollection = lContatore.GetMillesimiUI(lTabella, 1, New Date(2025, 3, 1), New Date(2025, 3, 31))
        Assert.Equal(1, lAnnoDopo.Count)
        Assert.Same(lSecondoSemestre, lAnnoDopo(0))
        Assert.Equal(0, lContatore.GetMillesimiUI(lTabella, 1, New Date(2023, 1, 1), New Date(2023, 12, 31)).Count)
    End Sub

    <Fact>
    Public Sub IlMessaggioDelleRigheEliminateVaAlSingolareOAlPlurale()
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = "Via Roma 1"
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(2024)
        lEsercizio.LinkCondominio = lCondominio
        Dim lTesti As New List(Of String)
        ' Each pass builds a fresh table with one real row and then one or two zero-millesimi
        ' rows. The cleanup must return True and log exactly one message, in the singular for one
        ' row and the plural for two.
        For lRigheVuote As Integer = 1 To 2
            Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
            AnagraficaTests.AggiungiMillesimi(lTabella, AnagraficaTests.NuovaUI(1, "Rossi"), 100, New Date(2024, 1, 1), New Date(2024, 12, 31))
            For i As Integer = 1 To lRigheVuote
                AnagraficaTests.AggiungiMillesimi(lTabella, AnagraficaTests.NuovaUI(1 + i, "Vuota"), 0, New Date(2024, 1, 1), New Date(2024, 12, 31))
            Next
            Dim lLog As New List(Of CMessaggio)
            Assert.True(lTabella.EliminaDatiErrati(False, lLog))
            lTesti.Add(lLog.Single.Testo)
        Next
        Assert.Equal({"1 riga eliminata in: ""Proprietà generale""", "2 righe eliminate in: ""Proprietà generale"""}, lTesti.ToArray)
    End Sub

    <Fact>
    Public Sub LaDetrazioneDellAziendaVuoleUnaPartitaIVAValida()
        Dim lCertificazione As New CCertificazioneSpeseStraordinarie
        lCertificazione.GestoreDb = MainDB
        Dim lTelematica As New CCertificazioneSpeseStraordinarie_Telematica
        lTelematica.GestoreDb = MainDB
        lTelematica.LinkCertificazioneStraordinaria = lCertificazione
        Dim lTesta As New CCertificazioneSpeseStraordinarie_Telematica_Testa
        lTesta.GestoreDb = MainDB
        lTesta.LinkCertificazioneStraordinariaTelematica = lTelematica
        ' The intervention is linked up through head, telematic and certification objects, all
        ' held in memory, with a type whose Valore is "1" and Id 1 set through SetId.
        Dim lTipo As New CCatalogo
        lTipo.GestoreDb = MainDB
        lTipo.SetId(1)
        lTipo.Valore = "1"
        Dim lIntervento As New CCertificazioneSpeseStraordinarie_Telematica_Intervento
        lIntervento.GestoreDb = MainDB
        lIntervento.LinkTesta = lTesta
        lIntervento.LinkTipo = lTipo

        ' Two eleven-digit values pass. A third that differs from the first only in its last digit
        ' fails, so more than the length is checked. A ten-character value and a sixteen-character
        ' alphanumeric value also fail.
        Assert.True(lIntervento.IsDetraibilePerAzienda("01234567897"))
        Assert.True(lIntervento.IsDetraibilePerAzienda("12345678903"))
        Assert.False(lIntervento.IsDetraibilePerAzienda("01234567890"))
        Assert.False(lIntervento.IsDetraibilePerAzienda("0123456789"))
        Assert.False(lIntervento.IsDetraibilePerAzienda("RSSMRA80A01H501U"))
    End Sub

End Class
