' Describes one issued PagoPA payment slip as a row for a list view. The constructor declares the
' stored fields, DoCreaCampiNonPersistenti adds calculated columns, and DoAssegnaEventiACampi
' binds each calculated column to a Calcola method. DoAssegnaEventiACampi finds those columns by
' name with getCampo, so the names in both methods must match. Each Calcola method fills its ByRef
' argument with display text built from the typed properties, which read and write the fields by
' name. The seven grouping columns also share CalcolaTotali, which runs when a group closes, sums
' Importo through the recursive CalcolaTotaliGruppo and emits a formatted total.
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniEStampeBralaTix

Class CBollettiniEmessi_Dettaglio
	Inherits CVirtualElement

	Sub New()
		MyBase.New()

		' Linker fields hold the id of a related element, and LinkDisposizione and
		' LinkBollettiniEmessi below cast them to CPerLinkField to reach the linked object. The
		' field named Id_Bollettino links to a disposizione type.
		Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Bollettino", PerFieldType.ftInteger, GetType(CFlussoTelematicoPagoPA_Disposizione))
		Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_BollettiniEmessi", PerFieldType.ftInteger, GetType(CBollettiniEmessi))

		Me.ElencoCampi.CreaEAggiungiCampo("Barcode", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		Me.ElencoCampi.CreaEAggiungiCampo("Data_Scadenza", PerFieldType.ftDateTime)
		Me.ElencoCampi.CreaEAggiungiCampo("Data_Pagamento", PerFieldType.ftDateTime)
		Me.ElencoCampi.CreaEAggiungiCampo("Data_Riversamento", PerFieldType.ftDateTime)
		Me.ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		Me.ElencoCampi.CreaEAggiungiCampo("Nome_Condominio", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		Me.ElencoCampi.CreaEAggiungiCampo("Codice_Condominio", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		Me.ElencoCampi.CreaEAggiungiCampo("Ragione_Sociale", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		Me.ElencoCampi.CreaEAggiungiCampo("Id_Anagrafica", PerFieldType.ftInteger, 0, False, True, 0)
		Me.ElencoCampi.CreaEAggiungiCampo("Esercizio_NomeBreve", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		Me.ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
		Me.ElencoCampi.CreaEAggiungiCampo("Id_Flusso", PerFieldType.ftInteger, 0, False, True, 0)
		Me.ElencoCampi.CreaEAggiungiCampo("Id_Disposizione_AsInteger", PerFieldType.ftInteger, 0, False, True, 0)
		Me.ElencoCampi.CreaEAggiungiCampo("Stato", PerFieldType.ftInteger, 0, False, True, 0)
		Me.ElencoCampi.CreaEAggiungiCampo("Codice_Riversamento", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		' Id_Origine links to a CCatalogo entry, and no property in this class exposes it.
		Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Origine", PerFieldType.ftInteger, GetType(CCatalogo))
		Me.ElencoCampi.CreaEAggiungiCampo("Descrizione_Origine", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		Me.ElencoCampi.CreaEAggiungiCampo("Valore_Origine", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		Me.ElencoCampi.CreaEAggiungiCampo("Descrizione_Flusso", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")
		Me.ElencoCampi.CreaEAggiungiCampo("SysUtils_Flusso", PerFieldType.ftString, MainDB().MaxStringLength, False, True, "")


	End Sub

	Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
		MyBase.DoCreaCampiNonPersistenti(vSender)
		' Calculated fields are not stored. Their text comes from the handlers bound in
		' DoAssegnaEventiACampi, which looks them up by these exact names.
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoCondominio")
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoGenerico")
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoPagamento")
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoScadenza")
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoFlusso")
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoRiversamento")
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoNominativo")
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_DataScadenza")
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_DataPagamento")
		Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Importo")

	End Sub

	Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
		MyBase.DoAssegnaEventiACampi(vSender)

		Dim vCampo As CField
		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_GruppoCondominio")
		' OnCalcolaCampo yields the group label for a row, and OnCalcolaChiusuraGruppo is called
		' when a group closes so that CalcolaTotali can add a total line. All seven Calc_Gruppo
		' fields get the same closing handler, so whichever grouping is chosen shows an Importo
		' sum.
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoCondominio
		vCampo.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali

		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_GruppoGenerico")
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoGenerico
		vCampo.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali

		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_GruppoPagamento")
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoPagamento
		vCampo.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali

		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_GruppoScadenza")
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoScadenza
		vCampo.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali

		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_GruppoFlusso")
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoFlusso
		vCampo.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali

		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_GruppoRiversamento")
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoRiversamento
		vCampo.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali

		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_GruppoNominativo")
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoNominativo
		vCampo.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali

		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_DataScadenza")
		' The last three fields only format one row's own value and get no group-closing handler.
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaDataScadenza

		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_Importo")
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaImporto

		vCampo = Me.ElencoCampiNonPersistenti.getCampo("Calc_DataPagamento")
		vCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaDataPagamento
	End Sub

	Sub CalcolaImporto(ByRef Sender As Object)
		' Turns the single row's currency amount into display text. Group totals in CalcolaTotali
		' use a different FormattaValuta call.
		Sender = FormattaValuta(Importo, False, 0)
	End Sub

	Public Sub CalcolaDataScadenza(ByRef Sender As Object)
		Sender = FormattaData(DataScadenza)
	End Sub

	Public Sub CalcolaDataPagamento(ByRef Sender As Object)
		' A Date field that was never set equals Nothing, the default Date, so unpaid slips show
		' an empty cell instead of the minimum date.
		If Me.DataPagamento <> Nothing Then
			Sender = FormattaData(Me.DataPagamento)
		Else
			Sender = ""
		End If
	End Sub

	Public Sub CalcolaGruppoNominativo(ByRef Sender As Object)
		' Example: RagioneSociale "X" and IdAnagrafica 42 give "X (ID PagoPA: 42)".
		Sender = RagioneSociale & " (ID PagoPA: " & IdAnagrafica & ")"
	End Sub

	Public Sub CalcolaGruppoRiversamento(ByRef Sender As Object)
		Sender = ""
		Dim dUIDCodiceRiversamento As String = CodiceRiversamento
		' An empty code means the amount has not been remitted yet. Any other code is shown after
		' the remittance date, e.g. code "R1" gives the formatted DataRiversamento followed by "
		' (R1)".
		Select Case dUIDCodiceRiversamento
			Case ""
				' The local string is passed ByRef, so CalcolaGruppoFlusso overwrites it with the
				' flow label. The message below therefore ends with the flow text rather than with
				' the empty code.
				CalcolaGruppoFlusso(dUIDCodiceRiversamento)

				Sender = "Non ancora versata sul c/c condominiale " & dUIDCodiceRiversamento
			Case Else
				Sender = FormattaData(Me.DataRiversamento) & " (" & dUIDCodiceRiversamento & ")"
		End Select
	End Sub

	Public Sub CalcolaGruppoScadenza(ByRef Sender As Object)
		Sender = FormattaData(Me.DataScadenza)
	End Sub

	Public Sub CalcolaGruppoFlusso(ByRef Sender As Object)
		' Starts from the stored flow description, which the branches below combine with the flow
		' identity through Txt_ConcatenaStringa.
		Sender = DescrizioneFlusso
		' verificare se c'è un flusso
		Dim dUIDSubmissionId As String = MainGestoreFlussiTelematici.PagoPA_GetSubmissionId_DaSysUtils(Me.SysUtilsFlusso)
		If dUIDSubmissionId <> "" Then
			Sender = Txt_ConcatenaStringa("Flusso " & dUIDSubmissionId & ": ", Sender, ", ")
		Else
			' Unsent flows are labelled with IdFlusso passed to Txt_Fill with "0" and 10, joined
			' to the description with " - " instead of ", ".
			Sender = Txt_ConcatenaStringa("Flusso non ancora inviato: " & Txt_Fill(IdFlusso, "0", 10, True), Sender, " - ")
		End If
	End Sub

	Sub CalcolaGruppoPagamento(ByRef Sender As Object)
		' Uses the same unset-date check as CalcolaDataPagamento, but unpaid rows are grouped
		' under a fixed label instead of an empty one.
		If DataPagamento <> Nothing Then
			Sender = FormattaData(Me.DataPagamento)
		Else
			Sender = "Bollettino non ancora pagato"
		End If
	End Sub


	''' <summary>
	''' Group-closing handler. vGruppo is the closing group, and each string added to vOutStringList
	''' has the form name=value for a calculated field of the total line.
	''' </summary>
	Sub CalcolaTotali(ByRef vGruppo As Object, ByRef vList As Object, ByRef vOutStringList As List(Of String))
		Dim vStr As String
		Dim vImporto As Decimal
		Dim vGrp As MSControls.MSListViewGroup


		Dim vGrpPag As MSControls.MSListViewGroup = vGruppo
		Dim x = vGruppo.ListaOggettiCorrelati

		' A total is written only when the group holds more than one subgroup or more than one
		' row. A group with a single row gets no total line, which would only repeat that row's
		' amount.
		If vGrpPag.ListaSottoGruppi.Count > 1 OrElse vGrpPag.ListaOggettiCorrelati.Count > 1 Then
			' With subgroups, each one is summed recursively into the same vImporto, which starts
			' at 0 as an unassigned Decimal local.
			If vGrpPag.ListaSottoGruppi.Count > 0 Then
				For Each vGrp In vGrpPag.ListaSottoGruppi
					CalcolaTotaliGruppo(vGrp, vImporto)
				Next
			Else
				CalcolaTotaliGruppo(vGrpPag, vImporto)
			End If

			' Example: rows of 10.00, 20.00 and 5.50 sum to 35.50, emitted as "Calc_Importo="
			' followed by its formatted text, so the total appears under the Calc_Importo column.
			vStr = "Calc_Importo=" & FormattaValuta(vImporto, True,, " ")
			vOutStringList.Add(vStr)
		End If
	End Sub

	''' <summary>
	''' Adds the Importo of every row under vGruppo to pImporto, which the caller must initialise.
	''' The value accumulates across calls and is never reset here.
	''' </summary>
	Public Sub CalcolaTotaliGruppo(vGruppo As MSControls.MSListViewGroup, ByRef pImporto As Decimal)
		Dim vDett As CBollettiniEmessi_Dettaglio
		Dim vGrp As MSControls.MSListViewGroup

		' Rows take precedence: if a group has both rows and subgroups, only its own rows are
		' summed. An empty group with no subgroups adds nothing. Each related object is cast to
		' CBollettiniEmessi_Dettaglio by the typed loop variable.
		If vGruppo.ListaOggettiCorrelati.Count > 0 Then
			For Each vDett In vGruppo.ListaOggettiCorrelati
				pImporto += vDett.Importo
			Next
		Else
			For Each vGrp In vGruppo.ListaSottoGruppi
				CalcolaTotaliGruppo(vGrp, pImporto)
			Next
		End If
	End Sub

	''' <summary>
	''' These getters return GetControlValueValido converted to the declared type, while the setters
	''' write through the typed As accessor of the same field.
	''' </summary>
	Public Property IdAnagrafica() As Integer
		Get
			Return getCampo("Id_Anagrafica").GetControlValueValido
		End Get
		Set(ByVal value As Integer)
			getCampo("Id_Anagrafica").AsInteger = value
		End Set
	End Property

	Public Property IdFlusso() As Integer
		Get
			Return getCampo("Id_Flusso").GetControlValueValido
		End Get
		Set(ByVal value As Integer)
			getCampo("Id_Flusso").AsInteger = value
		End Set
	End Property

	Public Property IdDisposizioneAsInteger() As Integer
		Get
			Return getCampo("Id_Disposizione_AsInteger").GetControlValueValido
		End Get
		Set(ByVal value As Integer)
			getCampo("Id_Disposizione_AsInteger").AsInteger = value
		End Set
	End Property

	Public Property Stato() As Integer
		Get
			Return getCampo("Stato").GetControlValueValido
		End Get
		Set(ByVal value As Integer)
			getCampo("Stato").AsInteger = value
		End Set
	End Property

	Public Property DescrizioneFlusso() As String
		Get
			Return getCampo("Descrizione_Flusso").GetControlValueValido
		End Get
		Set(ByVal value As String)
			getCampo("Descrizione_Flusso").AsString = value
		End Set
	End Property

	Public Property CodiceRiversamento() As String
		Get
			Return getCampo("Codice_Riversamento").GetControlValueValido
		End Get
		Set(ByVal value As String)
			getCampo("Codice_Riversamento").AsString = value
		End Set
	End Property

	''' <summary>
	''' Condominio_Nome and NomeCondominio both map to Nome_Condominio. This one reads through
	''' GetControlValueValido, and the other reads through AsString.
	''' </summary>
	Public Property Condominio_Codice() As String
		Get
			Return getCampo("Codice_Condominio").GetControlValueValido
		End Get
		Set(ByVal value As String)
			getCampo("Codice_Condominio").AsString = value
		End Set
	End Property

	Public Property Condominio_Nome() As String
		Get
			Return getCampo("Nome_Condominio").GetControlValueValido
		End Get
		Set(ByVal value As String)
			getCampo("Nome_Condominio").AsString = value
		End Set
	End Property

	Public Property Importo() As Decimal
		Get
			Return getCampo("Importo").GetControlValueValido
		End Get
		Set(ByVal value As Decimal)
			getCampo("Importo").AsCurrency = value
		End Set
	End Property

	Public Property Esercizio_NomeBreve() As String
		Get
			Return getCampo("Esercizio_NomeBreve").GetControlValueValido
		End Get
		Set(ByVal value As String)
			getCampo("Esercizio_NomeBreve").AsString = value
		End Set
	End Property

	''' <summary>
	''' From here on, getters read the typed As value directly instead of GetControlValueValido.
	''' </summary>
	Public Property SysUtilsFlusso() As String
		Get
			Return Me.getCampo("SysUtils_Flusso").AsString
		End Get
		Set(ByVal value As String)
			Me.getCampo("SysUtils_Flusso").AsString = value
		End Set
	End Property


	Public Property RagioneSociale() As String
		Get
			Return Me.getCampo("Ragione_Sociale").AsString
		End Get
		Set(ByVal value As String)
			Me.getCampo("Ragione_Sociale").AsString = value
		End Set
	End Property

	Public Property NomeCondominio() As String
		Get
			Return Me.getCampo("Nome_Condominio").AsString
		End Get
		Set(ByVal value As String)
			Me.getCampo("Nome_Condominio").AsString = value
		End Set
	End Property

	Public Sub CalcolaGruppoCondominio(ByRef Sender As Object)
		Sender = NomeCondominio
	End Sub

	Public Sub CalcolaGruppoGenerico(ByRef Sender As Object)
		' A constant label puts every row into one group, so CalcolaTotali then sums all slips in
		' the list.
		Sender = "Bollettini"
	End Sub

	Public Property Barcode() As String
		Get
			Return Me.getCampo("Barcode").AsString
		End Get
		Set(ByVal value As String)
			Me.getCampo("Barcode").AsString = value
		End Set
	End Property

	Public Property Descrizione() As String
		Get
			Return Me.getCampo("Descrizione").AsString
		End Get
		Set(ByVal value As String)
			Me.getCampo("Descrizione").AsString = value
		End Set
	End Property

	Public Property DataScadenza() As Date
		Get
			Return Me.getCampo("Data_Scadenza").AsDateTime
		End Get
		Set(ByVal value As Date)
			Me.getCampo("Data_Scadenza").AsDateTime = value
		End Set
	End Property


	''' <summary>
	''' CalcolaDataPagamento and CalcolaGruppoPagamento compare this value with Nothing to tell
	''' unpaid slips apart.
	''' </summary>
	Public Property DataPagamento() As Date
		Get
			Return Me.getCampo("Data_Pagamento").AsDateTime
		End Get
		Set(ByVal value As Date)
			Me.getCampo("Data_Pagamento").AsDateTime = value
		End Set
	End Property

	Public Property DataRiversamento() As Date
		Get
			Return getCampo("Data_Riversamento").AsDateTime
		End Get
		Set(ByVal value As Date)
			getCampo("Data_Riversamento").AsDateTime = value
		End Set
	End Property

	Public Property LinkDisposizione() As CFlussoTelematicoPagoPA_Disposizione
		Get
			' The Id_Bollettino field is a CPerLinkField, and its LinkedElement is cast to the
			' disposizione type declared for it in the constructor.
			Return CType(CType(Me.getCampo("Id_Bollettino"), CPerLinkField).LinkedElement, CFlussoTelematicoPagoPA_Disposizione)
		End Get
		Set(ByVal value As CFlussoTelematicoPagoPA_Disposizione)
			CType(Me.getCampo("Id_Bollettino"), CPerLinkField).LinkedElement = value
		End Set
	End Property

	Public Property LinkBollettiniEmessi() As CBollettiniEmessi
		Get
			' Reaches the parent CBollettiniEmessi through the Id_BollettiniEmessi link field, in
			' the same way as LinkDisposizione.
			Return CType(CType(Me.getCampo("Id_BollettiniEmessi"), CPerLinkField).LinkedElement, CBollettiniEmessi)
		End Get
		Set(ByVal value As CBollettiniEmessi)
			CType(Me.getCampo("Id_BollettiniEmessi"), CPerLinkField).LinkedElement = value
		End Set
	End Property


End Class
