' Stand-in for the class CMessaggioRispostaUploadDatiPrivacy of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The services' answer to the privacy upload.</summary>
    Public Class CMessaggioRispostaUploadDatiPrivacy
        Inherits CMessaggioNamedPipesBase
        Public RispostaUploadDatiPrivacy As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.UploadDatiPrivacy)
        End Sub
    End Class

End Namespace
