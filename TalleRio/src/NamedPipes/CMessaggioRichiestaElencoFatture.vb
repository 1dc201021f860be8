' Stand-in for the class CMessaggioRichiestaElencoFatture of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks for the list of e-invoices in a date range.</summary>
    Public Class CMessaggioRichiestaElencoFatture
        Inherits CMessaggioNamedPipesBase
        Public data_inizio As Date
        Public data_fine As Date
        Public committenti As List(Of String)
        Public prestatori As List(Of String)

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.ElencoFatture)
        End Sub
    End Class

End Namespace
