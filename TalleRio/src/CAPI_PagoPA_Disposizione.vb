' Extends the PagoPA disposition message with a reference to its disposition record.
Imports MessaggiTrayGeco

Public Class CAPI_PagoPA_Disposizione
	Inherits CDisposizionePagoPA
	
	Protected Friend Disposizione As CFlussoTelematicoPagoPA_Disposizione
End Class
