''' <summary>
''' PagoPA flow status request holding its flow; ToString needs Flusso set, printing its Id and
''' submission_id.
''' </summary>
Public Class CAPI_PagoPA_RichiestaStatoFlusso
	Inherits MessaggiTrayGeco.CStatoFlussoPagoPA

	Protected Friend Flusso As CFlussoTelematico

	Public Overrides Function ToString() As String
		Return "IdFlusso = " & Me.Flusso.Id & " - SubmissionID = " & Me.submission_id
	End Function

End Class
