' Stand-in for the class CMessaggioRispostaStatoPagoPAUpdate of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The notices whose state changed.</summary>
    Public Class CMessaggioRispostaStatoPagoPAUpdate
        Inherits CMessaggioNamedPipesBase
        Public stati_aggiornati As New List(Of CRispostaInfoDisposizionePagoPA)

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.StatoPagoPA)
        End Sub
    End Class

End Namespace
