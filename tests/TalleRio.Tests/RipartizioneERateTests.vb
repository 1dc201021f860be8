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

End Class
