' Stand-in for the class CMessaggioRichiestaSearchFattura of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks the state of the e-invoices described by the XML file PercorsoXmlRicerca.</summary>
    Public Class CMessaggioRichiestaSearchFattura
        Inherits CMessaggioNamedPipesBase
        Public PercorsoXmlRicerca As String
        Public cod_sinc As Integer

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.SearchFattura)
        End Sub
    End Class

End Namespace
