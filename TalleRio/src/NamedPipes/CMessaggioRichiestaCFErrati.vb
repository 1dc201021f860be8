' Stand-in for the class CMessaggioRichiestaCFErrati of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks for the list of wrong fiscal codes.</summary>
    Public Class CMessaggioRichiestaCFErrati
        Inherits CMessaggioNamedPipesBase
        Public Sub New()
            MyBase.New(TipoMessaggioEnum.ScaricaCFErrati)
        End Sub
    End Class

End Namespace
