' Stand-in for the class CMessaggioRichiestaStatoPagoPAUpdate of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks the notices whose state changed since data_ultima_richiesta.</summary>
    Public Class CMessaggioRichiestaStatoPagoPAUpdate
        Inherits CMessaggioNamedPipesBase
        Public data_ultima_richiesta As Date

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.StatoPagoPA)
        End Sub
    End Class

End Namespace
