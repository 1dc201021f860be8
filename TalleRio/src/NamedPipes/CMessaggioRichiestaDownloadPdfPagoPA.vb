' Stand-in for the class CMessaggioRichiestaDownloadPdfPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks the PDFs of notices, grouped by flow.</summary>
    Public Class CMessaggioRichiestaDownloadPdfPagoPA
        Inherits CMessaggioNamedPipesBase
        Public flussi As New List(Of CDisposizioniPdfPagoPA)

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.DownloadPdfPagoPA)
        End Sub
    End Class

End Namespace
