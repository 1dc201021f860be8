' Stand-in for the class CMessaggioRispostaSaveFattura of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The answer to an e-invoice sending.</summary>
    Public Class CMessaggioRispostaSaveFattura
        Inherits CMessaggioNamedPipesBase
        Public DatiRisposta As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.SaveFattura)
        End Sub
    End Class

End Namespace
