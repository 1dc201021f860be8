' Stand-in for the class CRispostaInfoDisposizionePagoPA of the launcher's message library (MessaggiTrayGeco), which is not available.
Imports TalleRio
Imports TMaxCommon
Namespace Global.MessaggiTrayGeco

    ''' <summary>State of one PagoPA notice.</summary>
    Public Class CRispostaInfoDisposizionePagoPA
        Public clientDebtPositionId As String
        Public stato As Integer
        Public data_pagamento As Date
        Public codice_riversamento As String
        Public data_riversamento As Date
        Public Esito As CEsitoOperazione
    End Class

End Namespace
