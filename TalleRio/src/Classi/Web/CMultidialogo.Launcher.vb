Imports MessaggiTrayGeco
Imports TMaxCommon

''' <summary>
''' The postal dispatch requests that go through the launcher (e.g. the PDF of the PagoPA slips).
''' </summary>
Partial Public Class CMultidialogo

    ''' <summary>
    ''' Sends the request for the PDF of the PagoPA slips to the launcher and returns its reply,
    ''' flow by flow; without a launcher the outcome is an error.
    ''' </summary>
    Public Shared Async Function Messaggio_Invia(pMessaggio As CMessaggioRichiestaDownloadPdfPagoPA, pModalita As OperationMode) As Task(Of CEsitoOperazione(Of CMessaggioRispostaDownloadPdfPagoPA))
        Return Await EsegueComando(Of CMessaggioRichiestaDownloadPdfPagoPA, CMessaggioRispostaDownloadPdfPagoPA)(pMessaggio)
    End Function

End Class
