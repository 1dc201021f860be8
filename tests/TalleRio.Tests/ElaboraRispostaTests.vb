''' <summary>
''' The services' text replies ("00|code|text" header, then "01|"/"02|"/"03|" rows) as CGestoreServizi_ElaboraRisposta
''' reads them.
''' </summary>
Public Class ElaboraRispostaTests

    <Fact>
    Public Sub LaRispostaOkRestituisceLeRigheSenzaLog()
        Dim vLog As New List(Of CMessaggio)
        Dim vRisposta As New CGestoreServizi_ElaboraRisposta

        ' The header gives code 0 and text "OK". The blank line and the trailing line break are
        ' dropped, and the rows after the header are kept in order.
        Assert.Equal(GS_ElaboraRisposta_CodiciErrore.NessunErrore, vRisposta.LeggiRisposta("00|0|OK" & vbCrLf & "01|cu.txt|120" & vbCrLf & vbCrLf & "02|80012345678|invio 1|2025-03-01" & vbCrLf, vLog, "Invio"))
        Assert.Equal({"01|cu.txt|120", "02|80012345678|invio 1|2025-03-01"}, vRisposta.RighePersonalizzate)
        Assert.Equal("OK", vRisposta.DescrizioneRisposta)
        Assert.Empty(vLog)

        ' A header with no numeric code reads as success only when its text is "OK"; a later case
        ' shows any other text is a server error.
        Assert.Equal(GS_ElaboraRisposta_CodiciErrore.NessunErrore, vRisposta.LeggiRisposta("00|OK", vLog, "Postazione"))
        Assert.Empty(vRisposta.RighePersonalizzate)
        Assert.Empty(vLog)
    End Sub

    ''' <summary>
    ''' Codes 1, 2 and 3 map to their own results. An unknown code such as 7 gets a generated text.
    ''' Pipes after the code stay part of the text.
    ''' </summary>
    <Theory>
    <InlineData("00|1|Codice cliente mancante", GS_ElaboraRisposta_CodiciErrore.ErroreLogin, "Codice cliente mancante")>
    <InlineData("00|2|Licenza non attiva", GS_ElaboraRisposta_CodiciErrore.ServizioNonAttivo, "Licenza non attiva")>
    <InlineData("00|3|File scartato|codici errati", GS_ElaboraRisposta_CodiciErrore.DatiNonValidi, "File scartato|codici errati")>
    <InlineData("00|7", GS_ElaboraRisposta_CodiciErrore.ErroreServer, "Errore 7 restituito dal server")>
    <InlineData("00|Postazione non abilitata", GS_ElaboraRisposta_CodiciErrore.ErroreServer, "Postazione non abilitata")>
    Public Sub LErroreDelServerVaNelLogETieneLeRighe(pIntestazione As String, pAtteso As GS_ElaboraRisposta_CodiciErrore, pTesto As String)
        Dim vLog As New List(Of CMessaggio)
        Dim vRisposta As New CGestoreServizi_ElaboraRisposta

        ' On an error the rows are still kept. The fourth argument is logged first and the
        ' server's text second, both under the given group.
        Assert.Equal(pAtteso, vRisposta.LeggiRisposta(pIntestazione & vbCrLf & "02|80012345678|RSSMRA80A01H501X|1|errato", vLog, "Invio", "Risposta del server"))
        Assert.Equal({"02|80012345678|RSSMRA80A01H501X|1|errato"}, vRisposta.RighePersonalizzate)
        Assert.Equal({"Risposta del server", pTesto}, vLog.Select(Function(m) m.Testo))
        Assert.All(vLog, Sub(m) Assert.Equal("Invio", m.Gruppo))
    End Sub

    <Fact>
    Public Sub LaRispostaVuotaONonConformeÈUnErrore()
        Dim vLog As New List(Of CMessaggio)
        Dim vRisposta As New CGestoreServizi_ElaboraRisposta

        ' Nothing and a reply with only a line break count as empty. A first line not in the
        ' header format is invalid and its rows are discarded.
        Assert.Equal(GS_ElaboraRisposta_CodiciErrore.RispostaVuota, vRisposta.LeggiRisposta(Nothing, vLog, "Invio"))
        Assert.Equal(GS_ElaboraRisposta_CodiciErrore.RispostaVuota, vRisposta.LeggiRisposta(vbCrLf, vLog, "Invio"))
        Assert.Equal(GS_ElaboraRisposta_CodiciErrore.FormatoNonValido, vRisposta.LeggiRisposta("<html>not found</html>" & vbCrLf & "02|x", vLog, "Invio"))
        Assert.Empty(vRisposta.RighePersonalizzate)
        ' Each of the three failures adds one message. The invalid reply's message quotes its
        ' first line.
        Assert.Equal(3, vLog.Count)
        Assert.Contains("<html>not found</html>", vLog(2).Testo)
        ' The invalid-format result has the same number as the web-service error constant, so
        ' either can be converted to the other.
        Assert.Equal(CInt(GS_ElaboraRisposta_CodiciErrore.FormatoNonValido), CInt(ERR_RISPOSTA_WEBSERVICE.FORMATO_NON_VALIDO))
    End Sub

End Class
