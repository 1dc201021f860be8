''' <summary>
''' L'elenco dei numeri mittente degli SMS: {status, data: [...]}.
''' </summary>
Public Class MD_PhoneNumbers
    Public status As String
    Public data As List(Of MD_PhoneNumber)
End Class
