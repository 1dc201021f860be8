' Stand-in for the base message class of the launcher's message library (MessaggiTrayGeco), which is not available.
' Every message travels over the named pipe as JSON (see DalriNixNamedPipes.CNamedPipesClient).
Namespace Global.MessaggiTrayGeco

    ''' <summary>
    ''' Base of every message exchanged with the launcher. Utente/Password/UsaAmbienteTest are filled by
    ''' Launcher_InizializzaMessaggio from the studio licence; Action tells the receiver what to do and Dati
    ''' carries a JSON payload for the actions that need one (e.g. ApriListaAnagraficaUI).
    ''' </summary>
    Public Class CMessaggioNamedPipesBase
        Public Utente As String
        Public Password As String
        Public UsaAmbienteTest As Boolean
        Public Action As TipoMessaggioEnum = TipoMessaggioEnum.Nessuno
        Public Dati As String

        Public Sub New()
        End Sub

        Public Sub New(pAction As TipoMessaggioEnum)
            Action = pAction
        End Sub
    End Class

End Namespace
