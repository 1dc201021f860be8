''' <summary>
''' The accounting jobs of frmMain on a saved condominium with two units and their owners: the year with its chart of
''' accounts (chapter of the millesimal table, sub-account with its budget), expense entries allocated by millesimi, a
''' supplier invoice with withholding, the funds' movements, the instalments of the budget, collections (one by barcode),
''' the owner's statement and the arrears list, the year end with the balances carried into the next year and the
''' studio's own invoices; each through the classes the menu handlers open.
''' </summary>
<Collection("Archivio")>
Public Class EsercizioTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>A saved condominium with a year, two units of 600 and 400 millesimi, one owner each, and the chapter of
    ''' the table with one sub-account whose budget is pPreventivo.</summary>
    Friend Class Condominio
        Public Esercizio As CEsercizio
        Public Tabella As CTabellaMillesimale
        Public Capitolo As CCapitolo
        Public Sottocapitolo As CSottocapitolo
        Public Rossi As CQuotaPersona
        Public Bianchi As CQuotaPersona
    End Class

    Friend Shared Function Salva(pElemento As CPerElement) As CPerElement
        pElemento.GestoreDb = MainDB
        Dim lEsito As SqlRisultato
        Dim lMessaggi As List(Of String) = ChiudendoIMessaggi(Sub() lEsito = pElemento.Persisti(True, False))
        Assert.True(lMessaggi.Count = 0, pElemento.GetType.Name & ": " & String.Join("; ", lMessaggi))
        Assert.True(SqlRisultato.srOk = lEsito, pElemento.GetType.Name & ": " & MainDB.UltimoMessaggioErrore)
        Assert.NotEqual(0, pElemento.Id)
        Return pElemento
    End Function

    Friend Shared Function NuovoCondominio(pCodice As String, pAnno As Integer, pPreventivo As Double) As Condominio
        Dim c As New Condominio
        Dim lCondominio As New CCondominio With {.Codice = pCodice, .Nome = "Condominio " & pCodice}
        Salva(lCondominio)
        c.Esercizio = New CEsercizio
        c.Esercizio.GestoreDb = MainDB
        c.Esercizio.LinkCondominio = lCondominio
        c.Esercizio.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaIlPrimoDalValoreDelCampo("Valore", "ORD")
        c.Esercizio.Nome = CStr(pAnno)
        c.Esercizio.NomeEsteso = "Esercizio ordinario " & pAnno
        c.Esercizio.DataInizio = New Date(pAnno, 1, 1)
        c.Esercizio.DataFine = New Date(pAnno, 12, 31)
        Assert.NotNull(c.Esercizio.LinkTipo)
        Salva(c.Esercizio)

        Dim lPR As CCatalogo = AnagraficaTests.Ruolo("PR", "Proprietario")
        c.Tabella = AnagraficaTests.NuovaTabella(c.Esercizio)
        c.Tabella.getCampo("Codice").AsString = "A"
        Salva(c.Tabella)
        Dim lEdificio As New CEdificio With {.Nome = "Edificio A", .LinkCondominio = lCondominio}
        Salva(lEdificio)
        Dim lScala As New CScala With {.Nome = "Scala A", .LinkEdificio = lEdificio}
        Salva(lScala)
        ' Each unit is saved with its owner (Archivi > Unità immobiliari); the year's "Importa Quote Persona" gives them
        ' their quotas.
        Dim lUnità As New List(Of CUnitàImmobiliare)
        For Each u In {("Int. 1", 600.0, "Rossi Mario"), ("Int. 2", 400.0, "Bianchi Anna")}
            Dim lPersona As New CAnagrafica With {.RagioneSociale = u.Item3 & " " & pCodice}
            Salva(lPersona)
            Dim lUI As New CUnitàImmobiliare With {.Nome = u.Item1, .AggiornaNome = False, .LinkScala = lScala}
            lUI.GestoreDb = MainDB
            Dim lPonte As CPonteQuotaUI = lUI.QuotePonte.AggiungiNuovo()
            lPonte.LinkAnagrafica = lPersona
            lPonte.LinkTipoRuolo = lPR
            lPonte.Percentuale = 100
            lPonte.PercentualeCatastale = 100
            lPonte.DataInizio = New Date(2000, 1, 1)
            Salva(lUI)
            AnagraficaTests.AggiungiMillesimi(c.Tabella, lUI, u.Item2, c.Esercizio.DataInizio, c.Esercizio.DataFine, "PR", 100)
            lUnità.Add(lUI)
        Next
        Salva(c.Tabella)
        c.Esercizio.ImportaQuotePersona(Nothing)
        Salva(c.Esercizio)
        c.Rossi = QuotaDellUnità(c.Esercizio, lUnità(0))
        c.Bianchi = QuotaDellUnità(c.Esercizio, lUnità(1))

        ' The chapter of the table, as the table makes it, with one sub-account.
        c.Capitolo = c.Tabella.CreaCapitolo()
        Assert.NotNull(c.Capitolo)
        Salva(c.Capitolo)
        c.Sottocapitolo = c.Capitolo.Sottocapitoli.AggiungiNuovo()
        c.Sottocapitolo.LinkEsercizio = c.Esercizio
        c.Sottocapitolo.LinkTabellaMillesimale = c.Tabella
        c.Sottocapitolo.Codice = "A01"
        c.Sottocapitolo.Descrizione = "Pulizia scale"
        c.Sottocapitolo.ImportoPreventivo = pPreventivo
        Salva(c.Capitolo)
        Assert.NotEqual(0, c.Sottocapitolo.Id)
        Return c
    End Function

    Friend Shared Function QuotaDellUnità(pEsercizio As CEsercizio, pUI As CUnitàImmobiliare) As CQuotaPersona
        Return Assert.Single(pEsercizio.QuotePersona.Validi(True).Cast(Of CQuotaPersona).Where(Function(q) q.LinkUI.Id = pUI.Id))
    End Function

    Friend Shared Function TipoRegistrazione(pTipo As eTipoRegistrazioneContabile) As CCatalogo
        Return MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(pTipo)))
    End Function

    ''' <summary>Runs pAzione answering pRisposta to each message box or dialog it opens (closing the other windows); the
    ''' texts of the boxes (titles of the windows) are returned.</summary>
    Friend Shared Function ChiudendoIMessaggi(pAzione As Action, Optional pRisposta As System.Windows.Forms.DialogResult = System.Windows.Forms.DialogResult.Cancel) As List(Of String)
        Dim lTesti As New List(Of String)
        Dim lGiàAperti = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
        Using lTimer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler lTimer.Tick, Sub()
                                        For Each lForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                            If lGiàAperti.Contains(lForm) OrElse Not lForm.Visible Then Continue For
                                            Dim lCampo = lForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                            lTesti.Add(If(lCampo IsNot Nothing, CStr(lCampo.GetValue(lForm)), lForm.Text))
                                            If lForm.Modal Then lForm.DialogResult = pRisposta Else lForm.Close()
                                        Next
                                    End Sub
            lTimer.Start()
            pAzione()
        End Using
        Return lTesti
    End Function

    <Fact>
    Public Sub UnEsercizioColPianoDeiContiRegistraUnaSpesaELaRipartiscePerMillesimi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("E57", 2026, 1200)

        ' Archivi > Esercizi lists the year; Piano dei conti shows its chapter, sub-account and budget.
        Dim lElenco As New CPerCollection(True)
        lElenco.CaricaElementi(GetType(CEsercizio), "Elenco Esercizi")
        lElenco.Carica()
        Dim lScelto As CEsercizio = lElenco.TrovaConId(c.Esercizio.Id)
        Assert.NotNull(lScelto)
        Dim lPiano As New CPianoDeiConti With {.LinkEsercizio = lScelto}
        Assert.Equal({c.Capitolo.Id}, lPiano.Capitoli.Cast(Of CCapitolo).Select(Function(x) x.Id).ToArray())
        Assert.Equal({"A01"}, lPiano.Sottocapitoli.Cast(Of CSottocapitolo).Select(Function(x) x.Codice).ToArray())
        Assert.Equal(1200.0, lPiano.TotalePreventivo())
        ' The editor's "Capitoli" tab of the chosen year.
        Dim lTab As CPerDetails = Nothing
        lPiano.ElencoDettagli.Carica(lTab, GetType(CCapitolo))
        Assert.Equal({c.Capitolo.Id}, lTab.Cast(Of CCapitolo).Select(Function(x) x.Id).ToArray())

        ' An expense of 300.00 on the sub-account, saved, is the year's actual expense and is shared 600/400.
        Dim lSpesa As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = TipoRegistrazione(eTipoRegistrazioneContabile.eTRC_Consuntivo),
                                                        .Data = New Date(2026, 3, 10), .Descrizione = "Pulizie marzo", .Importo = 300D}
        lSpesa.GestoreDb = MainDB
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lSpesa.Dettagli.AggiungiNuovo()
        lRiga.LinkSottocapitolo = c.Sottocapitolo
        lRiga.Importo = 300D
        Salva(lSpesa)
        Assert.NotEqual(0, lSpesa.Numero)
        Assert.Equal(300D, lPiano.TotaleConsuntivo())
        Dim lRiparto As CRipartizioni = c.Esercizio.CreaRipartoConsuntivo(pMostraLog:=False)
        Assert.Equal(180D, lRiparto.GetImportoQuotaPersona(c.Rossi))
        Assert.Equal(120D, lRiparto.GetImportoQuotaPersona(c.Bianchi))

        ' An entry whose lines (90.00) don't add up to its amount (100.00) is refused with a message and not saved.
        Dim lSbagliata As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = TipoRegistrazione(eTipoRegistrazioneContabile.eTRC_Consuntivo),
                                                            .Data = New Date(2026, 4, 1), .Descrizione = "Non quadra", .Importo = 100D}
        lSbagliata.GestoreDb = MainDB
        Dim lRigaSbagliata As CRegistrazioneContabile_Dettaglio = lSbagliata.Dettagli.AggiungiNuovo()
        lRigaSbagliata.LinkSottocapitolo = c.Sottocapitolo
        lRigaSbagliata.Importo = 90D
        Dim lEsito As SqlRisultato
        Dim lMessaggi As List(Of String) = ChiudendoIMessaggi(Sub() lEsito = lSbagliata.Persisti(True, False))
        Assert.NotEqual(SqlRisultato.srOk, lEsito)
        Assert.Equal(0, lSbagliata.Id)
        Assert.Contains(lMessaggi, Function(m) m.Contains("non corrisponde all'importo della registrazione"))
        Assert.Equal(300D, lPiano.TotaleConsuntivo())
    End Sub

    <Fact>
    Public Sub UnSottocapitoloSiAggiungeAUnCapitoloNonAncoraSalvatoEPrendeLaSuaTabella()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("S66", 2026, 100)
        ' Piano dei conti: a new chapter with its sub-account written before the chapter is saved.
        Dim lCapitolo As New CCapitolo With {.LinkEsercizio = c.Esercizio, .LinkTabellaMillesimale = c.Tabella, .Codice = "B", .Nome = "Ascensore"}
        lCapitolo.GestoreDb = MainDB
        lCapitolo.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiCapitoli").TrovaIlPrimoDalValoreDelCampo("Valore", "GEN")
        Dim lSotto As CSottocapitolo = lCapitolo.Sottocapitoli.AggiungiNuovo()
        lSotto.Codice = "B01"
        lSotto.Descrizione = "Ascensore"
        Dim lValido As Boolean
        Assert.Empty(ChiudendoIMessaggi(Sub() lValido = lSotto.VerificaElemento(Nothing)))
        Assert.True(lValido)
        Salva(lCapitolo)
        Assert.NotEqual(0, lSotto.Id)
        Assert.Equal(c.Tabella.Id, lSotto.LinkTabellaMillesimale.Id)
    End Sub

    <Fact>
    Public Sub LeRateDelPreventivoSiGeneranoSiIncassanoEChiNonHaPagatoRestaTraIMorosi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("R58", 2026, 1200)

        ' Contabilità > Rate: an ordinary group, two instalments of 50%, split from the budget (720 / 480).
        Dim lGruppo As CGruppoRate = NuovoGruppoRate(c, New Date(2026, 2, 1), New Date(2026, 7, 1))
        Dim lRate = lGruppo.GetRate(False).Cast(Of CRata).Where(Function(r) Not r.Annullata).ToList()
        Assert.Equal({360D, 360D}, lRate.Where(Function(r) r.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id = c.Rossi.Id).Select(Function(r) r.Importo).ToArray())
        Assert.Equal({240D, 240D}, lRate.Where(Function(r) r.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id = c.Bianchi.Id).Select(Function(r) r.Importo).ToArray())
        Assert.Equal(4, CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM rate r JOIN gruppiratequotepersone g ON g.id = r.id_gruppo_rate_quota_persona JOIN gruppirateanagrafica a ON a.id = g.id_gruppo_rate_anagrafica WHERE a.id_gruppo_rate = @p0", lGruppo.Id)))

        ' Rossi pays his first instalment.
        Dim lIncasso As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = TipoRegistrazione(eTipoRegistrazioneContabile.eTRC_Incasso),
                                                          .Data = New Date(2026, 2, 5), .Descrizione = "Rata 1", .LinkAnagraficaIncasso = c.Rossi.LinkAnagrafica}
        lIncasso.GestoreDb = MainDB
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo()
        lRiga.LinkQuota = c.Rossi
        lRiga.LinkGruppoRate = lGruppo
        lRiga.NumeroRata = 1
        lRiga.Importo = 360D
        lIncasso.Importo = 360D
        Salva(lIncasso)

        ' Contabilità > Morosi, on 15 December: Bianchi owes both instalments, Rossi the second.
        Dim lMorosi As New CPerCollection(True)
        lMorosi.LimitaRecordRisultati = False
        lMorosi.CaricaElementi(GetType(CMoroso), "Lista morosi")
        lMorosi.Carica()
        Dim lNostri = lMorosi.Cast(Of CMoroso).Where(Function(m) m.LinkEsercizio.Id = c.Esercizio.Id).ToList()
        Assert.Equal({c.Bianchi.Id, c.Rossi.Id}, lNostri.Select(Function(m) m.LinkQuotaPersona.Id).ToArray())
        Assert.Equal({480D, 360D}, lNostri.Select(Function(m) m.Saldo).ToArray())
        Assert.Equal({New Date(2026, 2, 1), New Date(2026, 2, 1)}, lNostri.Select(Function(m) m.PrimaScadenza).ToArray())
    End Sub

    ''' <summary>A saved ordinary group of instalments of the year: two of 50%, split from the budget.</summary>
    ''' <summary>The slip printed for pRata of pQuota in pGruppo, with the code pCodice, saved.</summary>
    Private Shared Function NuovoBollettino(c As Condominio, pGruppo As CGruppoRate, pQuota As CQuotaPersona, pRata As CRata, pCodice As String) As CBarCodeRata
        Dim lBollettino As New CBarCodeRata
        lBollettino.GestoreDb = MainDB
        lBollettino.Inizializza(pQuota.LinkAnagrafica, c.Esercizio.LinkCondominio, pRata.Importo, New Date(2026, 3, 20), Now, Nothing, Nothing, pCodice, pRata.Data, "Rata 1")
        CType(lBollettino.Dettagli.AggiungiNuovo(), CBarCodeRata_Dettaglio).Inizializza(pGruppo, pQuota, pRata.Importo, pRata.Codice, pRata.Data, "Rata 1", pRata)
        Salva(lBollettino)
        Return lBollettino
    End Function

    Friend Shared Function NuovoGruppoRate(c As Condominio, pPrima As Date, pSeconda As Date) As CGruppoRate
        Dim lGruppo As New CGruppoRate
        lGruppo.GestoreDb = MainDB
        lGruppo.LinkEsercizio = c.Esercizio
        For Each s In {(1, pPrima), (2, pSeconda)}
            Dim lScadenza As CGruppoRate_Scadenza = lGruppo.Scadenze.AggiungiNuovo()
            lScadenza.Tipo = eTipoScadenzaRata.eTSR_Normale
            lScadenza.Numero = s.Item1
            lScadenza.Data = s.Item2
            lScadenza.Percentuale = 50
            lScadenza.Causale = "Rata " & s.Item1
        Next
        lGruppo.CalcolaRate(Nothing, Nothing, eTipoSpalmaImportoSuRate.eTSISR_Equamente)
        Salva(lGruppo)
        Return lGruppo
    End Function

    ''' <summary>A saved entry of one line of pImporto on the sub-account (an expense) or on the quota (a collection).</summary>
    Friend Shared Function Registra(c As Condominio, pTipo As eTipoRegistrazioneContabile, pData As Date, pImporto As Decimal, Optional pQuota As CQuotaPersona = Nothing) As CRegistrazioneContabile
        Dim lReg As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = TipoRegistrazione(pTipo), .Data = pData, .Descrizione = pTipo.ToString, .Importo = pImporto}
        lReg.GestoreDb = MainDB
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lReg.Dettagli.AggiungiNuovo()
        If pQuota Is Nothing Then lRiga.LinkSottocapitolo = c.Sottocapitolo Else lRiga.LinkQuota = pQuota
        lRiga.Importo = pImporto
        Salva(lReg)
        Return lReg
    End Function

    <Fact>
    Public Sub AllaChiusuraISaldiDellePersoneSiFissanoESiRiportanoNelNuovoEsercizio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("C59", 2026, 1200)
        ' 300.00 of expenses (180.00 to Rossi, 120.00 to Bianchi); Rossi has paid 100.00.
        Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 5, 2), 300D)
        Registra(c, eTipoRegistrazioneContabile.eTRC_Incasso, New Date(2026, 6, 2), 100D, c.Rossi)

        ' The year's editor, "ApriChiudi", answered Yes: the year is closed with the final balances frozen and saved.
        Dim lMessaggi As List(Of String) = ChiudendoIMessaggi(Sub() c.Esercizio.ApriChiudi(Nothing), System.Windows.Forms.DialogResult.Yes)
        Assert.Contains(lMessaggi, Function(m) m.Contains("è stato chiuso"))
        Assert.Equal("N", CStr(MainDB.LeggiDaSqlConParametri("SELECT attivo FROM esercizi WHERE id = @p0", c.Esercizio.Id)))
        Assert.Equal({80D, 120D}, {c.Rossi.SaldoFinale, c.Bianchi.SaldoFinale})
        Assert.Equal(80D, CDec(MainDB.LeggiDaSqlConParametri("SELECT saldo_finale FROM quotepersona WHERE id = @p0", c.Rossi.Id)))

        ' The next year, with the same owners and linked to this one ("Esercizi collegati"), takes the balances as its
        ' opening ones from its editor's "Importa i saldi dall'esercizio precedente".
        Dim lNuovo As New CEsercizio With {.LinkCondominio = c.Esercizio.LinkCondominio, .LinkTipo = c.Esercizio.LinkTipo, .Nome = "2027", .NomeEsteso = "Esercizio ordinario 2027",
                                           .DataInizio = New Date(2027, 1, 1), .DataFine = New Date(2027, 12, 31)}
        Salva(lNuovo)
        lNuovo.ImportaQuotePersona(Nothing)
        CType(lNuovo.EserciziCollegati.AggiungiNuovo(), CEsercizioCollegato).LinkEsercizio = c.Esercizio
        Dim lForm As frmEsercizio = CType(MainController.CreaForm(lNuovo, vModale:=False), frmEsercizio)
        Try
            Dim lPulsante = CType(GetType(frmEsercizio).GetField("_cmdImportaSaldi", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lForm), System.Windows.Forms.Button)
            ChiudendoIMessaggi(Sub() lPulsante.PerformClick())
        Finally
            lForm.ChiusuraConfermata = True
            lForm.Close()
        End Try
        Salva(lNuovo)
        Assert.Equal({80D, 120D}, {QuotaDellUnità(lNuovo, c.Rossi.LinkUI).SaldoIniziale, QuotaDellUnità(lNuovo, c.Bianchi.LinkUI).SaldoIniziale})
        Assert.Equal(80D, CDec(MainDB.LeggiDaSqlConParametri("SELECT saldo_iniziale FROM quotepersona WHERE id = @p0", QuotaDellUnità(lNuovo, c.Rossi.LinkUI).Id)))
    End Sub

    <Fact>
    Public Sub UnaFatturaConRitenutaSiScorporaSiRegistraColSuoVersamentoDiRitenutaERestaTraIResidui()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("F60", 2026, 1200)
        Dim lFornitore As New CAnagrafica With {.RagioneSociale = "Idraulica F60 snc"}
        Salva(lFornitore)

        ' frmFattura: the total of 1,220.00 with VAT 22% and withholding 20% is worked back to taxable 1,000.00, VAT
        ' 220.00, withholding 200.00 and 1,020.00 net to the supplier, the amount of the expense entry.
        Dim lSpesa As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = TipoRegistrazione(eTipoRegistrazioneContabile.eTRC_Consuntivo),
                                                        .Data = New Date(2026, 9, 15), .Descrizione = "Riparazione colonna"}
        lSpesa.GestoreDb = MainDB
        Dim lFattura As CFattura = lSpesa.Fatture.AggiungiNuovo()
        lFattura.LinkAnagrafica = lFornitore
        lFattura.Numero = "F60/12"
        lFattura.Data = New Date(2026, 9, 10)
        lFattura.PercentualeIVA = 22
        lFattura.PercentualeRitenutaAcconto = 20
        lFattura.Totale = 1220D
        Dim lErrore As String = ""
        Assert.True(lFattura.ScorporaFatturaDaTotale(False, 0, lErrore), lErrore)
        Assert.Equal({1000D, 220D, 200D, 1020D}, {lFattura.Imponibile, lFattura.IVA, lFattura.RitenutaAcconto, lFattura.Netto})
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lSpesa.Dettagli.AggiungiNuovo()
        lRiga.LinkSottocapitolo = c.Sottocapitolo
        lRiga.Importo = lFattura.Netto
        lSpesa.Importo = lFattura.Netto
        Salva(lSpesa)

        ' The withholding is an entry of its own on the same sub-account, found again from the invoice's entry.
        Dim lRitenuta As CRegistrazioneContabile = lSpesa.InizializzaRegistrazioneConRitenutaAcconto(Nothing, eTipoRitenutaAcconto.eTRA_Ritenuta, lFattura.RitenutaAcconto, lSpesa.Data)
        Salva(lRitenuta)
        Assert.Equal(lRitenuta.Id, lSpesa.GetRegistrazioneConRitenutaAcconto(eTipoRitenutaAcconto.eTRA_Ritenuta).Id)
        c.Esercizio.Capitoli(True)
        Assert.Equal(1220D, New CPianoDeiConti With {.LinkEsercizio = c.Esercizio}.TotaleConsuntivo())

        ' Contabilità > Fatture fornitori for the supplier lists the invoice; Residui shows the 1,020.00 still to pay him.
        Dim lFatture As New CFattureFornitori With {.LinkAnagrafica = lFornitore}
        Assert.Equal({"F60/12"}, lFatture.GetFatture().Cast(Of CFattura).Select(Function(f) f.Numero).ToArray())
        Dim lResidui As New CResidui With {.LinkFornitore = lFornitore}
        Dim lRighe = lResidui.GetResidui(True).Cast(Of CResiduo).ToList()
        Assert.Equal({lSpesa.Id}, lRighe.Select(Function(r) r.LinkRegistrazioneContabile.Id).ToArray())
        Assert.Equal(1020D, lRighe(0).Saldo)
    End Sub

    <Fact>
    Public Sub LaSituazionePersonaleMostraLeRateScaduteIVersamentiEQuantoResta()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("S61", 2026, 1000)
        Dim lGruppo As CGruppoRate = NuovoGruppoRate(c, New Date(2026, 3, 1), New Date(2026, 9, 1))
        ' Rossi (600 millesimi, 300.00 an instalment) pays 300.00 of the first and 100.00 of the second, in one go.
        Dim lIncasso As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = TipoRegistrazione(eTipoRegistrazioneContabile.eTRC_Incasso),
                                                          .Data = New Date(2026, 9, 5), .Descrizione = "Versamento Rossi", .Importo = 400D}
        lIncasso.GestoreDb = MainDB
        For Each r In {(1, 300D), (2, 100D)}
            Dim lRiga As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo()
            lRiga.LinkQuota = c.Rossi
            lRiga.LinkGruppoRate = lGruppo
            lRiga.NumeroRata = r.Item1
            lRiga.Importo = r.Item2
        Next
        Salva(lIncasso)

        ' Contabilità > Situazione personale, as frmMain opens it (payments grouped, up to today) with Rossi chosen: his
        ' quotas in the open years.
        Dim lSituazione As New CSituazionePersonale With {.RaggruppaVersamenti = True, .DataFine = New Date(2026, 12, 15), .LinkAnagrafica = c.Rossi.LinkAnagrafica}
        Assert.Equal({c.Rossi.Id}, lSituazione.QuotePersona.Cast(Of CQuotaPersona).Select(Function(q) q.Id).ToArray())
        Assert.Equal({300D, 300D}, lSituazione.GetRate().Cast(Of CRata).Select(Function(r) r.Importo).ToArray())
        Assert.Equal({400D}, lSituazione.Versamenti.Cast(Of CSituazionePersonale_Dettaglio).Select(Function(v) v.Importo).ToArray())
        Assert.Equal(200D, lSituazione.TotaleDaVersare(False))
        Dim lPerScadenza As CPerCollection = lSituazione.GetRatePerScadenza(False)
        Assert.Equal({New Date(2026, 3, 1), New Date(2026, 9, 1)}, lPerScadenza.Cast(Of CSituazionePersonale_Dettaglio_RatePerScadenza).Select(Function(s) s.Data).ToArray())
        Assert.Equal(1, lSituazione.GetRatePerGruppoRate(lPerScadenza).Count)
        ' Before the second instalment falls due, only the first counts, and it is paid.
        lSituazione.DataFine = New Date(2026, 8, 31)
        lSituazione.Svuota()
        Assert.Equal(0D, lSituazione.TotaleDaVersare(False))
    End Sub

    <Fact>
    Public Sub LeFattureDelloStudioSiNumeranoPerAnnoESiTotalizzanoConRitenuta()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lStudio As New CAnagrafica With {.RagioneSociale = "Amministratore S62"}
        Salva(lStudio)
        Dim lAmministratore As New CAmministratore With {.LinkAnagrafica = lStudio}
        Salva(lAmministratore)
        Dim lCliente As New CAnagrafica With {.RagioneSociale = "Condominio cliente S62"}
        Salva(lCliente)

        ' Fatture di studio: two lines at 22% (1,000.00 and 50.00) with 20% withholding, then a second invoice.
        Dim lNumeri As New List(Of Integer)
        For Each lImporti As Decimal() In {New Decimal() {1000D, 50D}, New Decimal() {200D}}
            Dim lFattura As New CFatturaStudio With {.LinkAmministratore = lAmministratore, .LinkAnagrafica = lCliente, .Data = New Date(2026, 11, 30), .PercentualeRitenutaAcconto = 20}
            lFattura.GestoreDb = MainDB
            For Each lImporto As Decimal In lImporti
                Dim lRiga As CFatturaStudio_Dettaglio = lFattura.Dettagli.AggiungiNuovo()
                lRiga.Descrizione = "Compenso"
                lRiga.Importo = lImporto
                lRiga.PercentualeIVA = 22
            Next
            Salva(lFattura)
            lNumeri.Add(lFattura.Numero)
            If lNumeri.Count = 1 Then Assert.Equal({1050D, 231D, 210D, 1281D, 1071D}, {lFattura.Imponibile, lFattura.IVA, lFattura.RitenutaAcconto, lFattura.Totale, lFattura.Netto})
        Next
        Assert.Equal({1, 2}, lNumeri.ToArray())

        ' The list frmMain opens from 1 January of the year, for the issuing administrator.
        Dim lElenco As New CFattureStudio With {.LinkEmesseDa = lAmministratore, .DataInizio = New Date(2026, 1, 1)}
        Assert.Equal(2, lElenco.GetFatture().Count)
        Assert.Equal(lNumeri.ToArray(), lElenco.Fatture.Cast(Of CFatturaStudio).Select(Function(f) f.Numero).ToArray())
        Assert.Equal(1281D + 244D, lElenco.GetTotale(False))
        Assert.Equal(1071D + 204D, lElenco.GetTotale(True))
    End Sub

    <Fact>
    Public Sub IlBollettinoLettoColCodiceABarreIncassaLaRataUnaVoltaSola()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("B63", 2026, 1200)
        Dim lGruppo As CGruppoRate = NuovoGruppoRate(c, New Date(2026, 4, 1), New Date(2026, 10, 1))
        Dim lRata As CRata = lGruppo.GetRate(False).Cast(Of CRata).First(Function(r) r.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id = c.Rossi.Id AndAlso r.Numero = 1)
        ' The slip printed for Rossi's first instalment (360.00), with its code.
        Dim lBollettino As CBarCodeRata = NuovoBollettino(c, lGruppo, c.Rossi, lRata, "8863000001")

        ' Contabilità > Incasso rate da codice a barre: the code read finds the slip; the collection books what is due.
        Dim lIncasso As New CIncassoRateBarcode With {.BarCode = "8863000001"}
        lIncasso.GetDettagli(True)
        lIncasso.RicaricaStatoPagamenti()
        lIncasso.LinkBarcodeRate = lIncasso.GetBarcodeRataDaDettagli()
        Assert.Equal(lBollettino.Id, lIncasso.LinkBarcodeRate.Id)
        Dim lRegistrazioni As CPerCollection = lIncasso.CreaIncassi(Nothing, Nothing, pData:=New Date(2026, 4, 3))
        Dim lReg As CRegistrazioneContabile = Assert.Single(lRegistrazioni.Cast(Of CRegistrazioneContabile))
        Assert.Equal({360D}, lReg.Dettagli.Validi(True).Cast(Of CRegistrazioneContabile_Dettaglio).Select(Function(d) d.Importo).ToArray())
        Assert.Equal(360D, lReg.Pagamenti.Validi(True).Cast(Of CRegistrazioneContabile_Pagamento).Single().Importo)
        Salva(lReg)
        Assert.Equal(lReg.Id, lIncasso.GetRegistrazioneBarCode(True).Id)
        Assert.Equal(360D, lRata.Versato)

        ' Read again, the slip has nothing left to collect: the program says so and books nothing.
        Dim lDiNuovo As New CIncassoRateBarcode With {.BarCode = "8863000001"}
        lDiNuovo.GetDettagli(True)
        Dim lMessaggi As List(Of String) = ChiudendoIMessaggi(Sub() lRegistrazioni = lDiNuovo.CreaIncassi(Nothing, Nothing, pData:=New Date(2026, 4, 4)))
        Assert.Equal(0, lRegistrazioni.Count)
        Assert.Contains(lMessaggi, Function(m) m.Contains("Non ci sono importi da incassare"))
    End Sub

    <Fact>
    Public Sub UnIncassoMaggioreDelDovutoChiedeConfermaERifiutatoNonRegistraNulla()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("B65", 2026, 1200)
        Dim lGruppo As CGruppoRate = NuovoGruppoRate(c, New Date(2026, 4, 1), New Date(2026, 10, 1))
        Dim lRata As CRata = lGruppo.GetRate(False).Cast(Of CRata).First(Function(r) r.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id = c.Rossi.Id AndAlso r.Numero = 1)
        NuovoBollettino(c, lGruppo, c.Rossi, lRata, "8865000001")

        ' Incasso rate con codice a barre asking the amount: 400.00 typed in frmChiediImporto against 360.00 due gives
        ' the warning; answered No nothing is booked, answered Yes the 400.00 are booked.
        For Each lRisposta In {System.Windows.Forms.DialogResult.No, System.Windows.Forms.DialogResult.Yes}
            Dim lIncasso As New CIncassoRateBarcode With {.BarCode = "8865000001"}
            lIncasso.GetDettagli(True)
            Dim lRegistrazioni As CPerCollection = Nothing
            Dim lAvvisi As New List(Of String)
            Dim lGiàAperti = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
            Using lTimer As New System.Windows.Forms.Timer With {.Interval = 200}
                AddHandler lTimer.Tick, Sub()
                                            For Each lForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                                If lGiàAperti.Contains(lForm) OrElse Not lForm.Visible OrElse Not lForm.Modal Then Continue For
                                                If TypeOf lForm Is frmChiediImporto Then
                                                    Dim lCampi = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
                                                    CType(GetType(frmChiediImporto).GetField("txtImporto", lCampi).GetValue(lForm), System.Windows.Forms.TextBox).Text = (400D).ToString("0.00")
                                                    CType(GetType(frmChiediBase).GetField("cmdOK", lCampi).GetValue(lForm), System.Windows.Forms.Button).PerformClick()
                                                Else
                                                    lAvvisi.Add(CStr(lForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(lForm)))
                                                    lForm.DialogResult = lRisposta
                                                End If
                                            Next
                                        End Sub
                lTimer.Start()
                lRegistrazioni = lIncasso.CreaIncassi(Nothing, Nothing, pData:=New Date(2026, 4, 3), pChiediImporto:=True)
            End Using
            Assert.Contains(lAvvisi, Function(m) m IsNot Nothing AndAlso m.Contains("supera il dovuto"))
            If lRisposta = System.Windows.Forms.DialogResult.No Then
                Assert.Equal(0, lRegistrazioni.Count)
            Else
                Dim lReg As CRegistrazioneContabile = Assert.Single(lRegistrazioni.Cast(Of CRegistrazioneContabile))
                Assert.Equal(400D, lReg.Pagamenti.Validi(True).Cast(Of CRegistrazioneContabile_Pagamento).Single().Importo)
            End If
        Next
    End Sub

    <Fact>
    Public Sub IMovimentiDeiFondiSonoIPagamentiDelleRegistrazioniDiTipoMovimento()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("M64", 2026, 1000)
        ' A movement of 500.00 into the fund, and an expense paid 300.00: only the first is a movement.
        Dim lTipoMovimento As CCatalogo = DirectCast(MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", "MOV")(0), CCatalogo)
        Dim lMovimento As New CRegistrazioneContabile With {.LinkEsercizio = c.Esercizio, .LinkTipo = lTipoMovimento, .Data = New Date(2026, 2, 1), .Descrizione = "Accantonamento fondo"}
        lMovimento.GestoreDb = MainDB
        CType(lMovimento.Pagamenti.AggiungiNuovo(), CRegistrazioneContabile_Pagamento).InizializzaDaRegistrazioneContabile(lMovimento, Nothing, Nothing, Nothing, lMovimento.Data, 500D)
        Salva(lMovimento)
        Dim lSpesa As CRegistrazioneContabile = Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 2, 2), 300D)
        CType(lSpesa.Pagamenti.AggiungiNuovo(), CRegistrazioneContabile_Pagamento).InizializzaDaRegistrazioneContabile(lSpesa, Nothing, Nothing, Nothing, lSpesa.Data, 300D)
        Salva(lSpesa)

        ' Contabilità > Movimenti fondi, as frmMain loads it: the payments of the entries of type "MOV".
        Dim lSql As String = "Select RegistrazioniContabili.Id From RegistrazioniContabili Where (RegistrazioniContabili.Id_Tipo = " & lTipoMovimento.Id & ")"
        Dim lElenco As New CPerCollection(True, Nothing, MainDB)
        lElenco.LimitaRecordRisultati = False
        lElenco.CaricaElementi(GetType(CRegistrazioneContabile_Pagamento))
        lElenco.ListaCondizioni.AggiungiFiltro("", "Id_Registrazione_Contabile", " IN ", "(" & lSql & ")", "", True, , , "FiltroIdRegistrazioneContabile")
        lElenco.Carica()
        Dim lNostri = lElenco.Cast(Of CRegistrazioneContabile_Pagamento).Where(Function(p) p.LinkEsercizio.Id = c.Esercizio.Id).ToList()
        Assert.Equal({500D}, lNostri.Select(Function(p) p.Importo).ToArray())
        Assert.Equal(lMovimento.Id, lNostri(0).LinkRegistrazioneContabile.Id)
    End Sub

    <Fact>
    Public Sub UnIncassoSiRipartisceSuiDovutiInProporzioneOAScalareEIlSuperoVaAllUltimo()
        ' 100.00 over three debts of 100.00 in proportion: the cent lost to rounding goes to the largest (the first of equals).
        Assert.Equal({33.34D, 33.33D, 33.33D}, CIncassoRateBarcode.RipartisciIncasso(New List(Of Decimal) From {100D, 100D, 100D}, 100D, eTipoRipartizioneIncassoDaDebito.eTIDR_InPercentuale).ToArray())
        Dim lDovuti As New List(Of Decimal) From {100D, 200D, 33.33D}
        ' Paying in order until the money runs out.
        Assert.Equal({100D, 50D, 0D}, CIncassoRateBarcode.RipartisciIncasso(lDovuti, 150D, eTipoRipartizioneIncassoDaDebito.eTIDR_SaldaAScalare).ToArray())
        ' More than is due: each line is paid in full and the excess goes to the last.
        Assert.Equal({100D, 200D, 43.33D}, CIncassoRateBarcode.RipartisciIncasso(lDovuti, 343.33D, eTipoRipartizioneIncassoDaDebito.eTIDR_InPercentuale).ToArray())
    End Sub

    <Fact>
    Public Sub LEditorDelGruppoDiRateCalcolaLeRateDallePercentualiDelleScadenze()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("G67", 2026, 1000)
        Dim lGruppo As New CGruppoRate
        lGruppo.GestoreDb = MainDB
        lGruppo.LinkEsercizio = c.Esercizio
        lGruppo.Descrizione = "Rate G67"
        For Each s In {(1, New Date(2026, 2, 1), 40.0), (2, New Date(2026, 7, 1), 60.0)}
            Dim lScadenza As CGruppoRate_Scadenza = lGruppo.Scadenze.AggiungiNuovo()
            lScadenza.Tipo = eTipoScadenzaRata.eTSR_Normale
            lScadenza.Numero = s.Item1
            lScadenza.Data = s.Item2
            lScadenza.Percentuale = s.Item3
            lScadenza.Causale = "Rata " & s.Item1
        Next

        ' Contabilità > Rate, Aggiungi: the group's editor, whose "Calcola rate" splits the budget over the due dates.
        Dim lForm As System.Windows.Forms.Form = CType(MainController.CreaForm(lGruppo, vModale:=False), System.Windows.Forms.Form)
        Try
            Assert.IsType(Of frmGruppoRate)(lForm)
            Dim lPulsante = CType(GetType(frmGruppoRate).GetField("_cmdCalcolaRate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lForm), System.Windows.Forms.Button)
            ChiudendoIMessaggi(Sub() lPulsante.PerformClick())
        Finally
            CType(lForm, frmEditorGenerico).ChiusuraConfermata = True
            lForm.Close()
        End Try
        Dim lRate = lGruppo.GetRate(False).Cast(Of CRata).Where(Function(r) Not r.Annullata).ToList()
        Assert.Equal({240D, 360D}, lRate.Where(Function(r) r.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id = c.Rossi.Id).OrderBy(Function(r) r.Numero).Select(Function(r) r.Importo).ToArray())
        Assert.Equal({160D, 240D}, lRate.Where(Function(r) r.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id = c.Bianchi.Id).OrderBy(Function(r) r.Numero).Select(Function(r) r.Importo).ToArray())
    End Sub

    <Fact>
    Public Sub LEsercizioApertoDallElencoSiChiudeNelSuoEditoreConISaldiDellePersone()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("K68", 2026, 1000)
        ' 300.00 of expenses (180.00 to Rossi, 120.00 to Bianchi); Rossi has paid 100.00.
        Registra(c, eTipoRegistrazioneContabile.eTRC_Consuntivo, New Date(2026, 5, 2), 300D)
        Registra(c, eTipoRegistrazioneContabile.eTRC_Incasso, New Date(2026, 6, 2), 100D, c.Rossi)
        MainGarbage.Rimuovi()

        ' Archivi > Esercizi: the year read from the list and opened in its editor (its "Attivo" box ticked), then
        ' ApriChiudi answered Yes: the year is saved closed (not given back the box's old tick) with each person's
        ' expenses less payments frozen as the final balance.
        Dim lElenco As New CPerCollection(True)
        lElenco.CaricaElementi(GetType(CEsercizio), "Elenco Esercizi")
        lElenco.Carica()
        Dim lEsercizio As CEsercizio = lElenco.TrovaConId(c.Esercizio.Id)
        Dim lForm As System.Windows.Forms.Form = CType(MainController.CreaForm(lEsercizio, vModale:=False), System.Windows.Forms.Form)
        Dim lMessaggi As List(Of String)
        Try
            lMessaggi = ChiudendoIMessaggi(Sub() lEsercizio.ApriChiudi(Nothing), System.Windows.Forms.DialogResult.Yes)
        Finally
            CType(lForm, frmEditorGenerico).ChiusuraConfermata = True
            lForm.Close()
        End Try
        Assert.Contains(lMessaggi, Function(m) m.Contains("è stato chiuso"))
        Assert.Equal("N", CStr(MainDB.LeggiDaSqlConParametri("SELECT attivo FROM esercizi WHERE id = @p0", c.Esercizio.Id)))
        Assert.Equal({80D, 120D}, {c.Rossi.Id, c.Bianchi.Id}.Select(Function(id) CDec(MainDB.LeggiDaSqlConParametri("SELECT saldo_finale FROM quotepersona WHERE id = @p0", id))).ToArray())
    End Sub

    <Fact>
    Public Sub IlCodiceLettoNellaFinestraDellIncassoSiCercaAllInvio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("B69", 2026, 1200)
        Dim lGruppo As CGruppoRate = NuovoGruppoRate(c, New Date(2026, 4, 1), New Date(2026, 10, 1))
        Dim lRata As CRata = lGruppo.GetRate(False).Cast(Of CRata).First(Function(r) r.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id = c.Bianchi.Id AndAlso r.Numero = 1)
        NuovoBollettino(c, lGruppo, c.Bianchi, lRata, "8869000001")

        ' Contabilità > Incasso rate con codice a barre: the code typed (or scanned) and Enter, the focus still in the box.
        Dim lForm As frmIncassoRateBarcode = CType(MainController.CreaForm(New CIncassoRateBarcode, vModale:=False), frmIncassoRateBarcode)
        Try
            System.Windows.Forms.Application.DoEvents()
            lForm.chkCreaAutomaticamente.Checked = False
            lForm.txtBarcode.Text = "8869000001"
            Dim lTasto As New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Enter)
            For Each lEvento In {"OnKeyDown", "OnKeyUp"}
                GetType(System.Windows.Forms.Control).GetMethod(lEvento, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lForm.txtBarcode, {lTasto})
            Next
            Assert.StartsWith("Codice valido", lForm.lblDescrizione.Text)
        Finally
            lForm.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The year's "Duplica dati" (CDuplicaDatiEsercizio): the chapter of the table copied into the next year
    ''' with a sub-account that has no table of its own brings only the chapter's table, no empty one.
    ''' </summary>
    <Fact>
    Public Sub IlSottocontoSenzaTabellaNonDuplicaUnaTabellaVuota()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As Condominio = NuovoCondominio("D" & StrumentiTests.Unico(), 2026, 1000)
        Dim lVarie As CSottocapitolo = c.Capitolo.Sottocapitoli.AggiungiNuovo()
        lVarie.LinkEsercizio = c.Esercizio
        lVarie.Codice = "A02"
        lVarie.Descrizione = "Varie"
        lVarie.UsaTabellaCapitolo = False
        Salva(c.Capitolo)
        Dim lNuovo As New CEsercizio With {.LinkCondominio = c.Esercizio.LinkCondominio, .LinkTipo = c.Esercizio.LinkTipo, .Nome = "2027", .NomeEsteso = "Esercizio ordinario 2027",
                                           .DataInizio = New Date(2027, 1, 1), .DataFine = New Date(2027, 12, 31)}
        Salva(lNuovo)

        Dim lDuplica As New CDuplicaDatiEsercizio With {.LinkEsercizioOrigine = c.Esercizio, .LinkEsercizioDestinazione = lNuovo}
        lDuplica.Capitoli.AggiungiNuovo(c.Capitolo)
        Dim lLog As New List(Of CMessaggio)
        ChiudendoIMessaggi(Sub() lDuplica.DuplicaDati(lLog))
        Assert.Equal({c.Tabella.Descrizione}, MainDB.CaricaTabella("SELECT descrizione FROM tabellemillesimali WHERE id_esercizio = @p0", lNuovo.Id).Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
