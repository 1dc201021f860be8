''' <summary>
''' Una parola chiave (campo unione) di un testo email o SMS, nei due formati dei servizi
''' (name/value e nome/valore).
''' </summary>
Public Class JSON_Keyword
    Public name As String
    Public value As String
    Public nome As String
    Public valore As String
End Class
