''' <summary>
''' Un alias mittente degli SMS dell'utente: id e attributes.displayName.
''' </summary>
Public Class MD_UserResponseSMSData
    Public id As String
    Public attributes As MD_UserResponseSMSAttributes

    Public Class MD_UserResponseSMSAttributes
        Public displayName As String
        Public statusCode As String
    End Class
End Class
