' Stand-in for the class CMessaggioDatiLicenza of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The launcher's answer with the licence holder's data.</summary>
    Public Class CMessaggioDatiLicenza
        Inherits CMessaggioNamedPipesBase
        Public CodiceLicenza As String
        Public PasswordLicenza As String
        Public RagioneSociale As String
        Public Cognome As String
        Public Nome As String
        Public PartitaIva As String
        Public CodiceFiscale As String
        Public Presso As String
        Public Indirizzo As String
        Public NumeroCivico As String
        Public Cap As String
        Public Comune As String
        Public Provincia As String
        Public CodiceNazione As String
        Public Telefono As String
        Public Cellulare As String
        Public Email As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.DatiLicenza)
        End Sub
    End Class

End Namespace
