' Stand-in for the class CMessaggioRegistraPostazione of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Asks the launcher to register this workstation on the licence; the answer has the same type.</summary>
    Public Class CMessaggioRegistraPostazione
        Inherits CMessaggioNamedPipesBase
        Public NomeMacchina As String
        Public CodiceMacchina As String
        Public DataAttivazione As String
        Public SistemaOperativo As String
        Public VersioneProgramma As String
        Public VersioneDB As String

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.RegistraPostazione)
        End Sub
    End Class

End Namespace
