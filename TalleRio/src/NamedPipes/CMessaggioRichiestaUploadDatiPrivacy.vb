' Stand-in for the class CMessaggioRichiestaUploadDatiPrivacy of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Sends the privacy legend file.</summary>
    Public Class CMessaggioRichiestaUploadDatiPrivacy
        Inherits CMessaggioNamedPipesBase
        Public PercorsoFile As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.UploadDatiPrivacy)
        End Sub
    End Class

End Namespace
