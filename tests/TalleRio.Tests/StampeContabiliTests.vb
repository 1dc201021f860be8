Imports System.IO
Imports System.Windows.Forms
Imports CrystalDecisions.Shared

''' <summary>
''' The accounting prints as frmMain reaches them: the owner's statement from Contabilità > Situazione personale (its
''' "Stampa scheda personale" command opens frmOS_SchedaPersonaleRendiconto) and the payment receipt from Incassi (its
''' "Stampa ricevuta" command opens frmOS_RicevutaVersamento); each print goes to the viewer and is exported to a PDF that
''' holds the data.
''' </summary>
<Collection("Archivio")>
Public Class StampeContabiliTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Private Shared fStudio As CAnagraficaStudio

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
        ' The studio that heads the prints, with its address as the installer makes it (other tests set a bare one).
        If fStudio Is Nothing Then fStudio = StampeTests.StudioSalvato("STUDIO CONTABILE DI PROVA", "Via dei Conti")
        MainInstaller.AnagraficaStudio = fStudio
    End Sub

    ''' <summary>A saved open year of pCondominio with the quota of pPersona on its unit pUI.</summary>
    Private Shared Function EsercizioConQuota(pCondominio As CCondominio, pPersona As CAnagrafica, pUI As CUnitàImmobiliare, pAnno As Integer) As CQuotaPersona
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(pAnno)
        lEsercizio.LinkCondominio = pCondominio
        lEsercizio.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaIlPrimoDalValoreDelCampo("Valore", "ORD")
        lEsercizio.Attivo = True
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        Dim lQuota As CQuotaPersona = lEsercizio.QuotePersona.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lQuota.LinkEsercizio = lEsercizio
        lQuota.LinkUI = pUI
        lQuota.LinkAnagrafica = pPersona
        lQuota.LinkTipoRuolo = AnagraficaTests.Ruolo("PR", "Proprietario")
        lQuota.Percentuale = 100
        Assert.Equal(SqlRisultato.srOk, lQuota.Persisti(True, False))
        Return lQuota
    End Function

    ''' <summary>A saved collection of pImporto from the quota's person, paid by bank transfer on pData (into pConto).</summary>
    Private Shared Function Incasso(pQuota As CQuotaPersona, pData As Date, pDescrizione As String, pImporto As Decimal, Optional pConto As CPonteEsercizioConto = Nothing) As CRegistrazioneContabile
        Dim lIncasso As New CRegistrazioneContabile
        lIncasso.GestoreDb = MainDB
        lIncasso.LinkEsercizio = pQuota.LinkEsercizio
        lIncasso.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)))
        lIncasso.LinkAnagraficaIncasso = pQuota.LinkAnagrafica
        lIncasso.Data = pData
        lIncasso.Descrizione = pDescrizione
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo()
        lRiga.LinkQuota = pQuota
        lRiga.Importo = pImporto
        Dim lPagamento As CRegistrazioneContabile_Pagamento = lIncasso.Pagamenti.AggiungiNuovo()
        lPagamento.LinkEsercizio = pQuota.LinkEsercizio
        lPagamento.LinkContoEsercizio = pConto
        lPagamento.Data = pData
        lPagamento.LinkTipoPagamento = CatalogoGlobale_Crea("TipiPagamento", "Bonifico", "Bonifico", True, Nothing, False, False, "BON")
        lPagamento.Importo = pImporto
        lIncasso.Importo = pImporto
        Dim lEsito As SqlRisultato
        Dim lMessaggi As List(Of String) = StampeTests.ChiudendoIMessaggi(Sub() lEsito = lIncasso.Persisti(True, False))
        Assert.True(lEsito = SqlRisultato.srOk, String.Join("; ", lMessaggi) & " " & MainDB.UltimoMessaggioErrore)
        Return lIncasso
    End Function

    ''' <summary>
    ''' Runs the command pNome of the element's window (its procedure) pressing OK on the print options dialog it opens and
    ''' closing it and any message; then exports what the viewer shows to a PDF and returns its text (closing the viewer).
    ''' </summary>
    Private Shared Function StampaDalComando(pElemento As CPerElement, pNome As String) As String
        Dim lProcedura As CPerProcedura = pElemento.ElencoOperazioni.Cast(Of CPerProcedura).Single(Function(p) p.Nome = pNome)
        Return StampaDa(Sub() lProcedura.Esegui(), pNome)
    End Function

    ''' <summary>As StampaDalComando, for the print options dialog that pAzione opens (a menu's handler).</summary>
    Friend Shared Function StampaDa(pAzione As Action, pNome As String) As String
        Dim lGiàAperti = Application.OpenForms.Cast(Of Form).ToList()
        Dim lChiusi As New List(Of String)
        Using lTimer As New Timer With {.Interval = 200}
            AddHandler lTimer.Tick, Sub()
                                        Dim lNuovi = Application.OpenForms.Cast(Of Form).Where(Function(f) Not lGiàAperti.Contains(f) AndAlso f.Visible AndAlso Not TypeOf f Is frmCRViewer).ToList()
                                        ' A message shown while printing (e.g. the postal country codes file, not found from the
                                        ' test's shadow copy) is closed first; the OK is pressed after the tick ends.
                                        Dim lMessaggi = lNuovi.Where(Function(f) Not f.GetType.Name.StartsWith("frmOS_")).ToList()
                                        For Each lForm As Form In If(lMessaggi.Count > 0, lMessaggi, lNuovi)
                                            If lForm.GetType.Name.StartsWith("frmOS_") AndAlso lForm.Tag Is Nothing Then
                                                lForm.Tag = "OK"
                                                ' Its OK button, or the one Enter presses (frmOS_Base's Anteprima).
                                                Dim lTrovati As Control() = lForm.Controls.Find("cmdOK", True)
                                                Dim lOK As IButtonControl = If(lTrovati.Length > 0, CType(lTrovati(0), Button), lForm.AcceptButton)
                                                lForm.BeginInvoke(New Action(Sub()
                                                                                 Try
                                                                                     lOK.PerformClick()
                                                                                 Catch ex As Exception
                                                                                     lChiusi.Add(ex.ToString)
                                                                                 End Try
                                                                             End Sub))
                                            Else
                                                Dim lCampo = lForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                                lChiusi.Add(If(lCampo IsNot Nothing, CStr(lCampo.GetValue(lForm)), lForm.Text))
                                                lForm.Close()
                                            End If
                                        Next
                                    End Sub
            lTimer.Start()
            pAzione()
        End Using
        Dim lViewer As frmCRViewer = Application.OpenForms.OfType(Of frmCRViewer).SingleOrDefault(Function(f) Not lGiàAperti.Contains(f))
        Assert.True(lViewer IsNot Nothing, "Nessuna anteprima: " & String.Join("; ", lChiusi))
        Dim lOpzioni As COpzioniStampa = CType(GetType(frmCRViewer).GetField("mOpzioniStampa", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lViewer), COpzioniStampa)
        lViewer.Close()
        Dim lFile As String = Path.Combine(StampeTests.NuovaCartella(), pNome & ".pdf")
        Assert.True(CR_EsportaReportSuDisco(lFile, False, ExportFormatType.PortableDocFormat, lOpzioni))
        Return StampeTests.TestoPdf(lFile)
    End Function

    <Fact>
    Public Sub LaSchedaPersonaleDallaSituazionePersonaleRiportaIVersamentiDelNominativo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = StampeTests.CondominioConProprietari("SPS" & Guid.NewGuid.ToString("N").Substring(0, 6), "Azzurri Marta", "Viola Elio")
        Dim lScala As CScala = CType(CType(lCondominio.Edifici(0), CEdificio).Scale(0), CScala)
        Dim lPersone = lCondominio.GetAnagraficheFiltrate(False, Nothing).Cast(Of CAnagrafica).ToList()
        Dim lAzzurri As CAnagrafica = lPersone.Single(Function(p) p.RagioneSociale = "Azzurri Marta")
        Dim lViola As CAnagrafica = lPersone.Single(Function(p) p.RagioneSociale = "Viola Elio")
        Dim lQuotaAzzurri As CQuotaPersona = EsercizioConQuota(lCondominio, lAzzurri, CType(lScala.UnitàImmobiliari(0), CUnitàImmobiliare), 2034)
        Incasso(lQuotaAzzurri, New Date(2034, 2, 14), "Prima rata Azzurri", 412.3D)

        ' Contabilità > Situazione personale as frmMain opens it, with the owner chosen, then its print command.
        Dim lSituazione As New CSituazionePersonale With {.RaggruppaVersamenti = True, .DataFine = Date.Today, .LinkAnagrafica = lAzzurri}
        Dim lTesto As String = StampaDalComando(lSituazione, "Stampa scheda personale")
        For Each lAtteso As String In {"Azzurri Marta", "Prima rata Azzurri", "412,30", "14/02/2034"}
            Assert.Contains(lAtteso, lTesto)
        Next
        Assert.DoesNotContain("Viola Elio", lTesto)
    End Sub

    <Fact>
    Public Sub LaRicevutaDagliIncassiRiportaChiHaVersatoQuantoEQuando()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = StampeTests.CondominioConProprietari("RIN" & Guid.NewGuid.ToString("N").Substring(0, 6), "Ocra Dario")
        Dim lPersona As CAnagrafica = CType(lCondominio.GetAnagraficheFiltrate(False, Nothing)(0), CAnagrafica)
        Dim lUI As CUnitàImmobiliare = CType(CType(CType(lCondominio.Edifici(0), CEdificio).Scale(0), CScala).UnitàImmobiliari(0), CUnitàImmobiliare)
        Dim lQuota As CQuotaPersona = EsercizioConQuota(lCondominio, lPersona, lUI, 2035)
        ' The year's administrator and the condominium's bank account, into which the owner pays.
        Dim lEsercizio As CEsercizio = lQuota.LinkEsercizio
        Dim lPersonaAmministratore As New CAnagrafica With {.RagioneSociale = "Grigi Piero"}
        lPersonaAmministratore.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale).Indirizzo = "Corso Francia 5"
        lPersonaAmministratore.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lPersonaAmministratore.Persisti(True, True))
        Dim lAmministratore As New CAmministratore With {.LinkAnagrafica = lPersonaAmministratore}
        lAmministratore.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lAmministratore.Persisti(True, False))
        lEsercizio.LinkAmministratore = lAmministratore
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        Dim lBanca As New CBanca With {.Nome = "Banca della Valle", .LinkTipo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoBanca.eTB_Banca)))}
        Dim lFiliale As New CFiliale With {.Nome = "Agenzia 7", .LinkBanca = lBanca}
        Dim lConto As New CContoCorrente With {.IBAN = "IT60X0542811101000000123456", .LinkFiliale = lFiliale}
        Dim lContoCondominio As New CPonteCondominioConto With {.LinkCondominio = lCondominio, .LinkConto = lConto}
        Dim lContoEsercizio As New CPonteEsercizioConto With {.LinkEsercizio = lEsercizio, .LinkContoCondominio = lContoCondominio}
        For Each lEl As CPerElement In New CPerElement() {lBanca, lFiliale, lConto, lContoCondominio, lContoEsercizio}
            lEl.GestoreDb = MainDB
            Assert.True(SqlRisultato.srOk = lEl.Persisti(True, False), lEl.GetType.Name & ": " & MainDB.UltimoMessaggioErrore)
        Next
        Incasso(lQuota, New Date(2035, 5, 20), "Saldo preventivo Ocra", 187.6D, lContoEsercizio)

        ' Incassi (toolbar) with the owner chosen: Cerca lists the collection, Stampa ricevuta prints its receipt.
        Dim lIncassi As New CRegistrazioniIncassi With {.LinkAnagrafica = lPersona}
        lIncassi.ElencoOperazioni.Cast(Of CPerProcedura).Single(Function(p) p.Nome = "Cerca").Esegui()
        Assert.Equal({"Saldo preventivo Ocra"}, lIncassi.Dettagli.Cast(Of CRegistrazioniIncassi_Dettaglio).Select(Function(d) d.Descrizione).ToArray())
        Dim lTesto As String = StampaDalComando(lIncassi, "Stampa ricevuta")
        For Each lAtteso As String In {"Ocra Dario", "187,60", "centottantasette/60", "20/05/2035", "Saldo preventivo Ocra", "IT60X0542811101000000123456", "Grigi Piero"}
            Assert.Contains(lAtteso, lTesto)
        Next
    End Sub

    ''' <summary>Saves pElemento closing any message its saving shows; the save must succeed.</summary>
    Private Shared Sub Salva(pElemento As CPerElement)
        pElemento.GestoreDb = MainDB
        Dim lEsito As SqlRisultato
        Dim lMessaggi As List(Of String) = StampeTests.ChiudendoIMessaggi(Sub() lEsito = pElemento.Persisti(True, False))
        Assert.True(lEsito = SqlRisultato.srOk, pElemento.GetType.Name & ": " & String.Join("; ", lMessaggi) & " " & MainDB.UltimoMessaggioErrore)
    End Sub

    ''' <summary>
    ''' An open year pAnno of pCondominio whose budget of 1000.00 is split by a table of 600/400 millesimi on its first two
    ''' units, its quotas imported from the units, and its group of two instalments of 50% (1 March and 1 September).
    ''' </summary>
    Private Shared Function EsercizioConRate(pCondominio As CCondominio, pAnno As Integer) As CGruppoRate
        Dim lScala As CScala = CType(CType(pCondominio.Edifici(0), CEdificio).Scale(0), CScala)
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(pAnno)
        lEsercizio.LinkCondominio = pCondominio
        lEsercizio.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaIlPrimoDalValoreDelCampo("Valore", "ORD")
        lEsercizio.Attivo = True
        Salva(lEsercizio)
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
        lTabella.getCampo("Codice").AsString = "A"
        Salva(lTabella)
        For i As Integer = 0 To 1
            AnagraficaTests.AggiungiMillesimi(lTabella, CType(lScala.UnitàImmobiliari(i), CUnitàImmobiliare), {600.0, 400.0}(i), lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        Next
        Salva(lTabella)
        lEsercizio.ImportaQuotePersona(Nothing)
        Salva(lEsercizio)
        Dim lCapitolo As CCapitolo = lTabella.CreaCapitolo()
        Salva(lCapitolo)
        Dim lSottocapitolo As CSottocapitolo = lCapitolo.Sottocapitoli.AggiungiNuovo()
        lSottocapitolo.LinkEsercizio = lEsercizio
        lSottocapitolo.LinkTabellaMillesimale = lTabella
        lSottocapitolo.Codice = "A01"
        lSottocapitolo.Descrizione = "Pulizia scale"
        lSottocapitolo.ImportoPreventivo = 1000
        Salva(lCapitolo)
        ' Contabilità > Rate: two instalments of 50% (on the first unit: 300.00 each).
        Dim lGruppo As New CGruppoRate With {.LinkEsercizio = lEsercizio}
        For Each r In {(1, New Date(pAnno, 3, 1)), (2, New Date(pAnno, 9, 1))}
            Dim lScadenza As CGruppoRate_Scadenza = lGruppo.Scadenze.AggiungiNuovo()
            lScadenza.Tipo = eTipoScadenzaRata.eTSR_Normale
            lScadenza.Numero = r.Item1
            lScadenza.Data = r.Item2
            lScadenza.Percentuale = 50
            lScadenza.Causale = "Rata " & r.Item1
        Next
        lGruppo.CalcolaRate(Nothing, Nothing, eTipoSpalmaImportoSuRate.eTSISR_Equamente)
        Salva(lGruppo)
        Return lGruppo
    End Function

    <Fact>
    Public Sub IlRiepilogoDellaSituazionePersonaleRiportaLeRateDelNominativo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = StampeTests.CondominioConProprietari("RPS" & Guid.NewGuid.ToString("N").Substring(0, 6), "Indaco Pia", "Senape Ivo")
        Dim lIndaco As CAnagrafica = lCondominio.GetAnagraficheFiltrate(False, Nothing).Cast(Of CAnagrafica).Single(Function(p) p.RagioneSociale = "Indaco Pia")
        Dim lGruppo As CGruppoRate = EsercizioConRate(lCondominio, 2036)
        Dim lEsercizio As CEsercizio = lGruppo.LinkEsercizio

        ' Indaco pays the first instalment (Incassi, on the group's instalment 1).
        Dim lQuota As CQuotaPersona = lEsercizio.QuotePersona.Validi(True).Cast(Of CQuotaPersona).Single(Function(q) q.LinkAnagrafica.Id = lIndaco.Id)
        Dim lIncasso As New CRegistrazioneContabile With {.LinkEsercizio = lEsercizio, .Data = New Date(2036, 3, 4), .Descrizione = "Versamento Indaco", .Importo = 300D,
            .LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)))}
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo()
        lRiga.LinkQuota = lQuota
        lRiga.LinkGruppoRate = lGruppo
        lRiga.NumeroRata = 1
        lRiga.Importo = 300D
        Salva(lIncasso)

        ' Contabilità > Situazione personale with the owner chosen, then its "Stampa riepilogo": her instalments, their
        ' total and what is left to pay; not the other owner's.
        Dim lSituazione As New CSituazionePersonale With {.RaggruppaVersamenti = True, .DataFine = New Date(2036, 12, 31), .LinkAnagrafica = lIndaco}
        Dim lTesto As String = StampaDalComando(lSituazione, "Stampa riepilogo")
        Assert.DoesNotContain("Senape Ivo", lTesto)
        ' The rows of her column, by their description.
        Dim lRighe As String() = lTesto.Replace(vbLf, "").Split({"TipoColonna:"}, StringSplitOptions.None).Where(Function(r) r.Contains("IdColonna: Indaco Pia")).ToArray()
        For Each lAtteso In {("01/03/2036 / Rata 1", "300,00"), ("01/09/2036 / Rata 2", "300,00"), ("TOTALE / RATE", "600,00"), ("VERSAMENTI / EFFETTUATI", "300,00"), ("TOTALE / DA VERSARE", "300,00")}
            Dim lRigaStampa As String = Assert.Single(lRighe.Where(Function(r) r.Contains("DescrizioneRiga: " & lAtteso.Item1 & " ")))
            Assert.Contains("| Importo: " & lAtteso.Item2 & " |", lRigaStampa)
        Next
    End Sub

    <Fact>
    Public Sub IlRiepilogoDiUnSoloEsercizioRiportaSoloLeRateDelleSueQuote()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = StampeTests.CondominioConProprietari("RPE" & Guid.NewGuid.ToString("N").Substring(0, 6), "Corallo Ada", "Salvia Ugo")
        Dim lEsercizio As CEsercizio = EsercizioConRate(lCondominio, 2037).LinkEsercizio
        EsercizioConRate(lCondominio, 2038)
        Dim lCorallo As CAnagrafica = lCondominio.GetAnagraficheFiltrate(False, Nothing).Cast(Of CAnagrafica).Single(Function(p) p.RagioneSociale = "Corallo Ada")

        ' The statement of the year 2037 alone, as a flow's "Situazione personale" opens it, then "Stampa riepilogo": the
        ' instalments of her 2037 quota only, not those of 2038.
        Dim lSituazione As New CSituazionePersonale With {.RaggruppaVersamenti = True, .DataFine = New Date(2038, 12, 31), .LinkAnagrafica = lCorallo}
        lSituazione.Esercizi.AggiungiNuovo(lEsercizio, -1, Nothing, True, Nothing, True)
        Dim lTesto As String = StampaDalComando(lSituazione, "Stampa riepilogo")
        Dim lRighe As String() = lTesto.Replace(vbLf, "").Split({"TipoColonna:"}, StringSplitOptions.None).Where(Function(r) r.Contains("IdColonna: Corallo Ada")).ToArray()
        Assert.DoesNotContain(lRighe, Function(r) r.Contains("/2038 / Rata"))
        For Each lAtteso In {("01/03/2037 / Rata 1", "300,00"), ("TOTALE / RATE", "600,00"), ("TOTALE / DA VERSARE", "600,00")}
            Assert.Contains("| Importo: " & lAtteso.Item2 & " |", Assert.Single(lRighe.Where(Function(r) r.Contains("DescrizioneRiga: " & lAtteso.Item1 & " "))))
        Next
    End Sub

    <Fact>
    Public Sub NelProspettoFondiIMovimentiPrimaDelSaldoInizialeFannoLaRigaDiApertura()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lConto As New CContoCorrente With {.IBAN = "IT60X0542811101000000654321"}
        Dim lFondo As New CPonteEsercizioConto With {.LinkContoCondominio = New CPonteCondominioConto With {.LinkConto = lConto}}
        ' The fund's first movement falls after the opening date of 1 January 2039, the next one before it.
        Dim lRegistrazioni As New CPerCollection(GetType(CRegistrazioneContabile))
        For Each m In {(New Date(2039, 2, 10), 50D), (New Date(2038, 11, 5), 100D)}
            lRegistrazioni.AggiungiNuovo(New CRegistrazioneContabile With {.LinkFondoEsercizio = lFondo, .Data = m.Item1, .Importo = m.Item2}, -1, Nothing, True, Nothing, True)
        Next
        Dim lFondi As New List(Of CCR_Item1)
        Dim lMovimenti As New List(Of CCR_Item2)
        CR_SR_InizializzaFondi(lRegistrazioni, lFondi, lMovimenti, New Date(2039, 1, 1))
        Assert.Single(lFondi)
        Assert.Equal({("B", 50D), ("A", 100D)}, lMovimenti.Select(Function(r) (r.PosizioneC1, r.Importo1)).ToArray())
    End Sub

End Class
