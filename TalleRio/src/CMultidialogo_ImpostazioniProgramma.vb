' Holds the program settings as a parameter set: two supplier links to CAnagrafica and two Boolean
' switches, each exposed through a typed property over a named field. The set's key is taken from
' the application name rather than from any field. When its form closes, the MsgBoxResult stored
' in the form's Tag decides whether the base closing logic runs or the close is handled by the
' empty Annulla.
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Xml.Serialization


Imports vb = Microsoft.VisualBasic


''' <summary>
''' Impostazioni di MultiDialogo
''' </summary>
Public Class CMultidialogo_ImpostazioniProgramma
	Inherits CSetDiParametri

	''' <summary>
	''' The field names are the keys that the properties below pass to getCampo. Both supplier
	''' fields are linkers to CAnagrafica and are read back through CPerLinkField casts.
	''' </summary>
	Public Sub New()

		ElencoCampi.CreaEAggiungiCampo("Comunicazioni_Automatiche_Solo_Recapiti_Validi", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Multidialogo", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True, False, 0, "", Nothing)
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Documenti_Postali", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True, False, 0, "", Nothing)
		ElencoCampi.CreaEAggiungiCampo("Abilita_Servizio_Email_Completo", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")

	End Sub

	Public Property LinkFornitoreDocumentiPostali As CAnagrafica

		Get
			Return CType(CType(getCampo("Id_Fornitore_Documenti_Postali"), CPerLinkField).LinkedElement, CAnagrafica)
		End Get
		Set(value As CAnagrafica)
			CType(getCampo("Id_Fornitore_Documenti_Postali"), CPerLinkField).LinkedElement = value
		End Set

	End Property

	Public Property LinkFornitoreMultidialogo As CAnagrafica

		Get
			Return CType(CType(getCampo("Id_Fornitore_Multidialogo"), CPerLinkField).LinkedElement, CAnagrafica)
		End Get
		Set(value As CAnagrafica)
			CType(getCampo("Id_Fornitore_Multidialogo"), CPerLinkField).LinkedElement = value
		End Set

	End Property

	Public Property ComunicazioniAutomatiche_SoloRecapitiValidi As Boolean
		Get
			' The getter reads through GetControlValueBooleanoValido(True), while the setter
			' writes AsBoolean directly, so the read and write paths are not symmetrical.
			Return getCampo("Comunicazioni_Automatiche_Solo_Recapiti_Validi").GetControlValueBooleanoValido(True)
		End Get
		Set(value As Boolean)
			getCampo("Comunicazioni_Automatiche_Solo_Recapiti_Validi").AsBoolean = value
		End Set
	End Property

	Public Property AbilitaServizioEmailCompleto As Boolean
		Get
			Return getCampo("Abilita_Servizio_Email_Completo").GetControlValueBooleanoValido(True)
		End Get
		Set(value As Boolean)
			getCampo("Abilita_Servizio_Email_Completo").AsBoolean = value
		End Set
	End Property

	''' <summary>
	''' Ottiene la chiave associata
	''' </summary>
	Public Overrides Function GetValoreChiave() As String

		' The key depends only on the installed application's name and not on any field value of
		' this set.
		Return FunzioniEStampeBralaTix.MainInstaller.Applicazione_GetNome

	End Function

	''' <summary>
	''' Overridden as a no-op, so the cancel branch of DoChiudiMaschera changes nothing here.
	''' </summary>
	Public Overrides Sub Annulla(vSender As Object)

		'Non fare nulla

	End Sub

	''' <summary>
	''' Intercetta il tentativo di chiusura della videata
	''' </summary>
	Public Overrides Sub DoChiudiMaschera(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
		Dim vMaschera As Form
		Dim vRes As MsgBoxResult

		vMaschera = CType(sender, Form)
		' A form with no Tag is treated as Ignore, which sends it down the same path as Cancel.
		If Assigned(vMaschera.Tag) Then
			vRes = CType(vMaschera.Tag, MsgBoxResult)
		Else
			vRes = MsgBoxResult.Ignore
		End If

		' Only a result other than Ignore or Cancel, such as OK, reaches the base closing logic.
		If vRes = MsgBoxResult.Ignore Or vRes = MsgBoxResult.Cancel Then

			Annulla(sender)

		Else
			MyBase.DoChiudiMaschera(sender, e)
		End If

	End Sub

End Class
