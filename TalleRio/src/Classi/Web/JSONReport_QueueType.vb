''' <summary>
''' Il tipo di coda di un invio: code "P"/"PA" posta, "M" email, "S"/"SP" SMS.
''' </summary>
Public Class JSONReport_QueueType
    Public code As String
    Public description As String
End Class
