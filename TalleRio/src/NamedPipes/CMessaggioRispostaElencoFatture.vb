' Stand-in for the class CMessaggioRispostaElencoFatture of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The e-invoice list, as the services' pipe-separated text.</summary>
    Public Class CMessaggioRispostaElencoFatture
        Inherits CMessaggioNamedPipesBase
        Public DatiFatture As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.ElencoFatture)
        End Sub
    End Class

End Namespace
