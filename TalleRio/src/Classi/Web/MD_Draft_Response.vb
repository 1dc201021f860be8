''' <summary>
''' La bozza di un invio letta dal servizio: data.attributes.generatedQueueUuid è il codice
''' dell'invio generato quando la bozza viene spedita.
''' </summary>
Public Class MD_Draft_Response
    Public status As String
    Public data As MD_Draft_Data

    Public Class MD_Draft_Data
        Public id As String
        Public attributes As MD_Draft_Attributes
    End Class

    Public Class MD_Draft_Attributes
        Public generatedQueueUuid As String
        Public memo As String
    End Class
End Class
