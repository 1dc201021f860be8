''' <summary>
''' The framework rules the jobs rest on, on the test archive: a collection's filters (with a table joined through a
''' filter) and a detail's join become the SQL that picks the rows; a save that fails is rolled back whole; a link
''' field loads the element its column points at.
''' </summary>
<Collection("Archivio")>
Public Class FrameworkTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    Private Shared Function NuovaRegola(pEsercizio As CEsercizio, pNome As String, ParamArray pDettagli() As String) As CRegolaDiRipartizione
        Dim lRegola As New CRegolaDiRipartizione
        lRegola.GestoreDb = MainDB
        lRegola.Nome = pNome
        lRegola.LinkEsercizio = pEsercizio
        For Each lDescrizione As String In pDettagli
            Dim lDettaglio As CRegolaDiRipartizione_Dettaglio = lRegola.Dettagli.AggiungiNuovo()
            lDettaglio.Descrizione = lDescrizione
            lDettaglio.Quota = 1
        Next
        Return lRegola
    End Function

    Private Shared Function ContaRegole(pNome As String) As Integer
        Return CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM RegoleDiRipartizione WHERE Nome = @p0", pNome))
    End Function

    <Fact>
    Public Sub FiltriELegamiDiventanoLaQueryCheSceglieLeRighe()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEs2026 As CEsercizio = RegolaDiRipartizioneTests.NuovoEsercizio("2026")
        Dim lEs2027 As CEsercizio = RegolaDiRipartizioneTests.NuovoEsercizio("2027")
        Dim lAcqua = NuovaRegola(lEs2026, "Acqua filtri", "Contatore 1", "Contatore 2")
        Dim lLuce = NuovaRegola(lEs2027, "Luce filtri", "Scala unica")
        Assert.Equal(SqlRisultato.srOk, lAcqua.Persisti(True, False))
        Assert.Equal(SqlRisultato.srOk, lLuce.Persisti(True, False))

        ' A filter on another table (Esercizi) joins it to the FROM clause; its value goes in as written.
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CRegolaDiRipartizione))
        lColl.ListaCondizioni.AggiungiFiltro("Esercizi", "Id", " = ", "RegoleDiRipartizione.Id_Esercizio")
        lColl.ListaCondizioni.AggiungiFiltro("Esercizi", "Nome", " = ", MainDB.SqlString("2027"))
        lColl.ListaCondizioni.AggiungiFiltro("", "Nome", " like ", MainDB.SqlString("%filtri"))
        Dim lSql As String = lColl.CostruisciSql()
        Assert.StartsWith("SELECT RegoleDiRipartizione.* FROM RegoleDiRipartizione, Esercizi WHERE ", lSql)
        Assert.Contains("(Esercizi.Nome = '2027')", lSql)
        Assert.Contains("(RegoleDiRipartizione.Nome like '%filtri')", lSql)
        Assert.Equal(1, lColl.Count)
        Assert.Equal(lLuce.Id, lColl(0).Id)
        Assert.Equal(1, lColl.GetDBCount)

        ' An OR connector widens the choice.
        Dim lEntrambe As New CPerCollection(True, Nothing, MainDB)
        lEntrambe.CaricaElementi(GetType(CRegolaDiRipartizione))
        lEntrambe.ListaCondizioni.AggiungiFiltro("", "Id", " = ", lAcqua.Id)
        lEntrambe.ListaCondizioni.AggiungiFiltro("", "Id", " = ", lLuce.Id, "", True, " OR ")
        lEntrambe.ListaOrdinamenti.Add("RegoleDiRipartizione.Nome DESC")
        Assert.Equal({lLuce.Id, lAcqua.Id}, lEntrambe.ToList().Select(Function(r) r.Id).ToArray())

        ' A detail list is joined to its parent: it reads only the rows whose join column holds the parent's Id.
        Dim lAcquaLetta = DirectCast(MainDB.CreaECaricaElemento(GetType(CRegolaDiRipartizione), lAcqua.Id), CRegolaDiRipartizione)
        Assert.Contains("(RegoleDiRipartizioneDettagli.Id_Regola_Di_Ripartizione = " & lAcqua.Id & ")", lAcquaLetta.Dettagli.CostruisciSql())
        Assert.Equal({"Contatore 1", "Contatore 2"},
                     lAcquaLetta.Dettagli.ToList().Cast(Of CRegolaDiRipartizione_Dettaglio).Select(Function(d) d.Descrizione).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub UnSalvataggioCheFallisceVieneAnnullatoPerIntero()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = RegolaDiRipartizioneTests.NuovoEsercizio("2028")
        Dim lPrima = NuovaRegola(lEsercizio, "Ascensore", "Scala A")
        Assert.Equal(SqlRisultato.srOk, lPrima.Persisti(True, False))
        Dim lIdDettaglioEsistente As Integer = lPrima.Dettagli(0).Id

        ' The second share reuses an Id that is taken: its INSERT fails, and the rule and its first share go with it.
        Dim lSeconda = NuovaRegola(lEsercizio, "Riscaldamento", "Caldaia", "Bruciatore")
        lSeconda.Dettagli(1).SetId(lIdDettaglioEsistente)
        Assert.NotEqual(SqlRisultato.srOk, lSeconda.Persisti(True, False))
        Assert.Equal(0, ContaRegole("Riscaldamento"))
        Assert.Equal("0", MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM RegoleDiRipartizioneDettagli WHERE Descrizione = @p0", "Caldaia"))
        Assert.Equal(0, lSeconda.Id)
        Assert.False(MainDB.InTransazione)

        ' Once mended the same rule saves, on a connection left clean.
        lSeconda.Dettagli(1).SetId(0)
        Assert.Equal(SqlRisultato.srOk, lSeconda.Persisti(True, False))
        Assert.Equal(1, ContaRegole("Riscaldamento"))

        ' A save inside a caller's transaction disappears when the caller cancels it.
        Dim lLivello As Integer = MainDB.IniziaTransazione(Me)
        Dim lTerza = NuovaRegola(lEsercizio, "Giardino", "Aiuole")
        Assert.Equal(SqlRisultato.srOk, lTerza.Persisti(True, False))
        Assert.Equal(1, ContaRegole("Giardino"))
        MainDB.AnnullaTransazione()
        Assert.Equal(0, ContaRegole("Giardino"))
        Assert.NotEqual(SqlRisultato.srOk, MainDB.ConfermaTransazione(lLivello))
    End Sub

    <Fact>
    Public Sub IlCampoDiCollegamentoCaricaLElementoACuiPunta()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEs2029 As CEsercizio = RegolaDiRipartizioneTests.NuovoEsercizio("2029")
        Dim lEs2030 As CEsercizio = RegolaDiRipartizioneTests.NuovoEsercizio("2030")

        Dim lRegola As New CRegolaDiRipartizione
        lRegola.GestoreDb = MainDB
        Dim lCampo = DirectCast(lRegola.getCampo("Id_Esercizio"), CPerLinkField)
        lCampo.AsInteger = lEs2029.Id
        Assert.Equal("2029", lRegola.LinkEsercizio.Nome)
        Assert.NotSame(lEs2029, lRegola.LinkEsercizio)

        ' A new value in the column makes the field load the other element.
        lCampo.AsInteger = lEs2030.Id
        Assert.Equal(lEs2030.Id, lRegola.LinkEsercizio.Id)
        Assert.Equal(New Date(2030, 1, 1), lRegola.LinkEsercizio.DataInizio)

        ' Assigning an element writes its Id in the column.
        lRegola.LinkEsercizio = lEs2029
        Assert.Equal(lEs2029.Id, lCampo.AsInteger)
    End Sub


    ''' <summary>
    ''' Opens the out-of-year payments list as frmMain's Contabilità menu does, ticks off "Esercizi attivi" when pCambia,
    ''' closes it as the user does, and gives the texts of the windows that came up meanwhile (each answered No).
    ''' </summary>
    Private Shared Function DomandeAllaChiusura(pCambia As Boolean) As List(Of String)
        Dim lPrecedenti = System.Windows.Forms.Application.OpenForms.OfType(Of frmEditorGenerico).ToList()
        Dim lElenco As New CPagamentiFuoriEsercizio
        lElenco.RichiamaModifica(Nothing, Nothing)
        Dim lEditor = System.Windows.Forms.Application.OpenForms.OfType(Of frmEditorGenerico).Except(lPrecedenti).Single()
        Assert.Equal("Pagamenti fuori esercizio (nuovo)", lEditor.Text)
        If pCambia Then MaschereGenerateTests.Discendenti(lEditor).OfType(Of System.Windows.Forms.CheckBox).Single().Checked = False
        Dim lDomande As New List(Of String)
        Using lTimer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler lTimer.Tick, Sub()
                                        For Each lForm In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                            If lForm Is lEditor OrElse Not lForm.Modal OrElse lForm.DialogResult <> System.Windows.Forms.DialogResult.None Then Continue For
                                            ' The message box's text is a field of its own (it draws it).
                                            lDomande.Add(String.Join(" ", lForm.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                                                                     Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(lForm)))))
                                            lForm.DialogResult = System.Windows.Forms.DialogResult.No
                                        Next
                                    End Sub
            lTimer.Start()
            lEditor.Close()
        End Using
        Assert.True(lEditor.IsDisposed OrElse Not lEditor.Visible)
        Return lDomande
    End Function

    <Fact>
    Public Sub UnElencoChiusoSenzaModificheNonChiedeDiSalvarlo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Assert.Empty(DomandeAllaChiusura(False))
        Assert.Contains("Salvare le modifiche a Pagamenti fuori esercizio?", Assert.Single(DomandeAllaChiusura(True)))
    End Sub

End Class
