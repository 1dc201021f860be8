' Describes one logged entry of a message flow as a set of named fields, some stored and some
' linked to other elements by id, read and written through typed properties that go through
' getCampo. The constructor registers the stored fields, DoCreaCampiNonPersistenti adds the
' calculated ones, and DoAssegnaEventiACampi attaches a handler to each calculated field. Every
' handler writes its text into the ByRef Sender argument. The handlers build grouping labels from
' a shared user reference (GetRiferimentoUtente) plus the condominium, the financial year, the
' month or a generic suffix, and build status or supplier labels from SendCode, the accounting
' link and the BozzaMD entry.
Imports Newtonsoft.Json
Imports vb = Microsoft.VisualBasic

''' <summary>
''' Elemento di dettaglio per il log dei Flussi di messaggi MultiDialogo
''' </summary>
Public Class CMD_Flussi_Dettaglio
	Inherits CVirtualElement

	''' <summary>
	''' The field names given here are the exact keys the properties below pass to getCampo, so
	''' renaming one means changing both places. The four linker fields tie Id columns to element
	''' types; LinkFlusso and LinkRegistrazioneContabile read them back by casting the field to
	''' CPerLinkField. Id_Flussi and Id_Tipo have no property in this class.
	''' </summary>
	Public Sub New()
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Flussi", PerFieldType.ftInteger, GetType(CMD_Flussi), "", 0, True, False, Nothing, "", Nothing)
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Flusso", PerFieldType.ftInteger, GetType(CMultidialogo_Flusso), "", 0, True, False, Nothing, "", Nothing)
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "", 0, True, False, Nothing, "", Nothing)
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, Nothing, "", Nothing)
		ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Send_Code", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Codice_Condominio", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Nome_Condominio", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Nome_Esercizio", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Nome_Esteso_Esercizio", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Tipo", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")


		ElencoCampi.CreaEAggiungiCampo("Utente", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Nominativo", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")

		ElencoCampi.CreaEAggiungiCampo("Sigla_Fornitore_Servizio", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")

		ElencoCampi.CreaEAggiungiCampo("Sys_Utils_Flusso", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")

	End Sub

	''' <summary>
	''' The base call comes first so the inherited calculated fields are kept. The names added here
	''' must match the names looked up in DoAssegnaEventiACampi character for character.
	''' </summary>
	Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)

		MyBase.DoCreaCampiNonPersistenti(vSender)

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoCondominio")

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoEsercizio")

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoGenerico")

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Contabilizzato")

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoMeseAnno")


		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_FornitoreSendCode")

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_FornitoreMulticertaSendCode")

	End Sub

	''' <summary>
	''' Each handler gets the calculated value slot ByRef and overwrites it, so the handlers must
	''' not depend on what Sender held before the call.
	''' </summary>
	Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
		MyBase.DoAssegnaEventiACampi(vSender)

		ElencoCampiNonPersistenti.getCampo("Calc_GruppoGenerico").EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoGenerico
		ElencoCampiNonPersistenti.getCampo("Calc_GruppoEsercizio").EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoEsercizio
		ElencoCampiNonPersistenti.getCampo("Calc_GruppoCondominio").EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoCondominio
		ElencoCampiNonPersistenti.getCampo("Calc_Contabilizzato").EventManager.OnCalcolaCampo = AddressOf CalcolaContabilizzato
		ElencoCampiNonPersistenti.getCampo("Calc_GruppoMeseAnno").EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoMeseAnno


		ElencoCampiNonPersistenti.getCampo("Calc_FornitoreSendCode").EventManager.OnCalcolaCampo = AddressOf CalcolaFornitoreSendCode

		ElencoCampiNonPersistenti.getCampo("Calc_FornitoreMulticertaSendCode").EventManager.OnCalcolaCampo = AddressOf CalcolaFornitoreMulticertaSendCode

	End Sub

	''' <summary>
	''' Looks up the BozzaMD entry in the Sys_Utils_Flusso text, passing "|" and False, and returns
	''' the result as a Boolean.
	''' </summary>
	Public Function IsBozzaMD() As Boolean
		Return FunzioniEStampeBralaTix.TestoValore_GetValore(SysUtilsFlusso, "BozzaMD", "|", False, "")
	End Function

	''' <summary>
	''' Appends the nominativo in parentheses only when it is non-empty: Utente "op1" with
	''' Nominativo "Ufficio" gives "op1 (Ufficio)", and with an empty Nominativo gives just "op1".
	''' </summary>
	Public Function GetRiferimentoUtente() As String

		Dim vRet As String

		vRet = Utente
		If Nominativo <> "" Then

			vRet &= " (" & Nominativo & ")"

		End If

		Return vRet

	End Function

	''' <summary>
	''' Differs from CalcolaFornitoreSendCode only by the "(bozza)" marker, which is added before
	''' SendCode so the draft marker sits between the supplier code and the send code.
	''' </summary>
	Public Sub CalcolaFornitoreMulticertaSendCode(ByRef Sender As Object)

		Sender = SiglaFornitoreServizio

		If IsBozzaMD() Then

			Sender = Txt_ConcatenaStringa(Sender, "(bozza)", " ", False)

		End If

		Sender = Txt_ConcatenaStringa(Sender, SendCode, " - ", False)

	End Sub

	''' <summary>
	''' Starts from the supplier code and passes SendCode to Txt_ConcatenaStringa with " - ".
	''' </summary>
	Public Sub CalcolaFornitoreSendCode(ByRef Sender As Object)

		Sender = SiglaFornitoreServizio

		Sender = Txt_ConcatenaStringa(Sender, SendCode, " - ", False)

	End Sub

	''' <summary>
	''' Groups every row of one user under a single label, for example "op1 (Ufficio) - Flussi".
	''' </summary>
	Public Sub CalcolaGruppoGenerico(ByRef Sender As Object)

		Sender = GetRiferimentoUtente() & " - Flussi"

	End Sub

	''' <summary>
	''' IgnoraContabilizzazione on the linked flow is checked first and wins over everything else,
	''' giving "n.d.". Otherwise the result is "si" only when SendCode is non-empty and a
	''' registration is linked; all other cases give an empty string.
	''' </summary>
	Public Sub CalcolaContabilizzato(ByRef Sender As Object)

		If LinkFlusso.IgnoraContabilizzazione Then

			Sender = "n.d."

		ElseIf SendCode <> "" Then

			If AssignedAndSet(LinkRegistrazioneContabile) Then

				Sender = "si"

			Else

				Sender = ""

			End If

		Else
			Sender = ""

		End If


	End Sub

	''' <summary>
	''' An empty NomeEsercizio still keeps the separator, giving a label such as "op1 - ".
	''' </summary>
	Public Sub CalcolaGruppoEsercizio(ByRef Sender As Object)

		Sender = GetRiferimentoUtente() & " - " & NomeEsercizio

	End Sub

	Public Sub CalcolaGruppoMeseAnno(ByRef Sender As Object)

		' The "MMMM" format returns the month name in the current culture, so the label language
		' follows the machine settings. The month name is upper-cased and followed by the year, so
		' the same month in different years gives different groups.
		Sender = GetRiferimentoUtente() & " - " & UCase(Format(Data, "MMMM") & " " & Year(Data))

	End Sub

	Public Property Data() As DateTime
		Get
			Return getCampo("Data").AsDateTime
		End Get
		Set(ByVal value As DateTime)
			getCampo("Data").AsDateTime = value
		End Set
	End Property

	''' <summary>
	''' Rows without a condominium name fall back to the bare user reference instead of ending with
	''' a dangling " - ".
	''' </summary>
	Public Sub CalcolaGruppoCondominio(ByRef Sender As Object)

		If NomeCondominio <> "" Then

			Sender = GetRiferimentoUtente() & " - " & NomeCondominio

		Else

			Sender = GetRiferimentoUtente()

		End If


	End Sub

	Public Property NomeEsercizio As String
		Get
			Return getCampo("Nome_Esercizio").AsString
		End Get
		Set(value As String)
			getCampo("Nome_Esercizio").AsString = value
		End Set
	End Property

	Public Property NomeEsercizioEsteso As String
		Get
			Return getCampo("Nome_Esteso_Esercizio").AsString
		End Get
		Set(value As String)
			getCampo("Nome_Esteso_Esercizio").AsString = value
		End Set
	End Property

	Public Property SysUtilsFlusso As String
		Get
			Return getCampo("Sys_Utils_Flusso").AsString
		End Get
		Set(value As String)
			getCampo("Sys_Utils_Flusso").AsString = value
		End Set
	End Property

	Public Property NomeCondominio As String

		Get
			Return getCampo("Nome_Condominio").AsString
		End Get
		Set(value As String)
			getCampo("Nome_Condominio").AsString = value
		End Set
	End Property

	Public Property CodiceCondominio As String

		Get
			Return getCampo("Codice_Condominio").AsString
		End Get
		Set(value As String)
			getCampo("Codice_Condominio").AsString = value
		End Set
	End Property

	Public Property Tipo As String

		Get
			Return getCampo("Tipo").AsString
		End Get
		Set(value As String)
			getCampo("Tipo").AsString = value
		End Set
	End Property

	''' <summary>
	''' The id is held in the Id_Flusso linker field, and the element is read or set through its
	''' CPerLinkField.LinkedElement.
	''' </summary>
	Public Property LinkFlusso As CMultidialogo_Flusso

		Get
			Return CType(CType(getCampo("Id_Flusso"), CPerLinkField).LinkedElement, CMultidialogo_Flusso)
		End Get
		Set(value As CMultidialogo_Flusso)
			CType(getCampo("Id_Flusso"), CPerLinkField).LinkedElement = value
		End Set

	End Property

	Public Property LinkRegistrazioneContabile As CRegistrazioneContabile

		Get
			Return CType(CType(getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement, CRegistrazioneContabile)
		End Get
		Set(value As CRegistrazioneContabile)
			CType(getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
		End Set

	End Property

	Public Property Descrizione As String

		Get
			Return getCampo("Descrizione").AsString
		End Get
		Set(value As String)
			getCampo("Descrizione").AsString = value
		End Set

	End Property

	Public Property SiglaFornitoreServizio As String

		Get
			Return getCampo("Sigla_Fornitore_Servizio").AsString
		End Get
		Set(value As String)
			getCampo("Sigla_Fornitore_Servizio").AsString = value
		End Set

	End Property

	Public Property SendCode As String



		Get
			Return getCampo("Send_Code").AsString
		End Get
		Set(value As String)
			getCampo("Send_Code").AsString = value
		End Set

	End Property

	Public Property Utente As String

		Get
			Return getCampo("Utente").AsString
		End Get
		Set(value As String)
			getCampo("Utente").AsString = value
		End Set

	End Property

	Public Property Nominativo As String

		Get
			Return getCampo("Nominativo").AsString
		End Get
		Set(value As String)
			getCampo("Nominativo").AsString = value
		End Set

	End Property

	''' <summary>
	''' Returns a fixed placeholder whatever vFromEditor is; CreaDescrizioneLunga does the same.
	''' </summary>
	Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
		Return "??????"
	End Function

	Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
		Return "??????????????"
	End Function

End Class
