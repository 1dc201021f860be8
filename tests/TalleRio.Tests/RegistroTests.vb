''' <summary>
''' The registry jobs as the program joins them: the units of a condominium with their owners and tenants (the list of
''' frmUnitàImmobiliari, CUnitàImmobiliari), a millesimal table filled for the units of a year (CTabellaMillesimale) and the
''' meter readings of the units (CContatore_Lettura with its CContatore_Lettura_UI rows).
''' Also: addresses and contacts linked to their record as "Id-ClassName" and the policies' patch that reads them, a new
''' unit from a work order intervention's chooser, the notices' print into a PDF, a user without a person at start-up.
''' </summary>
<Collection("Archivio")>
Public Class RegistroTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>A saved condominium (numeric code, as the units form reads it) with one building and one staircase.</summary>
    Private Shared Function NuovaScala(pCodice As String) As CScala
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Codice = pCodice
        lCondominio.Nome = "Condominio " & pCodice
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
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
        Return lScala
    End Function

    Private Shared Function NuovaPersona(pCognome As String, pNome As String) As CAnagrafica
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        lPersona.Cognome = pCognome
        lPersona.Nome = pNome
        lPersona.RagioneSociale = pCognome & " " & pNome
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))
        Return lPersona
    End Function

    ''' <summary>The role of the catalogue the installation fills ("PR", "IN", ...).</summary>
    Private Shared Function RuoloInstallato(pValore As String) As CCatalogo
        Dim lRuolo = CType(MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", pValore), CCatalogo)
        Assert.True(AssignedAndSet(lRuolo), "Ruolo " & pValore & " mancante nel catalogo")
        Return lRuolo
    End Function

    ''' <summary>A saved unit of the staircase with its people (person, role, share), as the unit's editor saves it.</summary>
    Private Shared Function NuovaUI(pScala As CScala, pNome As String, ParamArray pPersone() As Object) As CUnitàImmobiliare
        Dim lUI As New CUnitàImmobiliare
        lUI.GestoreDb = MainDB
        lUI.LinkScala = pScala
        lUI.Nome = pNome
        lUI.Interno = pNome
        For i As Integer = 0 To pPersone.Length - 1 Step 3
            Dim lLegame As CPonteQuotaUI = lUI.QuotePonte.AggiungiNuovo()
            lLegame.LinkAnagrafica = CType(pPersone(i), CAnagrafica)
            lLegame.LinkTipoRuolo = RuoloInstallato(CStr(pPersone(i + 1)))
            lLegame.Percentuale = CDbl(pPersone(i + 2))
            lLegame.PercentualeCatastale = CDbl(pPersone(i + 2))
        Next
        Assert.Equal(SqlRisultato.srOk, lUI.Persisti(True, False))
        Return lUI
    End Function

    <Fact>
    Public Sub LElencoDelleUnitaMostraProprietariEInquiliniEFiltraPerNominativo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lScala As CScala = NuovaScala("9101")
        Dim lRossi As CAnagrafica = NuovaPersona("Rossi", "Mario")
        Dim lVerdi As CAnagrafica = NuovaPersona("Verdi", "Luca")
        Dim lBianchi As CAnagrafica = NuovaPersona("Bianchi", "Anna")
        NuovaUI(lScala, "1", lRossi, "PR", 50.0, lVerdi, "PR", 50.0, lBianchi, "IN", 100.0)
        NuovaUI(lScala, "2", lVerdi, "PR", 100.0)

        ' The list of the units form: the condominium chosen by its code, rows rebuilt from the archive.
        Dim lElenco As New CUnitàImmobiliari
        lElenco.Condomini.AggiungiNuovo(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", "9101"))
        Dim lRighe = lElenco.GetDettagli(True).Cast(Of CUnitàImmobiliari_Dettaglio).ToList()
        Assert.Equal(2, lRighe.Count)
        Dim lRiga1 = lRighe.First(Function(r) r.LinkUI.Interno = "1")
        Dim lProprietari = lRiga1.getCampo("Calc_Proprietari").AsString.Split({", "}, StringSplitOptions.None).OrderBy(Function(n) n).ToArray()
        Assert.Equal({"Rossi Mario", "Verdi Luca"}, lProprietari)
        Assert.Equal("Bianchi Anna", lRiga1.getCampo("Calc_Inquilini").AsString)
        Assert.False(CBool(lRiga1.getCampo("Calc_EsistonoAllegati").FieldValue))

        ' A person in the filter: only the units where that person is (now) linked.
        lElenco.Nominativi.AggiungiNuovo(lVerdi)
        Assert.Equal(2, lElenco.UnitàImmobiliari().Count)
        lElenco.Nominativi.Clear()
        lElenco.Nominativi.AggiungiNuovo(lBianchi)
        Dim lDiBianchi = lElenco.UnitàImmobiliari().Cast(Of CUnitàImmobiliare).Select(Function(u) u.Interno).ToList()
        Assert.Equal({"1"}, lDiBianchi)
    End Sub

    <Fact>
    Public Sub LaTabellaDelleUnitaDiUnEsercizioRegistraIlTotaleDelPeriodo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lScala As CScala = NuovaScala("9102")
        Dim lNeri As CAnagrafica = NuovaPersona("Neri", "Paolo")
        Dim lUI1 As CUnitàImmobiliare = NuovaUI(lScala, "1", lNeri, "PR", 100.0)
        Dim lUI2 As CUnitàImmobiliare = NuovaUI(lScala, "2", lNeri, "PR", 100.0)
        Dim lEsercizio As CEsercizio = RegolaDiRipartizioneTests.NuovoEsercizio("2041")
        lEsercizio.LinkCondominio = lScala.LinkEdificio.LinkCondominio
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))

        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI1, 600.12345, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI2, 300, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, True))

        ' The save records the total of the period (no refusal: a total other than 1000 is kept as it is).
        Dim lTotale As Object = MainDB.LeggiDaSqlConParametri("SELECT Millesimi FROM TotaliMillesimiPerPeriodo WHERE Id_Tabella_Millesimale = @p0", lTabella.Id)
        Assert.Equal(900.12345, CDbl(lTotale), 5)
        Dim lRiletta = DirectCast(MainDB.CreaECaricaElemento(GetType(CTabellaMillesimale), lTabella.Id, TipoCaricamentoFigli.Immediato), CTabellaMillesimale)
        Assert.Equal({lUI1.Id, lUI2.Id}, lRiletta.Millesimi.Validi(True).Cast(Of CMillesimiUI).Select(Function(m) m.LinkUI.Id).OrderBy(Function(i) i).ToArray())
        Assert.Equal(900.12345, lRiletta.GetTotaleMillesimi_DaTotaliMillesimiPeriodo(New Date(2041, 6, 1)), 5)
        Assert.Equal(lEsercizio.Id, lRiletta.LinkEsercizio.Id)
    End Sub

    <Fact>
    Public Sub LaLetturaDelContatoreRiempieLaTabellaAConsumoDelleUnita()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lScala As CScala = NuovaScala("9103")
        Dim lPersona As CAnagrafica = NuovaPersona("Gialli", "Rosa")
        Dim lUI1 As CUnitàImmobiliare = NuovaUI(lScala, "1", lPersona, "PR", 100.0)
        Dim lUI2 As CUnitàImmobiliare = NuovaUI(lScala, "2", lPersona, "PR", 100.0)
        Dim lEsercizio As CEsercizio = RegolaDiRipartizioneTests.NuovoEsercizio("2043")
        lEsercizio.LinkCondominio = lScala.LinkEdificio.LinkCondominio
        ' The year's shares of the people of the units (what "Importa quote persona" brings in from the units).
        For Each lUI As CUnitàImmobiliare In {lUI1, lUI2}
            Dim lPonte As CPonteQuotaUI = lUI.QuotePonte(0)
            lEsercizio.AggiungiQuotaPersona(lPonte, lEsercizio.DataInizio, lEsercizio.DataFine, lPonte.LinkTipoRuolo, lPersona, lUI, 100, 0, True)
        Next
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        ' A table of millesimi of the same year and unit, which the reading must leave as it is.
        Dim lProprieta As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
        AnagraficaTests.AggiungiMillesimi(lProprieta, lUI1, 500, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        Assert.Equal(SqlRisultato.srOk, lProprieta.Persisti(True, True))
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
        lTabella.Descrizione = "Acqua fredda"
        lTabella.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiTabelleMillesimale").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoTabellaMillesimale.eTTM_Consumo)))
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, True))
        Dim lContatore As New CContatore
        lContatore.GestoreDb = MainDB
        lContatore.getCampo("Id_Condominio").AsInteger = lScala.LinkEdificio.LinkCondominio.Id
        lContatore.Nome = "Acqua fredda"
        Assert.Equal(SqlRisultato.srOk, lContatore.Persisti(True, False))

        Dim lLettura As New CContatore_Lettura
        lLettura.GestoreDb = MainDB
        lLettura.LinkContatore = lContatore
        lLettura.Data = New Date(2043, 12, 31)
        lLettura.IdEsercizio = lEsercizio.Id
        lLettura.ConsumoMinimo = 5
        ' The reading's table is chosen among the consumption tables of its year.
        Dim lScelte = CType(lLettura.getCampo("Id_Tabella_Millesimale"), CPerLinkField).ScegliDaCollection
        Assert.Contains(lTabella.Id, lScelte.Cast(Of CPerElement).Select(Function(t) t.Id))
        lLettura.LinkTabellaMillesimale = lTabella
        For Each lRiga In {(lUI1, 100.0, 130.5), (lUI2, 40.0, 42.0)}
            Dim lUI As CContatore_Lettura_UI = lLettura.LettureUI.AggiungiNuovo()
            lUI.LinkUI = lRiga.Item1
            lUI.DataI = New Date(2043, 1, 1)
            lUI.DataF = New Date(2043, 12, 31)
            lUI.Precedente = lRiga.Item2
            lUI.Attuale = lRiga.Item3
        Next
        ' The save ends showing its outcome in a window: closed as the user would.
        Dim lEsito As SqlRisultato
        Using New ChiusuraFinestre()
            lEsito = lLettura.Persisti(True, True)
        End Using
        Assert.Equal(SqlRisultato.srOk, lEsito)

        Dim lRiletta = DirectCast(MainDB.CreaECaricaElemento(GetType(CContatore_Lettura), lLettura.Id, TipoCaricamentoFigli.Immediato), CContatore_Lettura)
        Assert.Equal(lContatore.Id, lRiletta.LinkContatore.Id)
        Dim lConsumi = lRiletta.LettureUI.Cast(Of CContatore_Lettura_UI).ToDictionary(Function(r) r.LinkUI.Id, Function(r) r.Consumo)
        ' 30.5 as read; 2 is below the minimum of 5 and is charged as 5.
        Assert.Equal(30.5D, lConsumi(lUI1.Id))
        Assert.Equal(5D, lConsumi(lUI2.Id))
        ' The consumption table of the year now has one row per unit.
        Dim lTabellaRiletta = DirectCast(MainDB.CreaECaricaElemento(GetType(CTabellaMillesimale), lTabella.Id, TipoCaricamentoFigli.Immediato), CTabellaMillesimale)
        Assert.Equal({lUI1.Id, lUI2.Id}, lTabellaRiletta.Millesimi.Validi(True).Cast(Of CMillesimiUI).Select(Function(m) m.LinkUI.Id).OrderBy(Function(i) i).ToArray())
        Assert.Equal(500.0, CDbl(MainDB.LeggiDaSqlConParametri("SELECT sum(Millesimi) FROM MillesimiUI WHERE Id_Tabella_Millesimale = @p0", lProprieta.Id)), 6)

        ' Lettura contatori (frmMain): the list of the readings shows it.
        Using lMain As New frmMain(), lAperta As New System.Windows.Forms.Form With {.ShowInTaskbar = False}
            lAperta.Show()
            lMain.LetturaContatoriToolStripMenuItem.PerformClick()
            Dim lElenco = System.Windows.Forms.Application.OpenForms.OfType(Of frmElencoGenerico).Single(Function(f) f.Text = "Elenco contatori")
            Try
                Assert.Contains(lLettura.Id, lElenco.Collezione.Cast(Of CPerElement).Select(Function(l) l.Id))
            Finally
                lElenco.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnaNuovaUnitaDalSelettoreDellInterventoSiApreSenzaScala()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lIntervento As New CSchedaLavoro_Intervento
        lIntervento.GestoreDb = MainDB
        ' The unit chooser of the intervention's editor (frmEditorGenerico.ScegliCollegato) and its "Nuovo".
        Dim lCampo As CField = lIntervento.getCampo("Id_UI")
        Dim lScelte As New CPerCollection(lCampo.ClasseElemento, lIntervento, MainDB)
        lScelte.CaricaElementi(lCampo.ClasseElemento, "Unità immobiliare", False, TipoCaricamentoFigli.Delegato, MainDB)
        lScelte.StatoDiRicerca = True
        Dim lNuova As CPerElement = lScelte.AggiungiNuovo()
        Using New ChiusuraFinestre()
            lNuova.RichiamaModificaModale(Nothing, lScelte)
        End Using
        Assert.Equal(0, lNuova.Id)
    End Sub

    ''' <summary>
    ''' A new address of the given type in a list of addresses (of a person, a condominium or a policy); a new
    ''' condominium's blank first address is filled in.
    ''' </summary>
    Private Shared Function NuovoIndirizzo(pIndirizzi As CPerDetails, pTipo As eTipoIndirizzo, pVia As String) As CIndirizzo
        Dim lIndirizzo As CIndirizzo = CType(If(pIndirizzi.Cast(Of CIndirizzo).FirstOrDefault(Function(i) i.Indirizzo = ""), pIndirizzi.AggiungiNuovo()), CIndirizzo)
        lIndirizzo.TipoIndirizzo = pTipo
        lIndirizzo.Indirizzo = pVia
        lIndirizzo.Comune = "Torino"
        Return lIndirizzo
    End Function

    <Fact>
    Public Sub GliIndirizziSiLeganoAllaSchedaComeIdClasseELaPatchDellePolizzeLiLegge()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = NuovaScala("9104").LinkEdificio.LinkCondominio
        NuovoIndirizzo(lCondominio.Indirizzi, eTipoIndirizzo.eTI_Residenza, "Via del Condominio 1")
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, True))
        Dim lPersona As New CAnagrafica With {.GestoreDb = MainDB, .Cognome = "Viola", .Nome = "Ada", .RagioneSociale = "Viola Ada"}
        CType(lPersona.Indirizzi(0), CIndirizzo).Indirizzo = "Via della Persona 2"
        Dim lRecapito As CRecapito = CType(lPersona.Recapiti.AggiungiNuovo(), CRecapito)
        lRecapito.LinkTipoRecapito = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "email")
        lRecapito.ValoreVoce = "ada.viola@example.org"
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, True))
        ' A policy with one address of a wrong type, one with a postal address and another.
        Dim lPolizze As New List(Of CPolizza)
        For Each lTipi In {({eTipoIndirizzo.eTI_Domicilio}), ({eTipoIndirizzo.eTI_Postale, eTipoIndirizzo.eTI_Domicilio})}
            Dim lPolizza As New CPolizza With {.GestoreDb = MainDB, .LinkCondominio = lCondominio, .Numero = "P" & lPolizze.Count}
            For Each lTipo In lTipi
                NuovoIndirizzo(lPolizza.Indirizzi, lTipo, "Via della Filiale " & CInt(lTipo))
            Next
            Assert.Equal(SqlRisultato.srOk, lPolizza.Persisti(True, True))
            lPolizze.Add(lPolizza)
        Next

        ' Stored as the first commit's SQL reads them: "<id>-<class>".
        Assert.Equal(lPersona.Id & "-CAnagrafica", CStr(MainDB.LeggiDaSqlConParametri("SELECT Id_Oggetto FROM Recapiti WHERE Id = @p0", lRecapito.Id)))
        Assert.Equal(2, CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM Indirizzi WHERE Id_Oggetto = @p0", lPolizze(1).Id & "-CPolizza")))
        ' The postal type the patch keeps its addresses with is in the base catalogue.
        Assert.NotNull(MainDB.TrovaCollezioneGlobale("TipiIndirizzi").TrovaIlPrimoDalValoreDelCampo("Valore", CInt(eTipoIndirizzo.eTI_Postale), False))

        Assert.True(PatchEliminaIndirizziErratiPolizze(Nothing, Nothing))

        ' Each record finds its own addresses and contacts again; of the policies' only the kept ones, as residence.
        Dim lPersonaRiletta = DirectCast(MainDB.CreaECaricaElemento(GetType(CAnagrafica), lPersona.Id, TipoCaricamentoFigli.Immediato), CAnagrafica)
        Assert.Contains("Via della Persona 2", lPersonaRiletta.Indirizzi.Cast(Of CIndirizzo).Select(Function(i) i.Indirizzo))
        Assert.Equal({"ada.viola@example.org"}, lPersonaRiletta.Recapiti.Cast(Of CRecapito).Select(Function(r) r.ValoreVoce).ToArray())
        Assert.Equal(lPersona.Id, CType(lPersonaRiletta.Recapiti(0), CRecapito).GetIdOggetto())
        Dim lCondominioRiletto = DirectCast(MainDB.CreaECaricaElemento(GetType(CCondominio), lCondominio.Id, TipoCaricamentoFigli.Immediato), CCondominio)
        Assert.Equal({"Via del Condominio 1"}, lCondominioRiletto.Indirizzi.Cast(Of CIndirizzo).Select(Function(i) i.Indirizzo).ToArray())
        Assert.Equal(lCondominio.Id, CType(lCondominioRiletto.Indirizzi(0), CIndirizzo).LinkOggetto.Id)
        For Each lAtteso In {(lPolizze(0), "Via della Filiale 2"), (lPolizze(1), "Via della Filiale 3")}
            Dim lRiletta = DirectCast(MainDB.CreaECaricaElemento(GetType(CPolizza), lAtteso.Item1.Id, TipoCaricamentoFigli.Immediato), CPolizza)
            Dim lIndirizzi = lRiletta.Indirizzi.Cast(Of CIndirizzo).ToList()
            Assert.Equal({lAtteso.Item2}, lIndirizzi.Select(Function(i) i.Indirizzo).ToArray())
            Assert.Equal(eTipoIndirizzo.eTI_Residenza, lIndirizzi(0).TipoIndirizzo)
        Next
    End Sub

    ''' <summary>The notices' print form (Modelli avvisi > stampa fascicolo), which on showing presses Anteprima.</summary>
    Private Class FascicoloDiProva
        Inherits frmOS_ModelloAvviso_FascicoloDelibere

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            CType(Me.AcceptButton, Windows.Forms.Button).PerformClick()
        End Sub
    End Class

    <Fact>
    Public Sub IlFascicoloDelleDelibereFinisceNelPdfConIlTestoDellAvviso()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' A saved studio with its address, which heads the print and the condominiums created from now on.
        Dim lStudioPrecedente As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        Dim lStudio As CAnagraficaStudio = StampeTests.StudioSalvato("STUDIO DELLE DELIBERE", "Via degli Amministratori")
        MainInstaller.AnagraficaStudio = lStudio
        Dim lOpzioni As COpzioniStampa
        Try
            ' A condominium with its address (the print's header reads Indirizzi(0)).
            Dim lCondominio As New CCondominio With {.GestoreDb = MainDB, .Codice = "9105", .Nome = "Condominio 9105"}
            NuovoIndirizzo(lCondominio.Indirizzi, eTipoIndirizzo.eTI_Residenza, "Via delle Delibere 5")
            Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, True))
            Dim lAvviso As New CModelloAvviso With {.GestoreDb = MainDB, .LinkCondominio = lCondominio, .Data = New Date(2045, 4, 2),
                .Titolo = "Rifacimento facciata", .Testo = "Si approva il rifacimento della facciata nord."}
            Dim lDelibere As New CPerCollection(GetType(CModelloAvviso))
            lDelibere.AggiungiNuovo(lAvviso)

            ' As STAMPA_FascicoliDelibere does once the A4 format is chosen.
            Dim lReport As New rptModelloAvviso_FascicoloDelibere
            lOpzioni = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, "FASCICOLO DELIBERE",,,, False)
            lOpzioni.SetTitoloEsportazione("FASCICOLO DELIBERE")
            StampeTests.ChiudendoIMessaggi(Sub() Call New FascicoloDiProva().Mostra(lOpzioni, lReport, lDelibere))
        Finally
            MainInstaller.AnagraficaStudio = lStudioPrecedente
        End Try
        For Each lViewer As frmCRViewer In Windows.Forms.Application.OpenForms.OfType(Of frmCRViewer).ToList()
            lViewer.Close()
        Next

        Dim lFile As String = IO.Path.Combine(StampeTests.NuovaCartella(), "Fascicolo.pdf")
        Assert.True(CR_EsportaReportSuDisco(lFile, False, CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, lOpzioni))
        Dim lTesto As String = StampeTests.TestoPdf(lFile)
        Assert.Contains("Rifacimento facciata", lTesto)
        Assert.Contains("Si approva il rifacimento della facciata nord.", lTesto)
        Assert.Contains("Via delle Delibere 5", lTesto)
    End Sub

    <Fact>
    Public Sub UnUtenteSenzaAnagraficaEntraEIlTitoloDelProgrammaLoMostra()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' A user saved from Configurazione > Utenti with no person chosen.
        Dim lNome As String = "senza_anagrafica_" & Guid.NewGuid.ToString("N").Substring(0, 6)
        Dim lUtente As New CUtente With {.GestoreDb = MainDB, .Username = lNome, .Password = "Prova.123"}
        Assert.Equal(SqlRisultato.srOk, lUtente.Persisti(True, False))
        Dim lPrecedente As CUtente = MainController.LinkUtenteCorrente
        MainController.AttivaGestioneUtenti = True
        Try
            Assert.True(MainController.LogIn(lNome, "Prova.123"), MainController.UltimoMessaggio)
            ' The start-up title reads the user's person: none gives an empty name, not a stop.
            Using lMain As New frmMain()
                lMain.AggiornaTitoloFormMain()
                Assert.Contains("Utente connesso: " & lNome & " ()", lMain.Text)
            End Using
        Finally
            MainController.AttivaGestioneUtenti = False
            MainController.SetUtenteCorrente(lPrecedente)
        End Try
    End Sub

    ''' <summary>While alive, closes the program's windows that open modally on the test's thread (as the user's OK would).</summary>
    Private Class ChiusuraFinestre
        Implements IDisposable

        Private ReadOnly fTimer As New Windows.Forms.Timer With {.Interval = 200}

        Public Sub New()
            AddHandler fTimer.Tick, Sub()
                                        For Each lForm As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                            If lForm.Modal Then lForm.Close()
                                        Next
                                    End Sub
            fTimer.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            fTimer.Dispose()
        End Sub
    End Class

End Class
