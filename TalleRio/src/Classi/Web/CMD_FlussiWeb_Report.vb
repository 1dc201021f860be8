''' <summary>
''' Un invio letto dalle API report per l'elenco dei flussi web, con l'uuid del multinvio e il
''' flusso locale che lo ha generato.
''' </summary>
Public Class CMD_FlussiWeb_Report
    Inherits CPostalizzazione_FlussiWeb_DettaglioMD

    Private mFlusso As CMultidialogo_Flusso
    Private mFlussoCercato As Boolean = False

    Public Property MultiSendUuId As String

    ''' <summary>Il flusso locale (cercato una volta sola), Nothing se non c'è.</summary>
    Public ReadOnly Property Flusso As CMultidialogo_Flusso
        Get
            If Not mFlussoCercato Then
                mFlusso = GetFlusso()
                If mFlusso Is Nothing AndAlso MultiSendUuId <> "" Then mFlusso = MainPostalizzazione.GetFlusso(MultiSendUuId)
                mFlussoCercato = True
            End If
            Return mFlusso
        End Get
    End Property

End Class
