''' <summary>
''' Un destinatario di un invio postale con il suo stato di consegna.
''' </summary>
Public Class JSONReportPosta_Dest
    Public label As String
    Public name As String
    Public address As String
    Public zip As String
    Public city As String
    Public province As String
    Public country As String
    Public status As String
    Public tracking_code As String
    Public price As Decimal
End Class
