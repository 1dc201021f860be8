' Stand-in for the class CDownloadDisposizionePagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>One notice whose PDF is wanted.</summary>
    Public Class CDownloadDisposizionePagoPA
        Public nome_file_pdf As String
        Public clientDebtPositionId As String
    End Class

End Namespace
