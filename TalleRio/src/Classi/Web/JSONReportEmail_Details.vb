''' <summary>
''' Un destinatario di un invio email con il suo stato.
''' </summary>
Public Class JSONReportEmail_Details
    Public label As String
    Public email As String
    Public status As String
    Public sent As String
    Public delivered As String
    Public opened As String
End Class
