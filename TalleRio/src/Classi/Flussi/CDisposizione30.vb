''' <summary>
''' Record 30 (descrizione del beneficiario) di un bonifico CBI: 2-3 "30", 4-10 progressivo, 11-70 denominazione
''' (due parti di 30), 71-100 filler, 101-116 codice fiscale, 117-120 filler.
''' </summary>
Public Class CDisposizione30
    Inherits CDisposizioneBase

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 30"
        NomeSingolo = "Disposizione 30"
        NomeTabella = "Disposizione30"
        NomeSequence = "Seq" & NomeTabella
        ' A child of the bonifico header, like the other descriptive records.
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizione10)
        TipoRecord = "30"

        ElencoCampi.CreaEAggiungiCampo("Denominazione_1", PerFieldType.ftString, 30, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Denominazione_2", PerFieldType.ftString, 30, False, True, "")
        ' These 30 blank characters at 71-100 keep the codice fiscale at 101-116.
        ElencoCampi.CreaEAggiungiCampo("filler", PerFieldType.ftString, 30, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_Fiscale", PerFieldType.ftString, 16, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("filler2", PerFieldType.ftString, 4, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
    End Sub

    Public Overrides Function RecuperaDati(vNumeroProgressivo As Integer, vElement As CPerElement, vFattura As CFattura, Optional vValue As Object = Nothing) As Boolean
        MyBase.RecuperaDati(vNumeroProgressivo, vElement, vFattura, vValue)
        ' The supplier name is split at character 30: a 45-character name puts 30 in
        ' Denominazione_1 and 15 in Denominazione_2, and anything past 60 is dropped.
        Dim vNome As String = vFattura.LinkAnagrafica.RagioneSociale
        getCampo("Denominazione_1").AsString = SubStringSenzaErrore(vNome, 0, 30)
        getCampo("Denominazione_2").AsString = SubStringSenzaErrore(vNome, 30, 30)
        Dim vCF As String = vFattura.LinkAnagrafica.CodiceFiscale
        ' Stored as received; FormattaCampo pads or cuts it to 16.
        getCampo("Codice_Fiscale").AsString = vCF
        Return True
    End Function

    ''' <summary>Il nome del beneficiario (le due parti della denominazione).</summary>
    Public Function getNominativoCreditore() As String
        ' Rejoins the two halves and trims the trailing padding, giving back at most the first 60
        ' characters of the name.
        Return (getCampo("Denominazione_1").AsString & getCampo("Denominazione_2").AsString).Trim
    End Function

End Class
