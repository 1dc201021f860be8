''' <summary>
''' Risposta "report" di un invio email, con i dettagli ed errori per destinatario.
''' </summary>
Public Class JSONReport_RispostaEmail
    Inherits JSONReport_RispostaBase

    Public report As JSONReportEmail
End Class
