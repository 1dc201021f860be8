Imports System.Windows.Forms

''' <summary>
''' The generated forms under Xvfb: RichiamaModifica opens the editor built from the element's declaration (its fields,
''' its link as a picker showing the linked element, its details as a grid), and CreaForm shows a collection as a list
''' inside the main window.
''' </summary>
<Collection("Archivio")>
Public Class MaschereGenerateTests

    ''' <summary>
    ''' The shared archive of the "Archivio" collection, which xUnit passes in; each test first
    ''' checks that its installation succeeded before using MainDB.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>Every control inside pControllo, at any depth (the tests find a window's buttons, grids and boxes with it).</summary>
    Friend Shared Iterator Function Discendenti(pControllo As Control) As IEnumerable(Of Control)
        ' Walks depth first: each child is yielded before its own descendants, and pControllo
        ' itself is never yielded. For example, a form holding a Panel with a TextBox gives the
        ' Panel and then the TextBox.
        For Each lFiglio As Control In pControllo.Controls
            Yield lFiglio
            For Each lNipote As Control In Discendenti(lFiglio)
                Yield lNipote
            Next
        Next
    End Function

    <Fact>
    Public Sub LEditorELElencoMostranoLaRegolaDallaSuaDichiarazione()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The year "2031" is the text the link picker must show later, when the editor is checked.
        Dim lEsercizio As CEsercizio = RegolaDiRipartizioneTests.NuovoEsercizio("2031")
        Dim lNuova As New CRegolaDiRipartizione
        lNuova.GestoreDb = MainDB
        lNuova.Nome = "Manutenzione tetto"
        lNuova.LinkEsercizio = lEsercizio
        ' Each share points at a budget sub-chapter (its row is written directly: only the share is under test here).
        For Each lDescrizione As String In {"Falda nord", "Falda sud"}
            ' The Id comes from MainDB.ProssimoId, so the code "T" & Id differs for each row. The
            ' description "Tetto " & lDescrizione is what the details grid must show.
            Dim lIdSottocapitolo As Integer = MainDB.ProssimoId(New CSottocapitolo)
            MainDB.EseguiNonQuery("INSERT INTO Sottocapitoli (Id, Codice, Descrizione) VALUES (@p0, @p1, @p2)", lIdSottocapitolo, "T" & lIdSottocapitolo, "Tetto " & lDescrizione)
            Dim lDettaglio As CRegolaDiRipartizione_Dettaglio = lNuova.Dettagli.AggiungiNuovo()
            lDettaglio.Descrizione = lDescrizione
            lDettaglio.getCampo("Id_Sottocapitolo").AsInteger = lIdSottocapitolo
        Next
        ' The rule and its two details are saved together, then reloaded by Id, so the editor
        ' shows what was stored and not the object built in memory.
        Assert.Equal(SqlRisultato.srOk, lNuova.Persisti(True, False))
        Dim lRegola = DirectCast(MainDB.CreaECaricaElemento(GetType(CRegolaDiRipartizione), lNuova.Id), CRegolaDiRipartizione)

        ' Editors already open, possibly left by other tests, are noted first, so that Except
        ' leaves only the one RichiamaModifica opens. Single fails if there is none or more than
        ' one.
        Dim lPrecedenti = Application.OpenForms.OfType(Of frmEditorGenerico).ToList()
        lRegola.RichiamaModifica()
        Dim lEditor As frmEditorGenerico = Application.OpenForms.OfType(Of frmEditorGenerico).Except(lPrecedenti).Single()
        Try
            Assert.Same(lRegola, lEditor.Elemento)
            Assert.True(lEditor.Visible)
            Assert.Contains("Manutenzione tetto", lEditor.Text)
            Dim lControlli = Discendenti(lEditor).ToList()
            ' Generated controls carry their CField in Tag, so each field's control is found by
            ' reference to that field.
            Dim lNome As TextBox = lControlli.OfType(Of TextBox).Single(Function(t) t.Tag Is lRegola.getCampo("Nome"))
            Assert.Equal("Manutenzione tetto", lNome.Text)
            ' The link shows as a Panel tagged with the Id_Esercizio field, and its only TextBox
            ' holds the linked year.
            Dim lSceltaEsercizio As Control = lControlli.Single(Function(c) c.Tag Is lRegola.getCampo("Id_Esercizio") AndAlso TypeOf c Is Panel)
            Assert.Equal("2031", lSceltaEsercizio.Controls.OfType(Of TextBox).Single().Text)
            Dim lGriglia As DataGridView = lControlli.OfType(Of DataGridView).Single()
            Assert.Equal(2, lGriglia.Rows.Count)
            ' All cell values are joined with "|", with Nothing read as "". The descriptions are
            ' then found whatever column shows them.
            Dim lCelle As String = String.Join("|", lGriglia.Rows.Cast(Of DataGridViewRow).SelectMany(Function(r) r.Cells.Cast(Of DataGridViewCell)).Select(Function(c) CStr(If(c.Value, ""))))
            Assert.Contains("Tetto Falda nord", lCelle)
            Assert.Contains("Tetto Falda sud", lCelle)
            Assert.Equal(1, lControlli.OfType(Of TabPage).Count)
        Finally
            ' Closed and disposed in Finally, so that a failed assertion does not leave the editor
            ' among OpenForms for the next lookup.
            lEditor.Close()
            lEditor.Dispose()
        End Try

        Using lPrincipale As New Form
            ' The form must be an MDI container for CreaForm to make it the list's MdiParent.
            lPrincipale.IsMdiContainer = True
            lPrincipale.Show()
            Dim lRegole As New CPerCollection(True, Nothing, MainDB)
            lRegole.CaricaElementi(GetType(CRegolaDiRipartizione))
            ' Filtering on this test's year leaves only this rule in the list, one row, even when
            ' other tests have saved rules too.
            lRegole.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", lEsercizio.Id)
            Dim lElenco = TryCast(MainController.CreaForm(lRegole, Nothing, Nothing, lPrincipale), frmElencoGenerico)
            Assert.NotNull(lElenco)
            Try
                Assert.Same(lPrincipale, lElenco.MdiParent)
                Assert.True(lElenco.Visible)
                Assert.Same(lRegole, lElenco.Collezione)
                Dim lGriglia As DataGridView = Discendenti(lElenco).OfType(Of DataGridView).Single()
                Assert.Equal(1, lGriglia.Rows.Count)
                Assert.Contains("Manutenzione tetto", lGriglia.Rows(0).Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(If(c.Value, ""))))
            Finally
                lElenco.Close()
            End Try
        End Using
    End Sub

End Class
