''' <summary>
''' Un errore restituito dalle API report del servizio di postalizzazione: {msg, details}.
''' </summary>
Public Class JSON_Error
    Public msg As String
    Public details As String
End Class
