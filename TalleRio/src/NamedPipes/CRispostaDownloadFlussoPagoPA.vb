' Stand-in for the class CRispostaDownloadFlussoPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Imports TalleRio
Imports TMaxCommon
Namespace Global.MessaggiTrayGeco

    ''' <summary>Outcome of the PDFs of one flow.</summary>
    Public Class CRispostaDownloadFlussoPagoPA
        Public submission_id As String
        Public Esito As CEsitoOperazione
        Public disposizioni As New List(Of CRispostaDownloadDisposizionePagoPA)
    End Class

End Namespace
