' Stand-in for the class CDisposizionePagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco

    ''' <summary>One PagoPA payment notice to issue.</summary>
    Public Class CDisposizionePagoPA
        Public clientDebtPositionId As String
        Public codice_fiscale_debitore As String
        Public nominativo_debitore As String
        Public importo As Decimal
        Public data_scadenza As Date
        Public causale As String
    End Class

End Namespace
