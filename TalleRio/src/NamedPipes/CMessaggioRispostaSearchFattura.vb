' Stand-in for the class CMessaggioRispostaSearchFattura of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The state of the e-invoices, as pipe-separated text.</summary>
    Public Class CMessaggioRispostaSearchFattura
        Inherits CMessaggioNamedPipesBase
        Public DatiSearch As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.SearchFattura)
        End Sub
    End Class

End Namespace
