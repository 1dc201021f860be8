' Stand-in for the class CMessaggioRichiestaSaveFattura of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Sends an e-invoice XML file.</summary>
    Public Class CMessaggioRichiestaSaveFattura
        Inherits CMessaggioNamedPipesBase
        Public check_schema As Boolean
        Public cod_sinc As String
        Public istest As Boolean
        Public PercorsoXmlFattura As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.SaveFattura)
        End Sub
    End Class

End Namespace
