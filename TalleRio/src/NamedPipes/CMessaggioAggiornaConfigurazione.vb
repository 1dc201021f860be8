' Stand-in for the class CMessaggioAggiornaConfigurazione of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Tells the launcher which archive the program uses, or that the start-up changes are complete; the launcher answers with the same type.</summary>
    Public Class CMessaggioAggiornaConfigurazione
        Inherits CMessaggioNamedPipesBase
        Public NomeArchivio As String
        Public ServerArchivio As String
        Public PortaArchivio As String
        Public ModificheApplicazioneCompletate As Boolean

        Public Sub New()
            MyBase.New(TipoMessaggioEnum.AggiornaConfigurazione)
        End Sub
    End Class

End Namespace
