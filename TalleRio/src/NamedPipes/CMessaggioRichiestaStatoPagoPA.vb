' Stand-in for the class CMessaggioRichiestaStatoPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks the state of the notices of the given flows.</summary>
    Public Class CMessaggioRichiestaStatoPagoPA
        Inherits CMessaggioNamedPipesBase
        Public flussi As New List(Of CStatoFlussoPagoPA)

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.StatoPagoPA)
        End Sub
    End Class

End Namespace
