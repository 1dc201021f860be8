''' <summary>
''' Risposta "report" di un invio postale, con i destinatari.
''' </summary>
Public Class JSONReport_RispostaPosta
    Inherits JSONReport_RispostaBase

    Public report As JSONReportPosta
End Class
