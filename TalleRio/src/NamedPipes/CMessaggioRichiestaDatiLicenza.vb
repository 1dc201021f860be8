' Stand-in for the class CMessaggioRichiestaDatiLicenza of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks the launcher for the licence data it holds.</summary>
    Public Class CMessaggioRichiestaDatiLicenza
        Inherits CMessaggioNamedPipesBase
        Public Sub New()
            MyBase.New(TipoMessaggioEnum.RichiestaDatiLicenza)
        End Sub
    End Class

End Namespace
