''' <summary>
''' Un invio del servizio con i report di dettaglio per canale (posta, email, SMS) e del
''' multinvio, come arrivano dalle API report.
''' </summary>
Public Class CPostalizzazione_FlussiWeb_DettaglioMD
    Inherits CPostalizzazione_FlussiWeb_Dettaglio

    Public Property ReportPosta As JSONReportPosta
    Public Property ReportEmail As JSONReportEmail
    Public Property ReportSMS As JSONReportSMS
    Public Property ReportMultisend As JSONReportMultisend

End Class
