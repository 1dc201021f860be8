''' <summary>
''' Una coda di un multinvio: il suo sendcode e il tipo (queue_type_code "P", "M", "S"...).
''' </summary>
Public Class JSONReportMultisend_QueueDetail
    Public sendcode As String
    Public type As String
    Public queue_type_code As String
End Class
