''' <summary>
''' Report di un multinvio: i dati complessivi e le code che lo compongono (queue_details).
''' </summary>
Public Class JSONReportMultisend
    Public multisendcode As String
    Public multisenduuid As String
    Public memo As String
    Public creation As String
    Public status As String
    Public is_price_confirmed As Object
    Public indirect_payment As Object
    Public invoice_number As String
    Public invoice_data As String
    Public invoice_link As String
    Public global_price As Decimal
    Public queue_details As JSONReportMultisend_QueueDetail()
End Class
