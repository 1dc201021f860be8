''' <summary>
''' Report di un invio email: i dati comuni, i dettagli per destinatario e gli errori.
''' </summary>
Public Class JSONReportEmail
    Inherits JSONReport_Common

    Public details As JSONReportEmail_Details()
    Public error_details As JSONReportEmail_Errori()
End Class
