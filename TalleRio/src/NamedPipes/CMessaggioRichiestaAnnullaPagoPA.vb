' Stand-in for the class CMessaggioRichiestaAnnullaPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks the cancellation of notices, grouped by flow.</summary>
    Public Class CMessaggioRichiestaAnnullaPagoPA
        Inherits CMessaggioNamedPipesBase
        Public flussi As New List(Of CAnnullaFlussoPagoPA)

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.AnnullaPagoPA)
        End Sub
    End Class

End Namespace
