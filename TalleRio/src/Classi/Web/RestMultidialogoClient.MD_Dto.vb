Imports Newtonsoft.Json

Partial Public Module RestMultidialogoClient

    ''' <summary>
    ''' I DTO delle API REST per le code di invio e per gli errori.
    ''' </summary>
    Public Class MD_Dto

        ''' <summary>Una coda di invio postale o email: {data: {type, attributes}}.</summary>
        Public Class MD_PostQueueDto
            Public data As New MD_PostQueueData
        End Class

        Public Class MD_PostQueueData
            Public type As String = "queues"
            Public attributes As New MD_PostQueueAttributes
        End Class

        ''' <summary>
        ''' I dati di una coda: canale, mittente, testi, opzioni postali, documenti e destinatari.
        ''' </summary>
        <JsonObject(ItemNullValueHandling:=NullValueHandling.Ignore)>
        Public Class MD_PostQueueAttributes
            Public channel As String
            Public memo As String
            Public notifyEmail As String
            Public sender As MD_Sender
            Public subject As String
            Public body As String
            Public vector As String
            Public deliveryType As String
            Public pageMode As String
            Public printColor As String
            Public watermarkId As String
            Public invoiceHolder As String
            Public documents As New List(Of MD_Document)
            Public recipients As New List(Of MD_Recipient)
        End Class

        <JsonObject(ItemNullValueHandling:=NullValueHandling.Ignore)>
        Public Class MD_Sender
            Public name As String
            Public line1 As String
            Public line2 As String
            Public email As String
        End Class

        ''' <summary>Un documento da spedire: nome del file e contenuto in base64.</summary>
        Public Class MD_Document
            Public fileName As String
            Public content As String
        End Class

        ''' <summary>
        ''' Un destinatario: l'etichetta (nominativo), indirizzo postale, email o cellulare, le
        ''' parole chiave del testo e i documenti personali (per nome del file).
        ''' </summary>
        <JsonObject(ItemNullValueHandling:=NullValueHandling.Ignore)>
        Public Class MD_Recipient
            Public label As String
            Public name As String
            Public address As String
            Public zip As String
            Public city As String
            Public province As String
            Public country As String
            Public email As String
            Public phone As String
            Public keywords As List(Of MD_Keyword)
            Public documents As List(Of String)
        End Class

        ''' <summary>Una coda SMS: come quella postale, con i dati propri degli SMS.</summary>
        Public Class MD_PostQueueDto_SMS
            Public data As New MD_PostQueueData_SMS
        End Class

        Public Class MD_PostQueueData_SMS
            Public type As String = "sms-queues"
            Public attributes As New MD_PostQueueAttributes_SMS
        End Class

        <JsonObject(ItemNullValueHandling:=NullValueHandling.Ignore)>
        Public Class MD_PostQueueAttributes_SMS
            Public memo As String
            Public text As String
            Public aliasId As String
            Public phoneNumberId As String
            Public smsType As String
            Public recipients As New List(Of MD_Recipient)
        End Class

        ''' <summary>Una parola chiave del testo: {key, value}.</summary>
        Public Class MD_Keyword
            Public key As String
            Public value As String

            Public Sub New()
            End Sub

            Public Sub New(pKey As String, pValue As String)
                key = pKey
                value = pValue
            End Sub
        End Class

        ''' <summary>
        ''' Una risposta di errore: status (codice HTTP come testo), detail e source con i
        ''' parametri errati e gli intenti (423 = invio creato solo in parte).
        ''' </summary>
        Public Class MD_ErrorResponse
            Public status As String
            Public title As String
            Public detail As String
            Public source As MD_ErrorSource

            ''' <summary>I parametri in errore, lista vuota se non ce ne sono.</summary>
            Public Function GetParameters() As List(Of MD_Parameter)
                If source Is Nothing OrElse source.parameters Is Nothing Then Return New List(Of MD_Parameter)
                Return source.parameters
            End Function
        End Class

        Public Class MD_ErrorSource
            Public parameters As List(Of MD_Parameter)
            Public intents As MD_Intent()
        End Class

        ''' <summary>Un parametro errato (percorso puntato) e i suoi messaggi.</summary>
        Public Class MD_Parameter
            Public parameter As String
            Public messages As New List(Of String)
        End Class

        Public Class MD_Intent
            Public code As String
            Public subject As MD_IntentSubject
        End Class

        Public Class MD_IntentSubject
            Public queueUuid As String
        End Class

        ''' <summary>La risposta alla creazione di una coda: {status, data: {uuid}}.</summary>
        Public Class MD_PostQueueResponse
            Public status As String
            Public data As MD_PostQueueResponseData
        End Class

        Public Class MD_PostQueueResponseData
            Public uuid As String
            Public id As String
        End Class

        ''' <summary>La risposta del login: {status, data: {token, refreshToken}}.</summary>
        Public Class MD_LoginResponse
            Public status As String
            Public data As MD_LoginResponseData
        End Class

        Public Class MD_LoginResponseData
            Public token As String
            Public refreshToken As String
            Public serviceToken As String
        End Class

    End Class

End Module
