Imports System.Windows.Forms

''' <summary>
''' The query windows of the Contabilità menu, run as their editor runs them (the procedure buttons of ElencoOperazioni,
''' a field's change, Salva) on a saved condominium with two owners (EsercizioTests: Rossi 600, Bianchi 400 millesimi):
''' fund movements, supplier invoices, payments outside their year, late interest, the reminders register and the summary
''' of budgets and statements.
''' </summary>
<Collection("Archivio")>
Public Class ContabilitaListeTests

    ''' <summary>
    ''' The shared archive fixture. Every test asserts its installation before using MainDB.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>
    ''' This runs the procedure the way its button in the editor does. Single throws if no
    ''' procedure, or more than one, has that name.
    ''' </summary>
    Private Shared Sub Esegui(pElemento As CPerElement, pNome As String)
        pElemento.ElencoOperazioni.Cast(Of CPerProcedura).Single(Function(p) p.Nome = pNome).Esegui()
    End Sub

    ''' <summary>
    ''' ToList takes a snapshot, so a later procedure that refills the detail list does not change a
    ''' result already read.
    ''' </summary>
    Private Shared Function Elenco(pElemento As CPerElement, pNome As String) As List(Of CPerElement)
        Return pElemento.ElencoDettagli.TrovaDalNome(pNome).Validi(True).ToList()
    End Function

    ''' <summary>A saved bank account of the condominium used by the year (a fund's account).</summary>
    Private Shared Function ContoDellEsercizio(c As EsercizioTests.Condominio, pIBAN As String) As CPonteEsercizioConto
        ' The chain runs bank, branch, account, the condominium's account, then the year's
        ' account. The array saves them in that order, each after the object it links to. The bank
        ' type is looked up by the integer value of eTB_Banca as a string.
        Dim lBanca As New CBanca With {.Nome = "Banca " & pIBAN, .LinkTipo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoBanca.eTB_Banca)))}
        Dim lFiliale As New CFiliale With {.Nome = "Agenzia 1", .LinkBanca = lBanca}
        Dim lConto As New CContoCorrente With {.IBAN = pIBAN, .LinkFiliale = lFiliale}
        Dim lContoCondominio As New CPonteCondominioConto With {.LinkCondominio = c.Esercizio.LinkCondominio, .LinkConto = lConto}
        Dim lContoEsercizio As New CPonteEsercizioConto With {.LinkEsercizio = c.Esercizio, .LinkContoCondominio = lContoCondominio}
        For Each lEl As CPerElement In New CPerElement() {lBanca, lFiliale, lConto, lContoCondominio, lContoEsercizio}
            EsercizioTests.Salva(lEl)
        Next
        Return lContoEsercizio
    End Function

    <Fact>
    Public Sub IlRiepilogoFondiElencaConCercaLeRegistrazioniDelFondoScelto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("RF1", 2026, 1000)
        Dim lFondo As CPonteEsercizioConto = ContoDellEsercizio(c, "IT60X0542811101000000123456")
        Dim lAccantonamento As CRegistrazioneContabile = EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 3, 1), 250D)
        ' Registra has already saved the entry, so after the fund is linked it must be saved
        ' again.
        lAccantonamento.LinkFondoEsercizio = lFondo
        EsercizioTests.Salva(lAccantonamento)
        EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 3, 2), 300D)

        ' Contabilità > Riepilogo fondi: the fund chosen, Cerca lists its entry (not the other expense).
        Dim lRiepilogo As New CRegistrazioniFondi With {.LinkFondoEsercizio = lFondo}
        ' A new window lists nothing until Cerca runs. Only the 250 entry is linked to the fund,
        ' so the total excludes the 300 expense.
        Assert.Empty(Elenco(lRiepilogo, "Registrazioni"))
        Esegui(lRiepilogo, "Cerca")
        Assert.Equal({lAccantonamento.Id}, Elenco(lRiepilogo, "Registrazioni").Select(Function(r) r.Id).ToArray())
        Assert.Equal(250D, lRiepilogo.GetTotale())
    End Sub

    <Fact>
    Public Sub LeFattureFornitoriSiElencanoScegliendoIlFornitoreEFiltrandoPerCondominio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lFornitore As New CAnagrafica With {.RagioneSociale = "Pulizie Lucenti srl"}
        EsercizioTests.Salva(lFornitore)
        Dim lCondomini As New List(Of EsercizioTests.Condominio)
        ' Each tuple is a condominium code and an invoice number. The same supplier gets one 300
        ' invoice in each of two condominiums, each on an expense with one line on that
        ' condominium's sottocapitolo.
        For Each f In {("FF1", "FF1/7"), ("FF2", "FF2/9")}
            Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio(f.Item1, 2026, 1000)
            Dim lSpesa As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = EsercizioTests.TipoRegistrazione(eTipoRegistrazioneContabile.eTRC_Consuntivo),
                                                            .Data = New Date(2026, 4, 10), .Descrizione = "Pulizie aprile", .Importo = 300D}
            Dim lFattura As CFattura = lSpesa.Fatture.AggiungiNuovo()
            lFattura.LinkAnagrafica = lFornitore
            lFattura.Numero = f.Item2
            lFattura.Data = New Date(2026, 4, 5)
            lFattura.Totale = 300D
            Dim lRiga As CRegistrazioneContabile_Dettaglio = lSpesa.Dettagli.AggiungiNuovo()
            lRiga.LinkSottocapitolo = c.Sottocapitolo
            lRiga.Importo = 300D
            EsercizioTests.Salva(lSpesa)
            lCondomini.Add(c)
        Next

        ' Contabilità > Fatture fornitori from the menu shows an empty list; choosing the supplier lists his invoices,
        ' and Cerca with a condominium keeps that condominium's.
        Dim lFatture As New CFattureFornitori
        Assert.Empty(lFatture.Fatture)
        lFatture.LinkAnagrafica = lFornitore
        Dim lCampo As CField = lFatture.getCampo("Id_Anagrafica")
        ' Setting LinkAnagrafica alone loads nothing. Firing the field's OnControlChange, as the
        ' editor does when the field changes, fills Fatture. The sort makes the check independent
        ' of load order.
        lCampo.EventManager.OnControlChange.Invoke(CObj(lCampo))
        Assert.Equal({"FF1/7", "FF2/9"}, lFatture.Fatture.Cast(Of CFattura).Select(Function(f) f.Numero).OrderBy(Function(n) n).ToArray())
        ' With the second condominium set, Cerca narrows the list to that condominium's invoice
        ' only.
        lFatture.LinkCondominio = lCondomini(1).Esercizio.LinkCondominio
        Esegui(lFatture, "Cerca")
        Assert.Equal({"FF2/9"}, lFatture.Fatture.Cast(Of CFattura).Select(Function(f) f.Numero).ToArray())
        Assert.Equal(lFornitore.Id, CType(lFatture.Fatture(0), CFattura).LinkAnagrafica.Id)
    End Sub

    <Fact>
    Public Sub IPagamentiFuoriEsercizioElencanoLaSpesaDel2026PagataNel2027()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("PF1", 2026, 1000)
        ' The new year belongs to the same condominium and type and spans all of 2027.
        Dim lNuovo As New CEsercizio With {.LinkCondominio = c.Esercizio.LinkCondominio, .LinkTipo = c.Esercizio.LinkTipo, .Nome = "2027", .NomeEsteso = "Esercizio ordinario 2027",
                                           .DataInizio = New Date(2027, 1, 1), .DataFine = New Date(2027, 12, 31), .Attivo = True}
        EsercizioTests.Salva(lNuovo)
        ' An expense of 2026 paid in 2026, and one paid in January 2027 (in the new year).
        For Each p In {(New Date(2026, 10, 1), c.Esercizio, 120D), (New Date(2027, 1, 20), lNuovo, 500D)}
            Dim lSpesa As CRegistrazioneContabile = EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 9, 30), p.Item3)
            Dim lPagamento As CRegistrazioneContabile_Pagamento = lSpesa.Pagamenti.AggiungiNuovo()
            lPagamento.InizializzaDaRegistrazioneContabile(lSpesa, Nothing, Nothing, Nothing, p.Item1, p.Item3)
            lPagamento.LinkEsercizio = p.Item2
            lPagamento.DataValuta = p.Item1
            EsercizioTests.Salva(lSpesa)
        Next

        ' Contabilità > Pagamenti fuori esercizio: Cerca lists the 2027 payment of the 2026 expense.
        Dim lControllo As New CPagamentiFuoriEsercizio
        Assert.Empty(Elenco(lControllo, "Pagamenti"))
        Esegui(lControllo, "Cerca")
        ' Cerca reads the whole archive, which also holds other tests' data, so rows are kept only
        ' for condominium code PF1. Only the 500 payment qualifies; its origin and payment years
        ' differ.
        Dim lNostri = Elenco(lControllo, "Pagamenti").Cast(Of CPagamentoFuoriEsercizio).Where(Function(p) p.getCampo("Codice_Condominio").AsString = "PF1").ToList()
        Assert.Equal({500D}, lNostri.Select(Function(p) p.getCampo("Importo").AsCurrency).ToArray())
        Assert.Equal({"2026", "2027"}, {lNostri(0).getCampo("Nome_Esercizio_Origine").AsString, lNostri(0).getCampo("Nome_Esercizio_Pagamento").AsString})
    End Sub

    ''' <summary>The budget's instalments (Rossi 300 + 300, Bianchi 200 + 200, on 1 February and 1 July 2026); Rossi pays his first.</summary>
    Private Shared Function RateConUnIncasso(pCodice As String) As EsercizioTests.Condominio
        ' The incasso pays instalment 1 of c.Rossi's quota in full with 300 on 3 February. That
        ' leaves the second instalment of c.Rossi and both of c.Bianchi's instalments unpaid.
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio(pCodice, 2026, 1000)
        Dim lGruppo As CGruppoRate = EsercizioTests.NuovoGruppoRate(c, New Date(2026, 2, 1), New Date(2026, 7, 1))
        Dim lIncasso As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = EsercizioTests.TipoRegistrazione(eTipoRegistrazioneContabile.eTRC_Incasso),
                                                          .Data = New Date(2026, 2, 3), .Descrizione = "Rata 1 Rossi", .LinkAnagraficaIncasso = c.Rossi.LinkAnagrafica, .Importo = 300D}
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo()
        lRiga.LinkQuota = c.Rossi
        lRiga.LinkGruppoRate = lGruppo
        lRiga.NumeroRata = 1
        lRiga.Importo = 300D
        EsercizioTests.Salva(lIncasso)
        Return c
    End Function

    <Fact>
    Public Sub GliInteressiDiMoraSiCalcolanoNellaFinestraESalvandoSiAddebitanoAiMorosi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = RateConUnIncasso("IM1")

        ' Contabilità > Interessi di mora at 10% to 31 December: Calcola lists Rossi's second instalment (183 days on
        ' 300.00 = 15.04) and both of Bianchi's (333 days on 200.00 = 18.25, 183 days = 10.03).
        Dim lInteressi As New CInteressiDiMora With {.LinkEsercizio = c.Esercizio, .AllaData = New Date(2026, 12, 31), .TassoAnnuo = 10}
        Esegui(lInteressi, "Calcola")
        Dim lRighe = Elenco(lInteressi, "Interessi").Cast(Of CInteressiDiMora_Dettaglio).ToList()
        ' Interest is amount × rate × days / 365: 300 × 0.10 × 183 / 365 = 15.04, 200 × 0.10 × 333
        ' / 365 = 18.25, 200 × 0.10 × 183 / 365 = 10.03. Ordering by Id <> c.Rossi.Id puts c.Rossi
        ' first because False sorts before True, then rows are ordered by instalment date.
        Assert.Equal({15.04D, 18.25D, 10.03D}, lRighe.OrderBy(Function(d) d.LinkQuotaPersona.Id <> c.Rossi.Id).ThenBy(Function(d) d.LinkRata.Data).Select(Function(d) d.Interesse).ToArray())

        ' Salva charges them: one entry dated 31 December with a personal line for each.
        Dim lRiuscito As Boolean
        ' ChiudendoIMessaggi collects the messages shown during salva, so a failed save reports
        ' them.
        Dim lMessaggi As List(Of String) = EsercizioTests.ChiudendoIMessaggi(Sub() lRiuscito = lInteressi.salva(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.True(lRiuscito, String.Join("; ", lMessaggi))
        Dim lSql As String = "SELECT coalesce(sum(d.importo), 0) FROM registrazionicontabilidettagli d JOIN registrazionicontabili r ON r.id = d.id_registrazione_contabile" &
                             " WHERE r.id_esercizio = @p0 AND r.data = @p1 AND d.id_quota_persona = @p2"
        ' The query sums each quota's detail lines on entries of the year dated 31 December. For
        ' c.Bianchi that is 18.25 + 10.03 = 28.28.
        Assert.Equal({15.04D, 28.28D}, {c.Rossi, c.Bianchi}.Select(Function(q) CDec(MainDB.LeggiDaSqlConParametri(lSql, c.Esercizio.Id, New Date(2026, 12, 31), q.Id))).ToArray())
    End Sub

    <Fact>
    Public Sub IlRegistroSollecitiElencaIMorosiERegistraIlSollecitoInviato()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = RateConUnIncasso("RS1")
        Dim lLettera As CCatalogo = CatalogoGlobale_Crea("TipiLettereSollecito", "SOL1", "Primo sollecito", True, Nothing, False)

        ' Contabilità > Registro solleciti on 15 December: Cerca lists Bianchi (400.00) and Rossi (300.00); Registra invio
        ' records the reminder sent to each, with the letter and the date to pay by.
        Dim lRegistro As New CRegistroSolleciti With {.AllaData = New Date(2026, 12, 15), .LinkTipoLettera = lLettera, .DataScadenza = New Date(2027, 1, 15)}
        lRegistro.Esercizi.AggiungiNuovo(c.Esercizio)
        Esegui(lRegistro, "Cerca")
        ' The balances are c.Bianchi's two unpaid instalments, 200 + 200 = 400, and c.Rossi's
        ' second, 300.
        Assert.Equal({(c.Bianchi.Id, 400D), (c.Rossi.Id, 300D)}, Elenco(lRegistro, "Morosi").Cast(Of CMoroso).Select(Function(m) (m.LinkQuotaPersona.Id, m.Saldo)).ToArray())
        Assert.Empty(Elenco(lRegistro, "Solleciti inviati"))
        Esegui(lRegistro, "Registra invio")
        ' The sort by Importo fixes the order for comparison. The If turns a matching due date
        ' into 0, so one array equality checks both letter and date.
        Dim lInviati = Elenco(lRegistro, "Solleciti inviati").Cast(Of CRegistroSolleciti_Inviato).OrderBy(Function(s) s.Importo).ToList()
        Assert.Equal({(c.Rossi.LinkAnagrafica.Id, 300D), (c.Bianchi.LinkAnagrafica.Id, 400D)}, lInviati.Select(Function(s) (s.LinkAnagrafica.Id, s.Importo)).ToArray())
        Assert.All(lInviati, Sub(s) Assert.Equal({lLettera.Id, 0}, {s.LinkTipoLettera.Id, If(s.DataScadenza = New Date(2027, 1, 15), 0, 1)}))
        Assert.Equal(2, CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM registrosollecitiinviati WHERE id_esercizio = @p0", c.Esercizio.Id)))
    End Sub

    <Fact>
    Public Sub IlRiepilogoPreventiviERendicontiRiportaGliImportiDiOgniEsercizio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The studio that heads the print, with its address.
        Dim lStudio As New CAnagraficaStudio With {.RagioneSociale = "STUDIO DI PROVA"}
        ' The studio heads the print. It gets the demo customer code and one address, and becomes
        ' MainInstaller.AnagraficaStudio, which the print options below read.
        lStudio.CodiceCliente = lStudio.GetCodiceDEMO()
        CType(lStudio.Indirizzi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CIndirizzo).Indirizzo = "Via dei Conti"
        EsercizioTests.Salva(lStudio)
        MainInstaller.AnagraficaStudio = lStudio
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("RP1", 2026, 2000)
        EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 5, 2), 300D)
        EsercizioTests.Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 6, 2), 500D)

        ' Contabilità > Riepilogo preventivi e rendiconti, as frmMain's handler opens it: the year's row holds the budget
        ' (2,000.00) and the statement (800.00).
        Dim lTesto As String = StampeContabiliTests.StampaDa(
            Sub()
                Dim lReport As New rptCampiIncrociati
                Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, "Riepilogo dati condominiali", "", "CI_RiepilogoCondomini", Nothing, False)
                Dim lForm As New frmOS_CI_RiepilogoCondomini
                lForm.Mostra(lOpzioni, lReport)
            End Sub, "RiepilogoCondomini")
        ' The text is split into rows at "Id1:". The trailing space in "Testo1: RP1 " keeps out
        ' codes that merely start with RP1. The budget of 2000 and the statement of 300 + 500 =
        ' 800 appear in Italian format.
        Dim lRiga As String = Assert.Single(lTesto.Replace(vbLf, "").Split({"Id1:"}, StringSplitOptions.None).Where(Function(r) r.Contains("Testo1: RP1 ")))
        Assert.Contains("Importo1: 2.000,00 ", lRiga)
        Assert.Contains("Importo2: 800,00 ", lRiga)
    End Sub

End Class
