' Stand-in for the class CMessaggioRichiestaInvioFlussoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>A flow of PagoPA notices to issue for a condominium.</summary>
    Public Class CMessaggioRichiestaInvioFlussoPA
        Public submission_id As String
        Public codice_fiscale_condominio As String
        Public disposizioni As New List(Of CDisposizionePagoPA)
    End Class

End Namespace
