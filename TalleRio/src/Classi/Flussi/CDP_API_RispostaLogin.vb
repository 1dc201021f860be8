''' <summary>
''' La risposta (JSON) del portale Documenti Postali alla richiesta di accesso.
''' </summary>
Public Class CDP_API_RispostaLogin

    ''' <summary>
    ''' Plain backing fields with no validation: success, message and token hold exactly what is
    ''' assigned, so a token may be present or empty whatever the value of success.
    ''' </summary>
    Private msuccess As Boolean
    Private mmessage As String
    Private mtoken As String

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

    Public Property token As String
        Get
            Return mtoken
        End Get
        Set(value As String)
            mtoken = value
        End Set
    End Property

End Class
