''' <summary>
''' La risposta (JSON) del portale Documenti Postali alla richiesta della chiave delle API.
''' </summary>
Public Class CDP_API_RispostaApiKey

    Private msuccess As Boolean
    Private mmessage As String
    Private mapi_key As String

    Public Property success As Boolean
        Get
            Return msuccess
        End Get
        Set(value As Boolean)
            msuccess = value
        End Set
    End Property

    Public Property message As String
        Get
            Return mmessage
        End Get
        Set(value As String)
            mmessage = value
        End Set
    End Property

    Public Property api_key As String
        Get
            Return mapi_key
        End Get
        Set(value As String)
            mapi_key = value
        End Set
    End Property

End Class
