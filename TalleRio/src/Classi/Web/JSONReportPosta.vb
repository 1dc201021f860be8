''' <summary>
''' Report di un invio postale: i dati comuni e i destinatari (dest).
''' </summary>
Public Class JSONReportPosta
    Inherits JSONReport_Common

    Public dest As JSONReportPosta_Dest()
End Class
