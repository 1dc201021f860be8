' Extends the PagoPA disposition PDF download message with its disposition record.
Imports MessaggiTrayGeco

Public Class CAPI_PagoPA_DownloadPDF
	Inherits CDownloadDisposizionePagoPA
	
    Protected Friend Disposizione As CFlussoTelematicoPagoPA_Disposizione
End Class
