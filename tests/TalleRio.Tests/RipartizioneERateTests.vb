''' <summary>
''' The statement's split with a personal charge, the year end balances, the studio invoice with a line out of the
''' scope of VAT, the amount paid of an entry whose amount was typed, and the instalment slips of a group printed and
''' collected by barcode; on a saved condominium with two owners (EsercizioTests.NuovoCondominio: Rossi 600, Bianchi
''' 400 millesimi).
''' </summary>
<Collection("Archivio")>
Public Class RipartizioneERateTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    <Fact>
    Public Sub UnAddebitoPersonaleVaSoloAlNominativoEAllaChiusuraEntraNelSuoSaldo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("P71", 2026, 2000)
        c.Rossi.SaldoIniziale = 50D
        EsercizioTests.Salva(c.Rossi)
        ' 800.00 of common expenses, and Contabilità > Addebita utenza: 80.00 of water to Bianchi on the same sub-account.
        EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 3, 10), 300D)
        EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 6, 10), 500D)
        Dim lAddebito As New CAddebitaUtenza With {.LinkEsercizio = c.Esercizio, .LinkSottocapitolo = c.Sottocapitolo, .LinkQuota = c.Bianchi,
                                                   .Data = New Date(2026, 9, 1), .Descrizione = "Acqua Bianchi", .Importo = 80D}
        Dim lEsito As SqlRisultato
        Assert.Empty(EsercizioTests.ChiudendoIMessaggi(Sub() lEsito = lAddebito.Persisti(True, False)))
        Assert.Equal(SqlRisultato.srOk, lEsito)

        ' The statement shares the 800.00 by millesimi; the 80.00 are Bianchi's alone.
        Dim lRiparto As CRipartizioni = c.Esercizio.CreaRipartoConsuntivo(pMostraLog:=False)
        Assert.Equal({480D, 320D}, {lRiparto.GetImportoQuotaPersona(c.Rossi), lRiparto.GetImportoQuotaPersona(c.Bianchi)})
        ' Contabilità > Estratti conto, on the actual expenses: Rossi owes 50 + 480, Bianchi 320 + 80.
        Dim lEstratto As New CEstrattoConto(eAmbitoEstrattoConto.eAEC_Consuntivo, eTipoEstrattoConto.eTEC_Personale) With {.LinkEsercizio = c.Esercizio}
        Assert.Equal({530D, 400D}, lEstratto.Righe.Cast(Of CMoroso).Select(Function(r) r.Dovuto).ToArray())

        ' Rossi pays 1,250.00 and Bianchi 500.00; the year closed: 50 + 480 - 1,250 and 320 + 80 - 500.
        EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Incasso, New Date(2026, 10, 1), 1250D, c.Rossi)
        EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Incasso, New Date(2026, 10, 2), 500D, c.Bianchi)
        Dim lMessaggi As List(Of String) = EsercizioTests.ChiudendoIMessaggi(Sub() c.Esercizio.ApriChiudi(Nothing), System.Windows.Forms.DialogResult.Yes)
        Assert.Contains(lMessaggi, Function(m) m.Contains("è stato chiuso"))
        Assert.Equal({-720D, -100D}, {c.Rossi.Id, c.Bianchi.Id}.Select(Function(id) CDec(MainDB.LeggiDaSqlConParametri("SELECT saldo_finale FROM quotepersona WHERE id = @p0", id))).ToArray())
    End Sub

    <Fact>
    Public Sub UnaRigaFuoriCampoIVADellaFatturaDelloStudioNonEImponibileNeTassata()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lStudio As New CAnagrafica With {.RagioneSociale = "Amministratore F72"}
        EsercizioTests.Salva(lStudio)
        Dim lAmministratore As New CAmministratore With {.LinkAnagrafica = lStudio}
        EsercizioTests.Salva(lAmministratore)
        Dim lCliente As New CAnagrafica With {.RagioneSociale = "Condominio cliente F72"}
        EsercizioTests.Salva(lCliente)

        ' Fatture di studio: 1,000.00 at 22% and 50.00 of stamp costs ticked "Fuori Campo IVA".
        Dim lFattura As New CFatturaStudio With {.LinkAmministratore = lAmministratore, .LinkAnagrafica = lCliente, .Data = New Date(2026, 11, 30)}
        lFattura.GestoreDb = MainDB
        For Each r In {("Compenso", 1000D, False), ("Spese anticipate", 50D, True)}
            Dim lRiga As CFatturaStudio_Dettaglio = lFattura.Dettagli.AggiungiNuovo()
            lRiga.Descrizione = r.Item1
            lRiga.Importo = r.Item2
            lRiga.PercentualeIVA = 22
            lRiga.FuoriCampoIVA = r.Item3
        Next
        EsercizioTests.Salva(lFattura)
        Assert.Equal({1000D, 220D, 1270D}, {lFattura.Imponibile, lFattura.IVA, lFattura.Totale})
        Assert.Equal(1270D, CDec(MainDB.LeggiDaSqlConParametri("SELECT totale FROM fatturestudio WHERE id = @p0", lFattura.Id)))
        ' The printed VAT summary: the taxable line at 22%, the other at 0% with no tax.
        Assert.Equal({"22:1000:220", "0:50:0"}, lFattura.GetAliquoteIVA().Select(Function(a) CInt(a.Aliquota) & ":" & CInt(a.ImponibileImporto) & ":" & CInt(a.Imposta)).ToArray())
    End Sub

    <Fact>
    Public Sub UnaRegistrazioneConLImportoScrittoAManoMemorizzaQuantoEPagato()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("P73", 2026, 1000)
        ' An expense of 300.00 typed in the entry's amount, paid 300.00 on the day.
        Dim lSpesa As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = EsercizioTests.TipoRegistrazione(eTipoRegistrazioneContabile.eTRC_Consuntivo),
                                                        .Data = New Date(2026, 4, 2), .Descrizione = "Giardiniere", .Importo = 300D}
        lSpesa.GestoreDb = MainDB
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lSpesa.Dettagli.AggiungiNuovo()
        lRiga.LinkSottocapitolo = c.Sottocapitolo
        lRiga.Importo = 300D
        CType(lSpesa.Pagamenti.AggiungiNuovo(), CRegistrazioneContabile_Pagamento).InizializzaDaRegistrazioneContabile(lSpesa, Nothing, Nothing, Nothing, lSpesa.Data, 300D)
        EsercizioTests.Salva(lSpesa)
        Assert.Equal({300D, 300D}, {"importo", "importo_pagato"}.Select(Function(f) CDec(MainDB.LeggiDaSqlConParametri("SELECT " & f & " FROM registrazionicontabili WHERE id = @p0", lSpesa.Id))).ToArray())
    End Sub

    <Fact>
    Public Sub IBollettiniDelGruppoDiRateSiStampanoColCodiceABarreEUnoSiIncassaDaQuelCodice()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("P74", 2026, 2000)
        For Each lPersona As CAnagrafica In {c.Rossi.LinkAnagrafica, c.Bianchi.LinkAnagrafica}
            Dim lPostale As CIndirizzoBase = If(lPersona.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale), lPersona.AggiungiIndirizzo(eTipoIndirizzo.eTI_Postale))
            lPostale.Indirizzo = "Via Roma"
            lPostale.NumeroCivico = CStr(lPersona.Id)
            lPostale.Comune = "Torino"
            EsercizioTests.Salva(lPersona)
        Next
        Dim lGruppo As CGruppoRate = EsercizioTests.NuovoGruppoRate(c, New Date(2026, 3, 1), New Date(2026, 9, 1))

        ' The Rate window's ElencoStampe: a slip a person and due date goes to the preview, its barcode saved.
        Dim lProcedura As CPerProcedura = lGruppo.ElencoOperazioni.TrovaDalNome("ElencoStampe")
        Assert.True(lProcedura.Enabled)
        EsercizioTests.ChiudendoIMessaggi(Sub() lProcedura.Esegui())
        Dim lViewer As frmCRViewer = Assert.Single(System.Windows.Forms.Application.OpenForms.OfType(Of frmCRViewer))
        Dim lOpzioni As COpzioniStampa = CType(GetType(frmCRViewer).GetField("mOpzioniStampa", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lViewer), COpzioniStampa)
        lViewer.Close()
        Dim lCodici As List(Of String) = MainDB.CaricaTabella("SELECT barcode FROM barcoderate WHERE id_condominio = @p0 ORDER BY scadenza, importo DESC", c.Esercizio.LinkCondominio.Id).
            Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r(0))).ToList()
        Assert.Equal(4, lCodici.Count)

        ' Exported to PDF: each slip with its person, amount and barcode.
        Dim lFile As String = IO.Path.Combine(StampeTests.NuovaCartella(), "Bollettini.pdf")
        Assert.True(CR_EsportaReportSuDisco(lFile, False, CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, lOpzioni))
        Dim lTesto As String = StampeTests.TestoPdf(lFile)
        For Each lAtteso As String In lCodici.Concat({"Rossi Mario P74", "Bianchi Anna P74", "600,00", "400,00"})
            Assert.Contains(lAtteso, lTesto)
        Next

        ' Bianchi's first slip read by barcode (Contabilità > Incasso rate con codice a barre) collects his 400.00.
        Dim lIncasso As New CIncassoRateBarcode With {.BarCode = lCodici(1)}
        lIncasso.GetDettagli(True)
        lIncasso.RicaricaStatoPagamenti()
        lIncasso.LinkBarcodeRate = lIncasso.GetBarcodeRataDaDettagli()
        Dim lReg As CRegistrazioneContabile = Assert.Single(lIncasso.CreaIncassi(Nothing, Nothing, pData:=New Date(2026, 3, 5)).Cast(Of CRegistrazioneContabile))
        EsercizioTests.Salva(lReg)
        Dim lRiga As CRegistrazioneContabile_Dettaglio = Assert.Single(lReg.Dettagli.Validi(True).Cast(Of CRegistrazioneContabile_Dettaglio))
        Assert.Equal({c.Bianchi.Id, 1}, {lRiga.LinkQuota.Id, lRiga.NumeroRata})
        Assert.Equal(400D, lRiga.Importo)
    End Sub

    <Fact>
    Public Sub EliminaRateTogliLeRateDelGruppoSoloSeConfermato()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("P75", 2026, 1000)
        Dim lGruppo As CGruppoRate = EsercizioTests.NuovoGruppoRate(c, New Date(2026, 3, 1), New Date(2026, 9, 1))
        Dim lConta As Func(Of Integer) = Function() CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM rate r JOIN gruppiratequotepersone g ON g.id = r.id_gruppo_rate_quota_persona JOIN gruppirateanagrafica a ON a.id = g.id_gruppo_rate_anagrafica WHERE a.id_gruppo_rate = @p0", lGruppo.Id))
        Assert.Equal(4, lConta())
        Dim lProcedura As CPerProcedura = lGruppo.ElencoOperazioni.TrovaDalNome("EliminaRate")
        Assert.True(lProcedura.Enabled)
        For Each r In {(System.Windows.Forms.DialogResult.No, 4), (System.Windows.Forms.DialogResult.Yes, 0)}
            Dim lMessaggi As List(Of String) = EsercizioTests.ChiudendoIMessaggi(Sub() lProcedura.Esegui(), r.Item1)
            Assert.Contains(lMessaggi, Function(m) m.Contains("Eliminare le rate del gruppo"))
            Assert.Equal(r.Item2, lConta())
        Next
        Assert.Empty(lGruppo.GetRate(False))
    End Sub

    <Fact>
    Public Sub UnIncassoSulleRateGiaPagateNonHaRigheENonSiFerma()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("P77", 2026, 1000)
        Dim lRate As CPerCollection = EsercizioTests.NuovoGruppoRate(c, New Date(2026, 3, 1), New Date(2026, 9, 1)).GetRate(False, New List(Of Integer) From {c.Rossi.Id})
        ' Rossi's two instalments of 300.00 already paid with 600.00: 100.00 more collected on them has no quota to go to.
        EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Incasso, New Date(2026, 3, 5), 600D, c.Rossi)
        Dim lQuote As New CPerCollection(GetType(CQuotaPersona))
        lQuote.Add(CType(lRate(0), CRata).LinkGruppoRate_QuotaPersona.LinkQuotaPersona)
        Dim lIncassi() As Object = {CreaIncassoDaRate_eliminare(Nothing, c.Esercizio, c.Rossi.LinkAnagrafica, lQuote, lRate, New Date(2026, 10, 1), "", 100),
                                    CreaIncassoDaRate_old(Nothing, c.Esercizio, c.Rossi.LinkAnagrafica, lQuote, lRate, New Date(2026, 10, 1), "", 100)}
        Assert.All(lIncassi, Sub(i) Assert.Empty(CType(i, CRegistrazioneContabile).Dettagli))
    End Sub

    ''' <summary>
    ''' Issued PagoPA slips (CBollettiniEmessi) listed by payment date: the date is in each slip's SysUtils, so the list
    ''' follows it and not the due dates.
    ''' </summary>
    <Fact>
    Public Sub IBollettiniPagoPAEmessiElencatiPerDataDiPagamentoSeguonoQuellaData()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("P76", 2026, 1000)
        Dim lGruppo As CGruppoRate = EsercizioTests.NuovoGruppoRate(c, New Date(2026, 3, 1), New Date(2026, 9, 1))
        ' A PagoPA flow with Rossi's two slips: the March one paid on 20 March, the September one on 10 March. The PagoPA
        ' origin as the flows find it by Valore (the test archive has only the installer's MAV, FR and BOL).
        Dim lFlusso As New CFlussoTelematico With {.Descrizione = "PagoPA P76", .LinkOrigine = CatalogoGlobale_Crea("OrigineBarcode", "PPA", "PagoPA", True, Nothing, True, False, "PPA", "", 0, True)}
        lFlusso.GestoreDb = MainDB
        Dim lGruppoFlusso As CFlussoTelematico_Gruppo = lFlusso.Gruppi.AggiungiNuovo()
        For Each r In {(1, New Date(2026, 3, 20)), (2, New Date(2026, 3, 10))}
            Dim lRata As CRata = lGruppo.GetRate(False).Cast(Of CRata).First(Function(x) x.Numero = r.Item1)
            Dim lBollettino As New CBarCodeRata
            lBollettino.GestoreDb = MainDB
            lBollettino.Inizializza(c.Rossi.LinkAnagrafica, c.Esercizio.LinkCondominio, lRata.Importo, New Date(2026, 2, 1), Now, Nothing, Nothing, "P76" & r.Item1, lRata.Data, "Rata " & r.Item1)
            CType(lBollettino.Dettagli.AggiungiNuovo(), CBarCodeRata_Dettaglio).Inizializza(lGruppo, c.Rossi, lRata.Importo, lRata.Codice, lRata.Data, "Rata " & r.Item1, lRata)
            Assert.Equal(SqlRisultato.srOk, lBollettino.Persisti(True, True))
            Dim lDisp As CFlussoTelematico_Disposizione = lGruppoFlusso.Disposizioni.AggiungiNuovo()
            lDisp.LinkBarcode = lBollettino
            lDisp.LinkAnagrafica = c.Rossi.LinkAnagrafica
            lDisp.LinkCondominio = c.Esercizio.LinkCondominio
            lDisp.DataPagamentoBollettinoPagoPA = r.Item2
        Next
        Assert.Equal(SqlRisultato.srOk, lFlusso.Persisti(True, True))

        Dim lBollettini As New CBollettiniEmessi With {.LinkOrigine = lFlusso.LinkOrigine, .EscludiFlussiNonAncoraInviati = False, .ProntiDaRegistrare = False,
                                                       .Condomini = New CPerCollection(GetType(CCondominio))}
        lBollettini.Condomini.Add(c.Esercizio.LinkCondominio)
        Assert.Equal({New Date(2026, 3, 10), New Date(2026, 3, 20)}, lBollettini.GetDettagli(True, eTipoOrdinamento.eTO_DataPagamento).Cast(Of CBollettiniEmessi_Dettaglio).Select(Function(d) d.DataPagamento).ToArray())
    End Sub

End Class
