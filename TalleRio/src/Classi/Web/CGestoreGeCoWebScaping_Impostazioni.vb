''' <summary>
''' Gli indirizzi dei portali usati dalla libreria di automazione (vuoti = portali reali), un set
''' di parametri del programma. Una nuova installazione usa i portali AdE e BancoPosta sostitutivi locali
''' (ServiziServer --portale-ade 18444 --portale-bancoposta 18445, come in avvia.sh); il parametro salvato li sostituisce.
''' </summary>
Public Class CGestoreGeCoWebScaping_Impostazioni
    Inherits CSetDiParametri

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Indirizzi dei portali"
        ElencoCampi.CreaEAggiungiCampo("URL_Portale_AdE", PerFieldType.ftString, 255, False, True, "http://127.0.0.1:18444", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("URL_Portale_BancoPosta", PerFieldType.ftString, 255, False, True, "http://127.0.0.1:18445", Nothing, "", Nothing, "")
    End Sub

    Public Overrides Function GetValoreChiave() As String
        Return "GeCoWebScraping"
    End Function

    Public Property URL_PortaleAdE As String
        Get
            Return getCampo("URL_Portale_AdE").AsString
        End Get
        Set(value As String)
            getCampo("URL_Portale_AdE").AsString = value
        End Set
    End Property

    Public Property URL_PortaleBancoPosta As String
        Get
            Return getCampo("URL_Portale_BancoPosta").AsString
        End Get
        Set(value As String)
            getCampo("URL_Portale_BancoPosta").AsString = value
        End Set
    End Property

    Public Overrides Sub Annulla(vSender As Object)
    End Sub

End Class
