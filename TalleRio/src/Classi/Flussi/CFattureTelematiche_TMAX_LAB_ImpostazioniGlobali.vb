''' <summary>
''' Le impostazioni del servizio TMAX (ambiente di prova): l'indirizzo del servizio delle fatture.
''' </summary>
Public Class CFattureTelematiche_TMAX_LAB_ImpostazioniGlobali
    Inherits CFlussi_Impostazioni

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni TMAX (prova)"
        DescrizioneTabella = "Impostazioni TMAX (prova)"
        ElencoCampi.CreaEAggiungiCampo("URL_IAF", PerFieldType.ftString, 250, False, True, "http://127.0.0.1")
        CaricaImpostazioni()
    End Sub

    Public Property URL_IAF As String
        Get
            Return getCampo("URL_IAF").AsString
        End Get
        Set(value As String)
            getCampo("URL_IAF").AsString = value
        End Set
    End Property

End Class
