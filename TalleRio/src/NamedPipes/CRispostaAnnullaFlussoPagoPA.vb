' Stand-in for the class CRispostaAnnullaFlussoPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Imports TalleRio
Imports TMaxCommon
Namespace Global.MessaggiTrayGeco

    ''' <summary>Outcome of the cancellation of one flow.</summary>
    Public Class CRispostaAnnullaFlussoPagoPA
        Public submission_id As String
        Public Esito As CEsitoOperazione
        Public disposizioni As New List(Of CRispostaAnnullaDisposizionePagoPA)
    End Class

End Namespace
