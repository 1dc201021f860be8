''' <summary>
''' Un numero mittente degli SMS dell'utente: uuid e attributes.number.
''' </summary>
Public Class MD_PhoneNumber
    Public uuid As String
    Public attributes As MD_PhoneNumberAttributes

    Public Class MD_PhoneNumberAttributes
        Public number As String
        Public label As String
    End Class
End Class
