''' <summary>
''' PagoPA send-flow request message that adds nothing to its base class.
''' </summary>
Public Class CAPI_PagoPA_RichiestaInvioFlusso
	Inherits MessaggiTrayGeco.CMessaggioRichiestaInvioFlussoPA
End Class
