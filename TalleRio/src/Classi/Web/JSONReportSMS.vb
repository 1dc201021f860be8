''' <summary>
''' Report di un invio SMS: i dati comuni e i destinatari.
''' </summary>
Public Class JSONReportSMS
    Inherits JSONReport_Common

    Public dest As JSONReportSMS_Dest()
End Class
