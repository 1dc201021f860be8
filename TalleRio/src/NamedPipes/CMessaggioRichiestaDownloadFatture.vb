' Stand-in for the class CMessaggioRichiestaDownloadFatture of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks for the given e-invoices, to be written as a ZIP at NomeFileZip.</summary>
    Public Class CMessaggioRichiestaDownloadFatture
        Inherits CMessaggioNamedPipesBase
        Public DecodificaP7m As Boolean
        Public NomeFileZip As String
        Public ListaIdFatture As List(Of String)

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.DownloadFatture)
        End Sub
    End Class

End Namespace
