''' <summary>
''' A person's card and what hangs on it: the attachments added from its Allegati list belong to that person.
''' </summary>
<Collection("Archivio")>
Public Class SchedeEFlussiTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>
    ''' The card's Allegati list > Nuovo: the attachment, saved from its editor, is the person's (Id and class), so the
    ''' person's attachments (CAllegatiOggetto) and its owner (LinkOggetto) find each other.
    ''' </summary>
    <Fact>
    Public Sub LAllegatoAggiuntoDallaSchedaDiUnaPersonaEDiQuellaPersona()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        lPersona.RagioneSociale = "Allegata " & Guid.NewGuid.ToString("N").Substring(0, 8)
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))

        Dim lAllegato As CAllegato = lPersona.Allegati.AggiungiNuovo()
        lAllegato.Descrizione = "Lettera"
        lAllegato.Percorso = "lettera.pdf"
        Assert.Equal(SqlRisultato.srOk, lAllegato.Persisti(True, False))

        Dim lDellaPersona As New CAllegatiOggetto
        lDellaPersona.LinkOggetto = lPersona
        Assert.Equal({lAllegato.Id}, lDellaPersona.Allegati.Cast(Of CAllegato).Select(Function(a) a.Id))
        Dim lRiletto As CAllegato = MainDB.CreaECaricaElemento(GetType(CAllegato), lAllegato.Id)
        Assert.Equal(lPersona.Id, lRiletto.LinkOggetto.Id)
        Assert.IsType(Of CAnagrafica)(lRiletto.LinkOggetto)
    End Sub

End Class
