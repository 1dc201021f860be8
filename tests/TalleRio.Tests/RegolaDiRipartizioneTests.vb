''' <summary>
''' A cost-sharing rule (CRegolaDiRipartizione.vb) of a year (CEsercizio) with its shares (CRegolaDiRipartizione_Dettaglio)
''' goes through the framework's whole life: saved with its details, loaded with its year and its details, modified,
''' deleted with its details.
''' </summary>
<Collection("Archivio")>
Public Class RegolaDiRipartizioneTests

    ''' <summary>
    ''' Shared archive fixture that xUnit injects for every class in the "Archivio" collection; its
    ''' installation outcome gates the test before any database work.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>
    ''' Parses the name with CInt to get the calendar year, so "2025" gives 01/01/2025 to 31/12/2025
    ''' and a non-numeric name throws before anything is saved. It asserts that the save succeeded
    ''' and that an Id was assigned, so callers always receive a stored row they can link to.
    ''' </summary>
    Friend Shared Function NuovoEsercizio(pNome As String) As CEsercizio
        Dim lEsercizio As New CEsercizio
        lEsercizio.GestoreDb = MainDB
        lEsercizio.Nome = pNome
        lEsercizio.NomeEsteso = "Esercizio ordinario " & pNome
        lEsercizio.DataInizio = New Date(CInt(pNome), 1, 1)
        lEsercizio.DataFine = New Date(CInt(pNome), 12, 31)
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        Assert.NotEqual(0, lEsercizio.Id)
        Return lEsercizio
    End Function

    Private Shared Function ContaRighe(pTabella As String, pCampo As String, pValore As Integer) As Integer
        Return CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM " & pTabella & " WHERE " & pCampo & " = @p0", pValore))
    End Function

    <Fact>
    Public Sub LaRegolaSiSalvaSiCaricaConEsercizioEDettagliSiModificaESiElimina()
        ' Fails first with the installer's own message, so a broken archive is not mistaken for a
        ' fault in the rule.
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoEsercizio("2025")

        Dim lRegola As New CRegolaDiRipartizione
        lRegola.GestoreDb = MainDB
        lRegola.Nome = "Pulizie scale"
        lRegola.CodiceFlusso = "PUL"
        lRegola.LinkEsercizio = lEsercizio
        ' Shares are added through the collection before the rule has an Id; the later row count
        ' by Id_Regola_Di_Ripartizione proves the save wrote them under the new rule's Id. Quotas
        ' 0.6 + 0.4 add up to 1.0.
        Dim lScala As CRegolaDiRipartizione_Dettaglio = lRegola.Dettagli.AggiungiNuovo()
        lScala.Quota = 0.6
        lScala.Descrizione = "Scala A"
        Dim lAltra As CRegolaDiRipartizione_Dettaglio = lRegola.Dettagli.AggiungiNuovo()
        lAltra.Quota = 0.4
        lAltra.Descrizione = "Scala B"

        Assert.Equal(SqlRisultato.srOk, lRegola.Persisti(True, True))
        Assert.NotEqual(0, lRegola.Id)
        Assert.Equal(2, ContaRighe("RegoleDiRipartizioneDettagli", "Id_Regola_Di_Ripartizione", lRegola.Id))

        ' Loaded fresh: the year comes through the link field, the shares through the detail's join.
        Dim lCaricata = DirectCast(MainDB.CaricaOggettoDaCampoNumerico(GetType(CRegolaDiRipartizione), "Id", lRegola.Id), CRegolaDiRipartizione)
        ' A different instance proves the values were read back from the database and not returned
        ' from memory.
        Assert.NotSame(lRegola, lCaricata)
        Assert.Equal("Pulizie scale", lCaricata.Nome)
        Assert.Equal("PUL", lCaricata.CodiceFlusso)
        Assert.Equal(lEsercizio.Id, lCaricata.LinkEsercizio.Id)
        Assert.Equal("Esercizio ordinario 2025", lCaricata.LinkEsercizio.NomeEsteso)
        Assert.Equal(New Date(2025, 12, 31), lCaricata.LinkEsercizio.DataFine)
        Assert.Equal(2, lCaricata.Dettagli.Count)
        ' The tolerance of 6 digits absorbs the floating-point sum of 0.6 and 0.4.
        Assert.Equal(1.0, lCaricata.CalcolaTotaleDettagli(), 6)
        ' The load order of the details is not part of the contract, so the descriptions are
        ' sorted before comparing.
        Dim lDescrizioni = lCaricata.Dettagli.ToList().Select(Function(d) CType(d, CRegolaDiRipartizione_Dettaglio).Descrizione).OrderBy(Function(s) s).ToList()
        Assert.Equal({"Scala A", "Scala B"}, lDescrizioni)
        For Each lDettaglio As CRegolaDiRipartizione_Dettaglio In lCaricata.Dettagli
            Assert.Equal(lRegola.Id, lDettaglio.LinkRegolaDiRipartizione.Id)
        Next

        ' Modified: the name changes, one share is dropped and the other takes its place.
        lCaricata.Nome = "Pulizie e luce scale"
        Dim lDaTogliere = lCaricata.Dettagli.ToList().Cast(Of CRegolaDiRipartizione_Dettaglio).First(Function(d) d.Descrizione = "Scala B")
        Dim lDaTenere = lCaricata.Dettagli.ToList().Cast(Of CRegolaDiRipartizione_Dettaglio).First(Function(d) d.Descrizione = "Scala A")
        ' The dropped share is only marked through Invalida, and the next save must remove its
        ' row, as the count by its own Id confirms below. Setting the kept quota to 1 keeps the
        ' total at 1.0.
        lCaricata.Dettagli.Invalida(lDaTogliere)
        lDaTenere.Quota = 1
        Assert.Equal(SqlRisultato.srOk, lCaricata.Persisti(True, True))

        ' Loads through a second path, with children loaded immediately, so the count reflects
        ' what the save left in the tables.
        Dim lRiletta = DirectCast(MainDB.CreaECaricaElemento(GetType(CRegolaDiRipartizione), lRegola.Id, TipoCaricamentoFigli.Immediato), CRegolaDiRipartizione)
        Assert.Equal("Pulizie e luce scale", lRiletta.Nome)
        Assert.Equal(1, lRiletta.Dettagli.Count)
        Assert.Equal("Scala A", CType(lRiletta.Dettagli(0), CRegolaDiRipartizione_Dettaglio).Descrizione)
        Assert.Equal(1.0, CType(lRiletta.Dettagli(0), CRegolaDiRipartizione_Dettaglio).Quota, 6)
        Assert.Equal(0, ContaRighe("RegoleDiRipartizioneDettagli", "Id", lDaTogliere.Id))

        ' Deleted: the row and its shares are gone, the year stays.
        Assert.Equal(SqlRisultato.srOk, lRiletta.Elimina())
        Assert.Equal(0, ContaRighe("RegoleDiRipartizione", "Id", lRegola.Id))
        Assert.Equal(0, ContaRighe("RegoleDiRipartizioneDettagli", "Id_Regola_Di_Ripartizione", lRegola.Id))
        Assert.Null(MainDB.CaricaOggettoDaCampoNumerico(GetType(CRegolaDiRipartizione), "Id", lRegola.Id))
        Assert.Equal(1, ContaRighe("Esercizi", "Id", lEsercizio.Id))
    End Sub

End Class
