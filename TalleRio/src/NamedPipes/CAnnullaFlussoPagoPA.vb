' Stand-in for the class CAnnullaFlussoPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>The notices of one flow to cancel.</summary>
    Public Class CAnnullaFlussoPagoPA
        Public submission_id As String
        Public codice_fiscale_condominio As String
        Public lista_clientDebtPositionId As New List(Of String)
    End Class

End Namespace
