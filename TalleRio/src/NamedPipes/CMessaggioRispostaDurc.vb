' Stand-in for the class CMessaggioRispostaDurc of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The DURC answer.</summary>
    Public Class CMessaggioRispostaDurc
        Inherits CMessaggioNamedPipesBase
        Public RispostaDurc As ClassiDati.CRispostaDurcAPI

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.Durc)
        End Sub
    End Class

End Namespace
