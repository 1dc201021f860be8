Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' The framework's lists and editors as the jobs use them: a working list the code fills itself (the contacts of a
''' print header), an empty SysUtils stored as the code selects it (print layouts, installer rows), a modal list that is
''' no picker confirmed with OK (a utility flow posted), a link chosen in a combo that the element's check reads (a
''' meter reading without a table), and a collection opened in the program's own window (withholding to post).
''' </summary>
<Collection("Archivio")>
Public Class FrameworkListeTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    Private Shared Function NuovoRecapito(pScheda As CAnagraficaBase, pTipo As String, pValore As String) As CRecapito
        Dim lRecapito As CRecapito = CType(pScheda.Recapiti.AggiungiNuovo(), CRecapito)
        lRecapito.LinkTipoRecapito = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo)
        lRecapito.ValoreVoce = pValore
        Return lRecapito
    End Function


    ''' <summary>
    ''' Answers the modal windows as a user does, by their visible buttons: a generic list with its OK (else Chiudi), a
    ''' question with Sì, any other window with OK. Each window once; the lists' buttons pressed are kept in Liste, the
    ''' texts of the other windows (a message box draws its text from a field of its own) in Messaggi.
    ''' </summary>
    Private NotInheritable Class RispostaUtente
        Implements IDisposable
        Private ReadOnly fTimer As New Timer With {.Interval = 150}
        Private ReadOnly fViste As New HashSet(Of Form)
        Public ReadOnly Liste As New List(Of String)
        Public ReadOnly Messaggi As New List(Of String)
        Public Sub New()
            AddHandler fTimer.Tick, Sub()
                                        For Each lForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            If Not lForm.Modal OrElse Not fViste.Add(lForm) Then Continue For
                                            Dim lPulsanti = MaschereGenerateTests.Discendenti(lForm).OfType(Of Button).Where(Function(b) b.Visible).ToList()
                                            Dim lModulo As Form = lForm
                                            If TypeOf lForm Is frmElencoGenerico Then
                                                Dim lPulsante As Button = If(lPulsanti.FirstOrDefault(Function(b) b.Text = "OK"), lPulsanti.First(Function(b) b.Text = "Chiudi"))
                                                Liste.Add(lPulsante.Text)
                                                lForm.BeginInvoke(New Action(AddressOf lPulsante.PerformClick))
                                                Continue For
                                            End If
                                            Messaggi.Add(String.Join(" ", lForm.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                                                                     Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(lForm)))))
                                            If lPulsanti.Any(Function(b) b.Text.Replace("&", "") = "Sì" OrElse b.Text.Replace("&", "") = "Yes") Then
                                                lForm.BeginInvoke(New Action(Sub() lModulo.DialogResult = DialogResult.Yes))
                                            Else
                                                lForm.BeginInvoke(New Action(Sub() lModulo.DialogResult = DialogResult.OK))
                                            End If
                                        Next
                                    End Sub
            fTimer.Start()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            fTimer.Stop()
            fTimer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The studio's contacts in a print header (CR_InizializzaIntestazione, GetStringaRecapitiLicenza) and a person's
    ''' contacts of every type (Recapiti_GetPerTipo with no type, as the registry print and the contacts' menu read them)
    ''' are only their own: a type they have none of is left out, not filled with the contacts of the whole archive.
    ''' </summary>
    <Fact>
    Public Sub IRecapitiDellIntestazioneSonoSoloQuelliDelloStudio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCodice As String = Guid.NewGuid.ToString("N").Substring(0, 6)
        Dim lPersona As New CAnagrafica With {.GestoreDb = MainDB, .Cognome = "Rossi", .Nome = "Mario", .RagioneSociale = "Rossi Mario " & lCodice}
        NuovoRecapito(lPersona, "email", "mario.rossi." & lCodice & "@example.org")
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, True))
        Dim lStudio As New CAnagraficaStudio With {.GestoreDb = MainDB, .RagioneSociale = "STUDIO RECAPITI " & lCodice}
        lStudio.CodiceCliente = lStudio.GetCodiceDEMO()
        CType(lStudio.Indirizzi.AggiungiNuovo(), CIndirizzo).Indirizzo = "Via degli Studi 1"
        NuovoRecapito(lStudio, "tel", "011 555" & lCodice)
        Assert.Equal(SqlRisultato.srOk, lStudio.Persisti(True, True))

        Dim lStudioPrecedente As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        MainInstaller.AnagraficaStudio = lStudio
        Try
            Dim lIntestazione As CCR_Item1 = CR_InizializzaIntestazione(New COpzioniStampa, Nothing, Nothing, lStudio)
            Assert.Equal("Tel. 011 555" & lCodice, lIntestazione.Testo3)
        Finally
            MainInstaller.AnagraficaStudio = lStudioPrecedente
        End Try
        Assert.Equal({"mario.rossi." & lCodice & "@example.org"},
                     Recapiti_GetPerTipo(lPersona.Recapiti, "").Cast(Of CRecapito).Select(Function(r) r.ValoreVoce).ToArray())
    End Sub

    ''' <summary>
    ''' A print layout created as the installer's patches do (CatalogoGlobale_Crea, no SysUtils) is stored with SysUtils
    ''' null, so the layout list (filtered "SysUtils is null") finds it after a restart and the installer adds it no
    ''' more; a model of that layout is listed by Stampe > Modelli di stampa (AssegnaFiltroModelliModuli).
    ''' </summary>
    <Fact>
    Public Sub UnImpaginazioneSenzaSysUtilsSiRitrovaEIlModelloSiElenca()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lValore As String = "ET" & Guid.NewGuid.ToString("N").Substring(0, 6)
        Dim lTipo As CCatalogo = CatalogoGlobale_Crea("TipiImpaginazione", lValore, "Etichetta " & lValore, True, Nothing, True, False, lValore)
        Assert.NotNull(lTipo)
        Assert.Equal("1", MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM Catalogo WHERE Id = @p0 AND SysUtils IS NULL", lTipo.Id))
        ' At the next start the layouts are read again from the archive.
        MainDB.TrovaCollezioneGlobale("TipiImpaginazione").Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        Assert.Equal(lTipo.Id, CatalogoGlobale_Crea("TipiImpaginazione", lValore, "Etichetta " & lValore, True, Nothing, True, False, lValore).Id)
        Assert.Equal(1, CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM Catalogo WHERE Valore = @p0", lValore)))

        Dim lModello As New CModelloStampa With {.GestoreDb = MainDB, .Nome = "Modello " & lValore, .LinkTipo = lTipo}
        Assert.Equal(SqlRisultato.srOk, lModello.Persisti(True, False))
        ' Saved again: a loaded row keeps SysUtils null.
        Dim lRiletto As CCatalogo = DirectCast(MainDB.CreaECaricaElemento(GetType(CCatalogo), lTipo.Id, TipoCaricamentoFigli.Delegato, False), CCatalogo)
        lRiletto.Descrizione = "Etichetta rinominata " & lValore
        Assert.Equal(SqlRisultato.srOk, lRiletto.Persisti(True, False))
        Assert.Equal("1", MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM Catalogo WHERE Id = @p0 AND SysUtils IS NULL", lTipo.Id))
        Dim lModelli As New CPerCollection(True, Nothing, MainDB)
        lModelli.CaricaElementi(GetType(CModelloStampa), "Modelli Stampa", False, TipoCaricamentoFigli.Delegato)
        AssegnaFiltroModelliModuli(lModelli)
        lModelli.Carica()
        Assert.Contains(lModello.Id, lModelli.Select(Function(m) m.Id))
    End Sub

    ''' <summary>
    ''' Generic utility flow: two invoices read from the supplier's file are posted once the user confirms the
    ''' settings list (CFlussoFatture.Contabilizza opens it modal as no picker) with its OK button.
    ''' </summary>
    <Fact>
    Public Sub UnFlussoLettoSiContabilizzaConfermandoLElencoDelleImpostazioni()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = FlussiTests.NuovoCondominio("UT9", "90012345709", 2049)
        Dim lFornitore As CAnagrafica = FlussiTests.NuovoFornitore("Acqua Pubblica Spa", "01122334467")
        FlussiTests.NuovaRegola(lEsercizio, "Acqua condominiale", "PDR-0099887766")
        Dim lFile As String = Path.Combine(Path.GetTempPath(), "flusso_" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".csv")
        File.WriteAllText(lFile, "Codice;Condominio;CF condominio;Data;Numero;Descrizione;Non imponibile;Imponibile;Rit. prev.;IVA;Netto;Rit. acc.;Totale;Dal;Al;PDF;Pagamento" & vbCrLf &
            "PDR-0099887766;Condominio UT9;90012345709;15/02/2049;A-1;Acqua gennaio;0,00;200,00;0,00;20,00;220,00;0,00;220,00;01/01/2049;31/01/2049;;" & vbCrLf &
            "PDR-0099887766;Condominio UT9;90012345709;15/03/2049;A-2;Acqua febbraio;0,00;80,00;0,00;8,00;88,00;0,00;88,00;01/02/2049;28/02/2049;;" & vbCrLf)

        Dim lFlusso As New CFlussoFatture
        lFlusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.SingoloFornitore
        lFlusso.LinkFornitore = lFornitore
        Using lRisposte As New RispostaUtente()
            Assert.True(lFlusso.ImportaFile(Nothing, lFile))
            Assert.Equal(2, lFlusso.Dettagli.Count)
            Assert.True(lFlusso.Contabilizza(), String.Join(" | ", lRisposte.Liste))
            Assert.Equal({"OK"}, lRisposte.Liste.ToArray())
        End Using
        Assert.Equal("88.00;220.00", CStr(MainDB.LeggiDaSqlConParametri("SELECT string_agg(importo::text, ';' ORDER BY importo) FROM registrazionicontabili WHERE id_esercizio = @p0", lEsercizio.Id)))
    End Sub

    ''' <summary>
    ''' A meter reading saved from its editor without a table: the table is chosen in a combo (the year's tables), so the
    ''' reading's own check (no choice, index -1) refuses it, and neither the reading nor a blank table is written.
    ''' </summary>
    <Fact>
    Public Sub UnaLetturaSenzaTabellaNonSiSalva()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Letture 9", "80000090003", 2048)
        Dim lContatore As New CContatore With {.GestoreDb = MainDB, .Nome = "Acqua calda"}
        lContatore.getCampo("Id_Condominio").AsInteger = lEsercizio.LinkCondominio.Id
        Assert.Equal(SqlRisultato.srOk, lContatore.Persisti(True, False))
        Dim lTabelle As Integer = CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM TabelleMillesimali"))

        Dim lLettura As New CContatore_Lettura With {.GestoreDb = MainDB}
        lLettura.LinkContatore = lContatore
        lLettura.Data = New Date(2048, 12, 31)
        Dim lPrecedenti = Application.OpenForms.OfType(Of frmEditorGenerico).ToList()
        lLettura.RichiamaModifica(Nothing, Nothing)
        Dim lEditor As frmEditorGenerico = Application.OpenForms.OfType(Of frmEditorGenerico).Except(lPrecedenti).Single()
        Try
            Dim lCombo = Assert.IsAssignableFrom(Of MSControls.MSComboBox)(lLettura.getCampo("Id_Tabella_Millesimale").Editor)
            Assert.Equal(-1, lCombo.SelectedIndex)
            Using lRisposte As New RispostaUtente()
                MaschereGenerateTests.Discendenti(lEditor).OfType(Of Button).Single(Function(b) b.Text = "Salva").PerformClick()
                Assert.Contains(lRisposte.Messaggi, Function(m) m.Contains("Selezionare la tabella millesimale da collegare a questa lettura"))
            End Using
            Assert.False(lEditor.IsDisposed)
        Finally
            lEditor.ChiusuraConfermata = True
            lEditor.Close()
            lEditor.Dispose()
        End Try
        Assert.Equal(0, lLettura.Id)
        Assert.Equal(lTabelle, CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM TabelleMillesimali")))
    End Sub

    ''' <summary>
    ''' Fiscali > Ritenute da contabilizzare (frmMain.MostraRitenuteDaContabilizzare) opens the window with the
    ''' Contabilizza command; the two withholdings ticked there are posted and then due to be paid.
    ''' </summary>
    <Fact>
    Public Sub LeRitenuteDaContabilizzareSiContabilizzanoDallaLoroFinestra()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Ritenute 9", "80000090011", 2047)
        Dim lRossi As CAnagrafica = FiscaliTests.NuovoFornitore("Rossi Idraulica", "RSSMRA80A01H501U", "1040")
        Dim lVerdi As CAnagrafica = FiscaliTests.NuovoFornitore("Verdi Elettricista", "VRDLGU75C15F205O", "1040")
        Dim lFatture As New List(Of Integer) From {
            FiscaliTests.NuovaFatturaConRitenuta(lEsercizio, lRossi, "12/A", New Date(2047, 2, 10), 1000D, 1020D, New Date(2047, 3, 5)).Id,
            FiscaliTests.NuovaFatturaConRitenuta(lEsercizio, lVerdi, "15/B", New Date(2047, 2, 12), 500D, 510D, New Date(2047, 3, 6)).Id}

        gProgrammaInizializzato = True
        Using lPrincipale As New Form, lMain As New frmMain()
            lPrincipale.IsMdiContainer = True
            lPrincipale.Show()
            Try
                lMain.MostraRitenuteDaContabilizzare()
                Dim lFinestra As frmRitenuteDaContabilizzare = Application.OpenForms.OfType(Of frmRitenuteDaContabilizzare).Single()
                Try
                    Dim lGriglia As DataGridView = MaschereGenerateTests.Discendenti(lFinestra).OfType(Of DataGridView).Single()
                    Dim lNostre = Function() lGriglia.Rows.Cast(Of DataGridViewRow).Where(Function(r) lFatture.Contains(CType(r.Tag, CRitenutaDaContabilizzare).LinkFattura.Id)).ToList()
                    Assert.Equal(2, lNostre().Count)
                    For Each lRiga In lNostre()
                        lRiga.Cells("colScelta").Value = True
                    Next
                    Using New RispostaUtente()
                        MaschereGenerateTests.Discendenti(lFinestra).OfType(Of Button).Single(Function(b) b.Text = "Contabilizza").PerformClick()
                    End Using
                    Assert.Empty(lNostre())
                Finally
                    lFinestra.Close()
                End Try
            Finally
                gProgrammaInizializzato = False
            End Try
        End Using
        Dim lDaVersare As New CRitenuteDaVersare
        lDaVersare.LinkCondominio = lEsercizio.LinkCondominio
        Assert.Equal({100D, 200D}, lDaVersare.Ritenute.Cast(Of CRitenutaDaVersare).Select(Function(r) r.RitenutaDaVersare).OrderBy(Function(v) v).ToArray())
    End Sub

End Class
