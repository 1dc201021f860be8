' Stand-in for the class CMessaggioAggiornaNumeratoreDemo of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Counts one more start of the demo; the launcher answers with the new Numero.</summary>
    Public Class CMessaggioAggiornaNumeratoreDemo
        Inherits CMessaggioNamedPipesBase
        Public Numero As Integer

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.AggiornaNumeratoreDemo)
        End Sub
    End Class

End Namespace
