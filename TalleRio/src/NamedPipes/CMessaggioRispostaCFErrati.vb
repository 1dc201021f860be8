' Stand-in for the class CMessaggioRispostaCFErrati of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The wrong fiscal codes, one a line.</summary>
    Public Class CMessaggioRispostaCFErrati
        Inherits CMessaggioNamedPipesBase
        Public DatiCfErrati As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.ScaricaCFErrati)
        End Sub
    End Class

End Namespace
