' Defines private panel identifiers for this form, one being an alias.
Partial Public Class frmMultidialogo_Flusso
	Inherits System.Windows.Forms.Form

#Region "Variabili locali"

	Private Enum ePannello
		FlussoPosta
		FlussoEmail
		FlussoSMS
		FlussoBPP
		''' <summary>
		''' Equals FlussoPosta (zero), so the two compare as the same panel.
		''' </summary>
		Multidialogo = FlussoPosta
	End Enum

#End Region


End Class
