''' <summary>
''' Risposta "report" di un invio SMS, con i destinatari.
''' </summary>
Public Class JSONReport_RispostaSMS
    Inherits JSONReport_RispostaBase

    Public report As JSONReportSMS
End Class
