' Stand-in for the class CDisposizioniPdfPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The notices of one flow whose PDFs are wanted, written in nome_cartella_pdf.</summary>
    Public Class CDisposizioniPdfPagoPA
        Public submission_id As String
        Public codice_fiscale_condominio As String
        Public nome_cartella_pdf As String
        Public disposizioni As New List(Of CDownloadDisposizionePagoPA)
    End Class

End Namespace
