' Stand-in for the class CStatoFlussoPagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>Identifies a PagoPA flow whose state is asked.</summary>
    Public Class CStatoFlussoPagoPA
        Public submission_id As String
    End Class

End Namespace
