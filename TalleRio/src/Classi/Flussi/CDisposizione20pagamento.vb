''' <summary>
''' Record 20 (descrizione dell'ordinante) di un bonifico CBI: 2-3 "20", 4-10 progressivo, 11-40 denominazione,
''' 41-70 indirizzo, 71-100 località, 101-116 codice fiscale, 117-120 filler. L'ordinante è il condominio.
''' </summary>
Public Class CDisposizione20pagamento
    Inherits CDisposizioneBase

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 20"
        NomeSingolo = "Disposizione 20"
        NomeTabella = "Disposizione20"
        NomeSequence = "Seq" & NomeTabella
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizione10)
        TipoRecord = "20"

        ' Each descriptive field is 30 wide; longer values are kept whole here and cut to 30 only
        ' when FormattaCampo writes them.
        ElencoCampi.CreaEAggiungiCampo("Denominazione", PerFieldType.ftString, 30, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Indirizzo", PerFieldType.ftString, 30, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Localita", PerFieldType.ftString, 30, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_Fiscale", PerFieldType.ftString, 16, False, True, "")
        ' The filler of 4 brings 10+30+30+30+16 up to 120.
        ElencoCampi.CreaEAggiungiCampo("filler", PerFieldType.ftString, 4, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
    End Sub

    Public Overrides Function RecuperaDati(vNumeroProgressivo As Integer, vElement As CPerElement, vFattura As CFattura, Optional vValue As Object = Nothing) As Boolean
        MyBase.RecuperaDati(vNumeroProgressivo, vElement, vFattura, vValue)
        Dim vPag As CRegistrazioneContabile_Pagamento = CType(vElement, CRegistrazioneContabile_Pagamento)
        ' The ordinante is the condominio of the payment's esercizio, not the invoice's supplier.
        Dim vCond As CCondominio = vPag.LinkEsercizio.LinkCondominio
        getCampo("Denominazione").AsString = vCond.Nome
        ' The codice fiscale fills positions 101-116 and is written as stored, padded or cut to
        ' 16.
        getCampo("Codice_Fiscale").AsString = vCond.CodiceFiscale
        ' Only the first address is used; with no address, Indirizzo and Localita keep their
        ' previous or default empty values.
        If vCond.Indirizzi.Count > 0 Then
            Dim vInd As CIndirizzoBase = CType(vCond.Indirizzi.Element(0), CIndirizzoBase)
            getCampo("Indirizzo").AsString = Txt_ConcatenaStringa(vInd.Indirizzo, vInd.NumeroCivico, " ")
            ' Localita joins CAP, comune and provincia with spaces, e.g. 20100 Milano MI.
            getCampo("Localita").AsString = Txt_ConcatenaStringa(Txt_ConcatenaStringa(vInd.CAP, vInd.Comune, " "), vInd.Provincia, " ")
        End If
        Return True
    End Function

End Class
