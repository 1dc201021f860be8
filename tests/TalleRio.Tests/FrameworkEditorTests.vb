Imports System.Windows.Forms

''' <summary>
''' The framework's editors and lists as the program's windows use them: a person's card keeps the name it builds and
''' the birth date of its date picker, and the people list finds the person by name; the editor's save checks the
''' element once; placeholder filters stay out of the query (a rule detail's sub-accounts, the meter readings' list);
''' the people chooser reads each search from scratch; a catalogue link offers its own list; the condominium list's
''' search matches what the list shows.
''' </summary>
<Collection("Archivio")>
Public Class FrameworkEditorTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    Private Shared Function NuovaPersona(pRagioneSociale As String) As CAnagrafica
        Dim lPersona As New CAnagrafica With {.RagioneSociale = pRagioneSociale}
        lPersona.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))
        Return lPersona
    End Function

    <Fact>
    Public Sub LaSchedaDellaPersonaFisicaSalvaNominativoEDataDiNascitaELElencoLaTrovaPerNome()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' Archivi > Anagrafiche, Aggiungi: the card with surname, name and birth date, the company name left empty.
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        Dim lScheda = CType(MainController.CreaForm(lPersona, vModale:=False), frmAnagrafica)
        lScheda.txtCognome.Text = "Rossignoli"
        lScheda.txtNome.Text = "Mario"
        lScheda.dtpNascita.Value = New Date(1970, 5, 14)
        Dim lSalva = CType(GetType(frmAnagrafica).GetField("cmdSalvaEChiudi", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lScheda), Button)
        EsercizioTests.ChiudendoIMessaggi(Sub() lSalva.PerformClick())
        Assert.NotEqual(0, lPersona.Id)
        Assert.Equal("Rossignoli Mario", CStr(MainDB.LeggiDaSqlConParametri("SELECT Ragione_Sociale FROM Anagrafica WHERE Id = @p0", lPersona.Id)))
        Assert.Equal(New Date(1970, 5, 14), CDate(MainDB.LeggiDaSqlConParametri("SELECT Data_Nascita FROM Anagrafica WHERE Id = @p0", lPersona.Id)))

        ' Opened again, the card shows the birth date.
        Dim lRiletta = DirectCast(MainDB.CreaECaricaElemento(GetType(CAnagrafica), lPersona.Id), CAnagrafica)
        lScheda = CType(MainController.CreaForm(lRiletta, vModale:=False), frmAnagrafica)
        Try
            Assert.Equal(New Date(1970, 5, 14), CDate(lScheda.dtpNascita.Value))
        Finally
            EsercizioTests.ChiudendoIMessaggi(Sub() lScheda.Close(), DialogResult.No)
        End Try

        ' The people list finds the person by (part of) the name.
        Dim lElenco As New CAnagrafiche With {.Nominativo = "rossignoli", .PerSomiglianza = True}
        Assert.Equal({lPersona.Id}, lElenco.CaricaAnagrafiche(eTipoOrdinamento.eTO_Nome).Cast(Of CPerElement).Select(Function(a) a.Id).ToArray())
    End Sub

    <Fact>
    Public Sub LEsercizioDiDiciottoMesiSalvatoDallEditorChiedeConfermaUnaVolta()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As New CCondominio With {.Codice = "F82", .Nome = "Condominio F82"}
        lCondominio.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Dim lEsercizio As New CEsercizio
        lEsercizio.GestoreDb = MainDB
        lEsercizio.LinkCondominio = lCondominio
        lEsercizio.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaIlPrimoDalValoreDelCampo("Valore", "ORD")
        lEsercizio.Nome = "2030"
        lEsercizio.NomeEsteso = "Esercizio ordinario 2030-31"
        lEsercizio.DataInizio = New Date(2030, 1, 1)
        lEsercizio.DataFine = New Date(2031, 6, 30)
        Dim lDomanda As Func(Of String, Boolean) = Function(m) m.Contains("superiore ad un anno")

        ' The editor's Salva: answered No, the year is not saved; answered Yes, it is. Each time the question comes once.
        Dim lSalvato As Boolean = True
        Dim lMessaggi = EsercizioTests.ChiudendoIMessaggi(Sub() lSalvato = lEsercizio.salva(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing), DialogResult.No)
        Assert.Equal(1, lMessaggi.Where(lDomanda).Count())
        Assert.False(lSalvato)
        Assert.Equal(0, lEsercizio.Id)
        lMessaggi = EsercizioTests.ChiudendoIMessaggi(Sub() lSalvato = lEsercizio.salva(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing), DialogResult.Yes)
        Assert.Equal(1, lMessaggi.Where(lDomanda).Count())
        Assert.True(lSalvato)
        Assert.Equal(New Date(2031, 6, 30), CDate(MainDB.LeggiDaSqlConParametri("SELECT Data_Fine FROM Esercizi WHERE Id = @p0", lEsercizio.Id)))
    End Sub

    <Fact>
    Public Sub IFiltriSegnapostoNonTolgonoLeScelte()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim c As EsercizioTests.Condominio = EsercizioTests.NuovoCondominio("F83", 2031, 500)
        Dim lRegola As New CRegolaDiRipartizione With {.Nome = "Pulizie F83", .LinkEsercizio = c.Esercizio}
        lRegola.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lRegola.Persisti(True, False))

        ' The rule's new detail opened in its editor: its sub-account is chosen among those of the year's tables.
        Dim lDettaglio As CRegolaDiRipartizione_Dettaglio = lRegola.Dettagli.AggiungiNuovo()
        lDettaglio.RichiamaModifica(Nothing, Nothing)
        Dim lEditor = Application.OpenForms.OfType(Of frmEditorGenerico).Single(Function(f) f.Elemento Is lDettaglio)
        Try
            Dim lScelte = CType(lDettaglio.getCampo("Id_Sottocapitolo"), CPerLinkField).ScegliDaCollection
            Assert.Equal({c.Sottocapitolo.Id}, lScelte.Cast(Of CPerElement).Select(Function(s) s.Id).ToArray())
        Finally
            lEditor.ChiusuraConfermata = True
            lEditor.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LaSceltaDelleAnagraficheRileggeOgniRicercaDaCapo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPersona As CAnagrafica = NuovaPersona("Rossettini Maria")
        Dim lAltra As CAnagrafica = NuovaPersona("Verdolini Carlo")
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CAnagrafica), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        Dim lScelta = CType(MainController.CreaForm(lColl, vModale:=False), frmSceltaAnagrafica)
        Try
            Application.DoEvents()
            ' A name that finds nobody, then the person's name, then "Mostra tutti".
            lScelta.txtNome.Text = "nessuno con questo nome"
            Assert.Equal(0, lColl.Count)
            lScelta.txtNome.Text = "rossettini"
            Assert.Equal({lPersona.Id}, lColl.Cast(Of CPerElement).Select(Function(a) a.Id).ToArray())
            lScelta.cmdMostraTutti.PerformClick()
            Assert.Contains(lPersona.Id, lColl.Cast(Of CPerElement).Select(Function(a) a.Id))
            Assert.Contains(lAltra.Id, lColl.Cast(Of CPerElement).Select(Function(a) a.Id))
        Finally
            lScelta.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ICollegamentiAlCatalogoOffronoLaLoroLista()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The condominium's type, the studio invoice's SDI state, the supplier's F24 withholding code and the other lists of
        ' the supplier's tax data.
        For Each c In {(CType(New CCondominio, CPerElement), "Id_Tipo", "TipiDicitura"), (New CFatturaStudio, "Id_Stato_SDI", "SDI_StatoXML"),
                       (New CAnagrafica, "Id_Codice_Tributo_F24", "CodiciTributoF24"), (New CAnagrafica, "Id_Tipo_Ritenuta_Acconto", "TipoRitenutaAcconto"),
                       (New CAnagrafica, "Id_Regime_Fiscale", "RegimeFiscale"), (New CAnagrafica, "Id_Tipo_Cassa_Previdenziale", "TipoCassaPrevidenziale"),
                       (New CAnagrafica, "Id_Causale_Fattura", "TipiCausale")}
            c.Item1.GestoreDb = MainDB
            Assert.Same(MainDB.TrovaCollezioneGlobale(c.Item3), CType(c.Item1.getCampo(c.Item2), CPerLinkField).ScegliDaCollection)
        Next
    End Sub

    <Fact>
    Public Sub LaRicercaDeiCondominiTrovaCodiceENome()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As New CCondominio With {.Codice = "QZ84", .Nome = "Condominio Parco Verde QZ84"}
        lCondominio.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        For Each lTesto As String In {"parco verde qz84", "QZ84"}
            Dim lElenco As New CCondomini With {.LikeSysutils = lTesto}
            Assert.Equal({lCondominio.Id}, lElenco.CaricaCondomini(eTipoOrdinamento.eTO_Nome).Cast(Of CPerElement).Select(Function(x) x.Id).ToArray())
        Next
    End Sub

End Class
