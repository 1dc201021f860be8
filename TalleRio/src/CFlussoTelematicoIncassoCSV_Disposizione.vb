''' <summary>
''' One disposition of a CSV collections flow, backed by a raw split row held in Riga. Each amount,
''' date, description and reference getter reads its column from Riga through the parent flow,
''' reached via LinkGruppo.LinkFlusso. That flow supplies both the column index and the typed
''' parsing through LeggiCampoDisposizione_CSV. The bulletin code and the descriptions are built
''' from those getters, and GetTipoCausale always reports the disposition as paid. Riga and a linked
''' group with its flow must be set before any column getter is called.
''' </summary>
Public Class CFlussoTelematicoIncassoCSV_Disposizione
	Inherits CFlussoTelematico_Disposizione
	Private mRiga() As String

	Public Sub New()
		MyBase.New()
		Dim Lnk As CPerLinkField = ElencoCampi.getCampo("Id_Gruppo")
		Lnk.ClasseElemento = GetType(CFlussoTelematicoIncassiCSV_Gruppo)
	End Sub
	
	Public Property Riga As String()
		Get
			Return mRiga
		End Get
		Set(ByVal value As String())
			mRiga = value
		End Set
	End Property
	
	Public Overrides Function GetTipoCausale() As eTipoCausaleDisposizione
		Return eTipoCausaleDisposizione.Pagata
	End Function

	Public Overrides Function GetCodiceBollettinoPerIncasso() As String
		' Composite key joining company name, operation date and amount with hyphens; the date and
		' the decimal are turned into text by default string conversion.
		Return GetRagioneSociale & "-" & GetDataOperazione() & "-" & GetImporto()
	End Function

	Public Overrides Function GetDescrizioneAggiuntiva() As String
		Return GetRagioneSociale()
	End Function
	
	Public Overrides Function GetImporto() As Decimal
		Return CDec(LinkGruppo.LinkFlusso.LeggiCampoDisposizione_CSV(Riga, LinkGruppo.LinkFlusso.GetIndiceCampoImporto, eTipoCampoCSV.ImportoConVirgolaDecimale))
	End Function
	
	Public Overrides Function GetDataValuta(Optional ByVal pUsaCriteriDaOpzioni As Boolean = True) As DateTime
		' The payment-date column gives the value date; when pUsaCriteriDaOpzioni is True, the
		' global manager chooses between it and the operation date, otherwise the raw column date
		' is returned.
		Dim Risposta As Date = CDate(LinkGruppo.LinkFlusso.LeggiCampoDisposizione_CSV(Riga, LinkGruppo.LinkFlusso.GetIndiceCampoDataPagamento, eTipoCampoCSV.Data))
		If pUsaCriteriDaOpzioni Then
			Risposta = MainGestoreFlussiTelematici.ScegliDataValuta(Me.GetDataOperazione, Risposta)
		End If
		Return Risposta
	End Function

	
	Public Overrides Function GetDataOperazione() As Date
		Return CDate(LinkGruppo.LinkFlusso.LeggiCampoDisposizione_CSV(Riga, LinkGruppo.LinkFlusso.GetIndiceCampoDataRegistrazione, eTipoCampoCSV.Data))
	End Function
	
	Public Overrides Function GetDescrizione() As String
		Return CStr(LinkGruppo.LinkFlusso.LeggiCampoDisposizione_CSV(Riga, LinkGruppo.LinkFlusso.GetIndiceCampoDescrizione, eTipoCampoCSV.Stringa))
	End Function
	
	Public Function GetriferimentoPagamento() As String
		Return CStr(LinkGruppo.LinkFlusso.LeggiCampoDisposizione_CSV(Riga, LinkGruppo.LinkFlusso.GetIndiceCampoNumRifPagamento, eTipoCampoCSV.Stringa))
	End Function

	''' <summary>
	''' Shadows the base link so callers get the CSV group type, matching the class the constructor
	''' assigns to Id_Gruppo.
	''' </summary>
	Public Shadows Property LinkGruppo As CFlussoTelematicoIncassiCSV_Gruppo
		Get
			Dim Lf As CPerLinkField = getCampo("Id_Gruppo")
			Return CType(Lf.LinkedElement, CFlussoTelematicoIncassiCSV_Gruppo)
		End Get
		Set(ByVal value As CFlussoTelematicoIncassiCSV_Gruppo)
			Dim Lf As CPerLinkField = getCampo("Id_Gruppo")
			Lf.LinkedElement = value
		End Set
	End Property
	
	Public Overrides Function GetDescrizioneCompleta() As String
		Return Testo
	End Function
	
	Public Overrides Function CreaDescrizioneLunga(Optional ByVal vFromEditor As Boolean = False) As String
		Return GetDescrizioneCompleta()
	End Function


End Class
