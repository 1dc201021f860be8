' Stand-in for the class CMessaggioRispostaDownloadFatture of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The answer to a download of e-invoices.</summary>
    Public Class CMessaggioRispostaDownloadFatture
        Inherits CMessaggioNamedPipesBase
        Public NomeFileZip As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.DownloadFatture)
        End Sub
    End Class

End Namespace
