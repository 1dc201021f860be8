' Stand-in for the class CMessaggioRispostaDownloadPdfPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Outcome of the PDF download, flow by flow.</summary>
    Public Class CMessaggioRispostaDownloadPdfPagoPA
        Inherits CMessaggioNamedPipesBase
        Public flussi As New List(Of CRispostaDownloadFlussoPagoPA)

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.DownloadPdfPagoPA)
        End Sub
    End Class

End Namespace
