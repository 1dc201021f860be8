' Stand-in for the class CMessaggioRichiestaDurc of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks for the DURC of the given suppliers' fiscal codes.</summary>
    Public Class CMessaggioRichiestaDurc
        Inherits CMessaggioNamedPipesBase
        Public applicativo As String
        Public cod_fiscale As New List(Of String)

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.Durc)
        End Sub
    End Class

End Namespace
