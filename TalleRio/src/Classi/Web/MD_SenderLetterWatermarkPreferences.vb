''' <summary>
''' Un logo da stampare sulle buste dell'utente: id e label.
''' </summary>
Public Class MD_SenderLetterWatermarkPreferences
    Public id As String
    Public label As String
End Class
