''' <summary>
''' Un errore di consegna di un invio email.
''' </summary>
Public Class JSONReportEmail_Errori
    Public label As String
    Public email As String
    Public error_code As String
    Public error_message As String
End Class
