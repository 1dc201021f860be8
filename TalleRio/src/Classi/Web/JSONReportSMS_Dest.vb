''' <summary>
''' Un destinatario di un invio SMS con il suo stato.
''' </summary>
Public Class JSONReportSMS_Dest
    Public label As String
    Public number As String
    Public status As String
End Class
