' Stand-in for the class CMessaggioRichiestaBackup of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks the launcher for a backup of the archive; the answer has the same type.</summary>
    Public Class CMessaggioRichiestaBackup
        Inherits CMessaggioNamedPipesBase
        Public PercorsoBackup As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.RichiestaBackup)
        End Sub
    End Class

End Namespace
