''' <summary>
''' Errore nei dati di un flusso (per esempio un conto senza coordinate): il messaggio si mostra all'utente.
''' </summary>
Public Class CMsFlussoException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(pMessaggio As String)
        MyBase.New(pMessaggio)
    End Sub

    Public Sub New(pMessaggio As String, pInterna As Exception)
        MyBase.New(pMessaggio, pInterna)
    End Sub

End Class
