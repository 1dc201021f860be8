''' <summary>
''' PagoPA disposition PDF request message that also keeps its source flow.
''' </summary>
Public Class CAPI_PagoPA_RichiestaDownloadPDF
	Inherits MessaggiTrayGeco.CDisposizioniPdfPagoPA
	
	Protected Friend Flusso As CFlussoTelematicoPagoPA
End Class
