' Stand-in for the class CMessaggioRispostaAnnullaPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Outcome of a cancellation, flow by flow.</summary>
    Public Class CMessaggioRispostaAnnullaPagoPA
        Inherits CMessaggioNamedPipesBase
        Public flussi As New List(Of CRispostaAnnullaFlussoPagoPA)

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.AnnullaPagoPA)
        End Sub
    End Class

End Namespace
