' Stand-in for the class CRispostaAnnullaDisposizionePagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Imports TalleRio
Imports TMaxCommon
Namespace Global.MessaggiTrayGeco

    ''' <summary>Outcome of the cancellation of one notice.</summary>
    Public Class CRispostaAnnullaDisposizionePagoPA
        Public clientDebtPositionId As String
        Public Esito As CEsitoOperazione
    End Class

End Namespace
