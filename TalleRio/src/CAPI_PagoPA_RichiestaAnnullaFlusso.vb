''' <summary>
''' Cancel-flow PagoPA message that also keeps the flow it refers to.
''' </summary>
Public Class CAPI_PagoPA_RichiestaAnnullaFlusso
	Inherits MessaggiTrayGeco.CAnnullaFlussoPagoPA
	
	Protected Friend Flusso As CFlussoTelematicoPagoPA
End Class
