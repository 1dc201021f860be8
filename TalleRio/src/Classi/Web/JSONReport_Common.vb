''' <summary>
''' I dati di un singolo invio come li restituisce l'API report. errors è il numero di
''' destinatari in errore; is_price_confirmed e indirect_payment arrivano come 0/1 o booleani.
''' </summary>
Public Class JSONReport_Common
    Public sendcode As String
    Public multisendcode As String
    Public multisenduuid As String
    Public memo As String
    Public creation As String
    Public delivery As String
    Public queue_type As JSONReport_QueueType
    Public status As String
    Public errors As Object
    Public is_price_confirmed As Object
    Public indirect_payment As Object
    Public invoice_number As String
    Public invoice_data As String
    Public invoice_link As String
    Public total_price As Decimal
End Class
