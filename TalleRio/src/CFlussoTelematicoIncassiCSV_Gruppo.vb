''' <summary>
''' Group of a CSV collections flow. The constructor retargets the inherited Id_Flusso link to the
''' CSV flow class, and DoLoadDetails makes the Disposizioni detail load CSV disposition objects
''' automatically, so the casts in LinkFlusso and in the dispositions match the linked types.
''' </summary>
Public Class CFlussoTelematicoIncassiCSV_Gruppo
	Inherits CFlussoTelematico_Gruppo

	Public Sub New()
		MyBase.New()
		Dim Lnk As CPerLinkField = ElencoCampi.getCampo("Id_Flusso")
		Lnk.ClasseElemento = GetType(CFlussoTelematicoIncassiCSV)
	End Sub

	Public Overrides Sub DoLoadDetails(ByVal vSender As Object)  ' Overridable per Elaborazione Personalizzata
		Dim vDets As CPerDetails
		MyBase.DoLoadDetails(vSender)
		
		' Runs after the base load so that the Disposizioni detail is already in the sender; if no
		' detail has that name, vDets is Nothing and the next line fails.
		vDets = CType(vSender, CPerCollDetails).TrovaDalNome("Disposizioni")
		
		vDets.ClasseElementi = GetType(CFlussoTelematicoIncassoCSV_Disposizione)
		vDets.AutoCaricamento = True
		
	End Sub
	
	
	Public Property LinkFlusso As CFlussoTelematicoIncassiCSV
		Get
			Dim Lf As CPerLinkField = getCampo("Id_Flusso")
			Return CType(Lf.LinkedElement, CFlussoTelematicoIncassiCSV)
		End Get
		Set(ByVal value As CFlussoTelematicoIncassiCSV)
			Dim Lf As CPerLinkField = getCampo("Id_Flusso")
			Lf.LinkedElement = value
		End Set
	End Property
	


End Class
