' Stand-in for the class CRispostaDownloadDisposizionePagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Imports TalleRio
Imports TMaxCommon
Namespace Global.MessaggiTrayGeco

    ''' <summary>Outcome of the PDF of one notice; the PDF is at path_pdf.</summary>
    Public Class CRispostaDownloadDisposizionePagoPA
        Public clientDebtPositionId As String
        Public path_pdf As String
        Public esito As CEsitoOperazione
    End Class

End Namespace
