' Holds a selection list of person shares (quote persona), its detail row type and a small
' unit-link row type. CSceltaQuotePersone builds one joined SQL query from its filter collections
' and loads the result into mDettagli as CMini_QuotaPersona rows. After loading, it marks as
' selected each row whose share id is in QuoteGiàSelezionate. GetQuotePersona then turns all rows,
' or only the selected ones, into a collection of linked CQuotaPersona objects. CMini_QuotaPersona
' stores the query columns as fields and computes display strings and group totals through field
' event handlers.
Imports TalleRio.FunzioniFrameWorkMS

Public Class CSceltaQuotePersone
	Inherits CMiniBase_Scelta

	''' <summary>
	''' Cached result rows of Dettagli. They are rebuilt only when this is unassigned or the caller
	''' asks for a reload.
	''' </summary>
	Private mDettagli As CPerDetails
	''' <summary>
	''' Shares to leave out of the query. SqlIN receives them with its final flag True, unlike the
	''' other five filters.
	''' </summary>
	Private mQuoteDaEscludere As CPerCollection
	''' <summary>
	''' Shares whose matching rows are marked selected each time Dettagli rebuilds the rows.
	''' </summary>
	Private mQuoteGiàSelezionate As CPerCollection

	Public Sub New()
		MyBase.new()
	End Sub

	''' <summary>
	''' Registers the detail collection of CMini_QuotaPersona rows, linked through Id_Padre to this
	''' object's Id. Automatic loading is switched off, and the rows are filled instead by the query
	''' in Dettagli.
	''' </summary>
	Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
		MyBase.DoLoadDetails(vSender)
		Dim CollDet As CPerCollDetails = CType(vSender, CPerCollDetails)

		Dim JoinList As CPerListaJoins
		JoinList = New CPerListaJoins()

		JoinList.Add(New CPerJoin("Id_Padre", getCampo("Id"), "", "", ""))

		CollDet.AggiungiDettagli(0, 0, GetType(CMini_QuotaPersona), JoinList, "Dettagli", False).AutoCaricamento = False

	End Sub

	''' <summary>
	''' Created lazily on the first get after construction or after being set to Nothing. The new
	''' collection is owned by Me on MainDB and loaded with CQuotaPersona elements using an empty
	''' filter string. Assigning a collection replaces it and skips that load.
	''' </summary>
	Public Property QuoteGiàSelezionate() As CPerCollection
		Get
			If mQuoteGiàSelezionate Is Nothing Then
				mQuoteGiàSelezionate = New CPerCollection(True, Me, MainDB())
				mQuoteGiàSelezionate.CaricaElementi(GetType(CQuotaPersona), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
			End If
			Return mQuoteGiàSelezionate
		End Get
		Set(ByVal value As CPerCollection)
			mQuoteGiàSelezionate = value
		End Set
	End Property

	''' <summary>
	''' Same lazy pattern as QuoteGiàSelezionate. Dettagli reads this on every rebuild, so the first
	''' rebuild triggers the load unless a value was assigned first.
	''' </summary>
	Public Property QuoteDaEscludere() As CPerCollection
		Get
			If mQuoteDaEscludere Is Nothing Then
				mQuoteDaEscludere = New CPerCollection(True, Me, MainDB())
				mQuoteDaEscludere.CaricaElementi(GetType(CQuotaPersona), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
			End If
			Return mQuoteDaEscludere
		End Get
		Set(ByVal value As CPerCollection)
			mQuoteDaEscludere = value
		End Set
	End Property

	''' <summary>
	''' Returns the cached rows. Ricalcola is computed before ElencoDettagli.Carica runs, so whether
	''' the rows are rebuilt depends on mDettagli as it stood on entry, or on pRicarica.
	''' </summary>
	Friend Overrides Function Dettagli(Optional ByVal pRicarica As Boolean = False, Optional ByVal pTipoOrdinamento As eTipoOrdinamento = eTipoOrdinamento.eTO_UI) As CPerDetails
		Dim SubUI As CMini_QuotaPersona

		Dim Query As String = ""

		Dim Ricalcola As Boolean = Not Assigned(mDettagli) Or pRicarica
		Call ElencoDettagli.Carica(mDettagli, GetType(CMini_QuotaPersona), True)

		If Ricalcola Then

			' Column aliases match the field names declared in CMini_QuotaPersona, ignoring case.
			' The share id is aliased to id_quota_persona so it fills the Id_Quota_Persona link
			' field; esercizi.nome becomes esercizio_nome_breve.
			Query = "Select quotepersona.id as id_quota_persona,"

			Query &= " quotepersona.percentuale,"
			Query &= " quotepersona.data_inizio,"
			Query &= " quotepersona.data_fine,"
			Query &= " quotepersona.id_ui,"
			Query &= " quotepersona.id_anagrafica,"
			Query &= " quotepersona.id_esercizio,"

			Query &= " catalogoruolo.valore as ruolo_valore,"
			Query &= " catalogoruolo.descrizione_breve as ruolo_descrizione_breve,"

			Query &= " condomini.nome as condominio_nome,"
			Query &= " condomini.codice as condominio_codice,"


			Query &= " esercizi.nome as esercizio_nome_breve,"
			Query &= " esercizi.data_fine as esercizio_data_fine,"

			Query &= " edifici.nome as edificio_nome,"
			Query &= " edifici.codice as edificio_codice,"

			Query &= " scale.nome as scala_nome,"
			Query &= " scale.codice as scala_codice,"

			Query &= " unitaimmobiliari.interno as ui_interno,"
			Query &= " unitaimmobiliari.subalterno as ui_subalterno,"
			Query &= " unitaimmobiliari.codice as UI_Codice,"
			Query &= " unitaimmobiliari.posizione,"
			Query &= " scale.posizione,"

			Query &= " anagrafica.ragione_sociale"

			' Tables are listed comma-separated, and every join is written as an equality in the
			' WHERE clause.
			Query &= " From"

			Query &= " quotepersona,"
			Query &= " unitaimmobiliari,"
			Query &= " scale,"
			Query &= " edifici,"
			Query &= " condomini,"
			Query &= " esercizi,"
			Query &= " catalogo as catalogoruolo,"
			Query &= " anagrafica"

			Query &= " Where"

			' These two fixed conditions come first so the WHERE is never empty. That lets the
			' optional filters and the later literal " And" lines join on safely.
			Query &= " (quotepersona.id_anagrafica = anagrafica.id)"
			Query &= " and (quotepersona.id_tipo_ruolo = catalogoruolo.id)"

			' Each optional filter is a clause built by MainDB.SqlIN from the id values of one
			' collection. Txt_ConcatenaStringa appends it with " And " as the separator.
			Query = Txt_ConcatenaStringa(Query, MainDB.SqlIN("quotepersona.id_anagrafica", Anagrafiche, "id",,, False), " And ")
			Query = Txt_ConcatenaStringa(Query, MainDB.SqlIN("quotepersona.id", QuotePersona, "id",,, False), " And ")
			Query = Txt_ConcatenaStringa(Query, MainDB.SqlIN("quotepersona.id_esercizio", Esercizi, "id",,, False), " And ")
			Query = Txt_ConcatenaStringa(Query, MainDB.SqlIN("quotepersona.id_ui", UI, "id",,, False), " And ")
			Query = Txt_ConcatenaStringa(Query, MainDB.SqlIN("quotepersona.id_tipo_ruolo", Ruoli, "id",,, False), " And ")
			' Reading QuoteDaEscludere here may trigger its lazy load. This is the only SqlIN call
			' with the final flag set to True.
			Query = Txt_ConcatenaStringa(Query, MainDB.SqlIN("quotepersona.id", QuoteDaEscludere, "id",,, True), " And ")

			' Joins unit, year, stair, building and condominium. Without them the FROM list would
			' produce a cross product of those tables.
			Query &= " And (QuotePersona.Id_UI = UnitaImmobiliari.Id)"
			Query &= " And (QuotePersona.Id_Esercizio = esercizi.Id)"
			Query &= " And (UnitaImmobiliari.Id_Scala = Scale.Id)"
			Query &= " And (Scale.Id_Edificio = Edifici.Id)"
			Query &= " And (edifici.Id_condominio = condomini.Id)"

			Query &= " Order By"

			If pTipoOrdinamento = eTipoOrdinamento.eTO_Nominativo Then

				Query &= " ragione_sociale,"


				'Condominio,Edificio,Scala,UI,Interno, Esercizio, Ruolo
				Query &= " condomini.posizione,"
				Query &= " edifici.posizione,"
				Query &= " scale.posizione,"
				Query &= " unitaimmobiliari.posizione,"
				Query &= " unitaimmobiliari.interno,"
				Query &= " esercizi.Nome,"
				Query &= " catalogoruolo.posizione,"


			Else

				'Condominio,Edificio,Scala,UI,Interno, Esercizio, Ruolo, Nominativo
				Query &= " condomini.posizione,"
				Query &= " edifici.posizione,"
				Query &= " scale.posizione,"
				Query &= " unitaimmobiliari.posizione,"
				Query &= " unitaimmobiliari.interno,"
				Query &= " esercizi.Nome,"
				Query &= " catalogoruolo.posizione,"
				Query &= " ragione_sociale,"
			End If

			' Within equal keys, the share with the latest end date comes first.
			Query &= " QuotePersona.data_fine DESC"

			' Fills mDettagli with one CMini_QuotaPersona per result row.
			mDettagli.CaricaDaQuery(Query, False, MainDB, GetType(CMini_QuotaPersona), "", True)

			' For each already-selected share, scans the rows and marks the first one with the
			' same id_quota_persona. Exit For leaves only the inner loop. Shares absent from the
			' result, for example because they were filtered out, mark nothing. The work grows as
			' shares times rows.
			If QuoteGiàSelezionate.Count > 0 Then
				For Each Qp As CQuotaPersona In QuoteGiàSelezionate
					For Each SubUI In mDettagli
						If SubUI.getCampo("id_quota_persona").AsInteger = Qp.Id Then
							mDettagli.SettaInSelezionati(SubUI, True)
							Exit For
						End If
					Next
				Next
			End If
		End If

		Dettagli = mDettagli

	End Function

	''' <summary>
	''' Builds a new CQuotaPersona collection from each row's LinkQuotaPersona. Dettagli is called
	''' with defaults, so rows load only if not loaded yet, and any existing rows are reused as they
	''' are. With pSoloSelezionati set, only rows in Selezionati are included.
	''' </summary>
	Public Function GetQuotePersona(pSoloSelezionati As Boolean) As CPerCollection
		Dim SubQP As CMini_QuotaPersona
		Dim Coll As New CPerCollection(GetType(CQuotaPersona), Nothing, Nothing)
		Dim Lista As CPerCollection
		If pSoloSelezionati Then
			Lista = Dettagli(,).Selezionati
		Else
			Lista = Dettagli(,)
		End If
		For Each SubQP In Lista
			Coll.AggiungiNuovo(SubQP.LinkQuotaPersona, -1, Nothing, True, Nothing, True)
		Next
		Return Coll
	End Function
End Class



''' <summary>
''' Detail row for one share. Its fields mirror the query aliases of CSceltaQuotePersone.Dettagli,
''' and it adds calculated display fields.
''' </summary>
Public Class CMini_QuotaPersona
	Inherits CMiniBase_Dettaglio

	''' <summary>
	''' Cached objects behind IdUI, IdEsercizio and IdAnagrafica. Each one is reloaded when its id
	''' no longer matches.
	''' </summary>
	Private mUI As CUnitàImmobiliare
	Private mEsercizio As CEsercizio
	Private mAnagrafica As CAnagrafica

	Public Sub New()
		MyBase.new

		' Id_Padre links back to the selection object, which is the field used by the join in
		' DoLoadDetails. Id_Quota_Persona links to the share, which LinkQuotaPersona resolves.
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Padre", PerFieldType.ftInteger, GetType(CSceltaQuotePersone))
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona))
		ElencoCampi.CreaEAggiungiCampo("Ragione_Sociale", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("ruolo_valore", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("Percentuale", PerFieldType.ftDouble, 0, , , 0)
		ElencoCampi.CreaEAggiungiCampo("Id_UI", PerFieldType.ftInteger, 0, , , 0)
		ElencoCampi.CreaEAggiungiCampo("Id_esercizio", PerFieldType.ftInteger, 0, , , 0)
		ElencoCampi.CreaEAggiungiCampo("Id_Anagrafica", PerFieldType.ftInteger, 0, , , 0)
		ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, , False, Date.MinValue)
		ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, , False, Date.MinValue)
		ElencoCampi.CreaEAggiungiCampo("Condominio_Nome", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("Condominio_Codice", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("Esercizio_Nome_Breve", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("Esercizio_Data_Fine", PerFieldType.ftDateTime, 0, , False, Date.MinValue)
		ElencoCampi.CreaEAggiungiCampo("Ruolo_Descrizione_Breve", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("Edificio_Nome", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("Edificio_Codice", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("Scala_Nome", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("Scala_Codice", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("UI_Interno", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("UI_Subalterno", PerFieldType.ftString)
		ElencoCampi.CreaEAggiungiCampo("UI_Codice", PerFieldType.ftString)

	End Sub

	Public Property Scala_Nome() As String
		Get
			Return getCampo("Scala_Nome").AsString
		End Get
		Set(value As String)
			getCampo("Scala_Nome").AsString = value
		End Set
	End Property
	Public Property Scala_Codice() As String
		Get
			Return getCampo("Scala_Codice").AsString
		End Get
		Set(value As String)
			getCampo("Scala_Codice").AsString = value
		End Set
	End Property


	Public Property Edificio_Nome() As String
		Get
			Return getCampo("Edificio_Nome").AsString
		End Get
		Set(value As String)
			getCampo("Edificio_Nome").AsString = value
		End Set
	End Property
	Public Property Edificio_Codice() As String
		Get
			Return getCampo("Edificio_Codice").AsString
		End Get
		Set(value As String)
			getCampo("Edificio_Codice").AsString = value
		End Set
	End Property


	Public Property UI_Interno() As String
		Get
			Return getCampo("UI_Interno").AsString
		End Get
		Set(value As String)
			getCampo("UI_Interno").AsString = value
		End Set
	End Property

	Public Property UI_Subalterno() As String
		Get
			Return getCampo("UI_Subalterno").AsString
		End Get
		Set(value As String)
			getCampo("UI_Subalterno").AsString = value
		End Set
	End Property

	Public Property UI_Codice() As String
		Get
			Return getCampo("UI_Codice").AsString
		End Get
		Set(value As String)
			getCampo("UI_Codice").AsString = value
		End Set
	End Property


	Public Property Esercizio_NomeBreve() As String
		Get
			Return getCampo("Esercizio_Nome_Breve").AsString
		End Get
		Set(value As String)
			getCampo("Esercizio_Nome_Breve").AsString = value
		End Set
	End Property

	Public Property Condominio_Nome() As String
		Get
			Return getCampo("Condominio_Nome").AsString
		End Get
		Set(value As String)
			getCampo("Condominio_Nome").AsString = value
		End Set
	End Property
	Public Property Condominio_Codice() As String
		Get
			Return getCampo("Condominio_Codice").AsString
		End Get
		Set(value As String)
			getCampo("Condominio_Codice").AsString = value
		End Set
	End Property
	''' <summary>
	''' Names must match the lookups in DoAssegnaEventiACampi. Calc_PersonaUnità is created but gets
	''' no handler there.
	''' </summary>
	Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)

		Call MyBase.DoCreaCampiNonPersistenti(vSender)

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_CondomininoEdificioScalaInterno_Corto")
		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RagioneSocialeConInterno")
		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_PersonaUnità")
		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_CondominioEdificioScala_Lungo")
		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RagioneSociale")


	End Sub

	''' <summary>
	''' Sets the value handler of each calculated field. Three of them also get CalcolaTotali as
	''' their group-closing handler, while Calc_RagioneSocialeConInterno gets only a value handler.
	''' </summary>
	Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)

		MyBase.DoAssegnaEventiACampi(vSender)

		Dim Cmp As CField
		Cmp = ElencoCampiNonPersistenti.getCampo("Calc_CondomininoEdificioScalaInterno_Corto")
		Cmp.EventManager.OnCalcolaCampo = AddressOf CalcolaCondominioEdificioScalaInterno_Corto
		Cmp.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali

		Cmp = ElencoCampiNonPersistenti.getCampo("Calc_RagioneSociale")
		Cmp.EventManager.OnCalcolaCampo = AddressOf CalcolaRagioneSociale
		Cmp.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali

		Cmp = ElencoCampiNonPersistenti.getCampo("Calc_RagioneSocialeConInterno")
		Cmp.EventManager.OnCalcolaCampo = AddressOf CalcolaRagioneSocialeConInterno

		Cmp = ElencoCampiNonPersistenti.getCampo("Calc_CondominioEdificioScala_Lungo")
		Cmp.EventManager.OnCalcolaCampo = AddressOf CalcolaCondominioEdificioScala_Lungo
		Cmp.EventManager.OnCalcolaChiusuraGruppo = AddressOf CalcolaTotali
	End Sub
	''' <summary>
	''' Adds a total line only for groups with more than one subgroup or more than one item. With
	''' subgroups, it sums their counts; without them, it counts the group's own items. The text
	''' before "=" names a calculated field, which differs from the grouping field. Example: a
	''' Calc_RagioneSociale group with subgroups of 3 and 2 items gives
	''' "Calc_CondomininoEdificioScalaInterno=    5 unità".
	''' </summary>
	Public Sub CalcolaTotali(ByRef vGruppo As Object,
					  ByRef vList As Object,
					   ByRef vOutStringList As List(Of String))
		Dim Totale As String
		Dim GruppoInArrivo As MSControls.MSListViewGroup = CType(vGruppo, MSControls.MSListViewGroup)
		If GruppoInArrivo.ListaSottoGruppi.Count > 1 OrElse GruppoInArrivo.ListaOggettiCorrelati.Count > 1 Then
			Dim GruppoDaControllare As MSControls.MSListViewGroup
			Dim NumeroTotal As Integer
			If GruppoInArrivo.ListaSottoGruppi.Count > 0 Then
				For Each GruppoDaControllare In GruppoInArrivo.ListaSottoGruppi
					NumeroTotal += CalcolaNumeroElementiGruppo(GruppoDaControllare)
				Next
			Else
				NumeroTotal = CalcolaNumeroElementiGruppo(GruppoInArrivo)
			End If
			If (GruppoInArrivo.Model.NomeCampo = "Calc_RagioneSociale") Then
				Totale = "Calc_CondomininoEdificioScalaInterno=    " & NumeroTotal & " unità"
			ElseIf (GruppoInArrivo.Model.NomeCampo = "Calc_CondominioEdificioScala_Lungo") Then
				Totale = "Calc_RagioneSocialeConInterno=    " & NumeroTotal & " quote"
			ElseIf (GruppoInArrivo.Model.NomeCampo = "Calc_CondomininoEdificioScalaInterno_Corto") Then
				Totale = "Calc_RagioneSociale=    " & NumeroTotal & " quote"
			Else
				Totale = "Calcola_RagioneSocialeConInterno=    " & NumeroTotal & " unità"
			End If
			vOutStringList.Add(Totale)
		End If
	End Sub
	''' <summary>
	''' Recursive count. A group that holds items returns their count and does not descend further.
	''' Otherwise it sums its subgroups. A group with neither returns 0.
	''' </summary>
	Public Function CalcolaNumeroElementiGruppo(ByVal vGruppo As MSControls.MSListViewGroup) As Integer
		Dim NumeroElem As Integer
		If vGruppo.ListaOggettiCorrelati.Count > 0 Then
			NumeroElem += vGruppo.ListaOggettiCorrelati.Count
		Else
			Dim GruppoInterno As MSControls.MSListViewGroup
			For Each GruppoInterno In vGruppo.ListaSottoGruppi
				NumeroElem += CalcolaNumeroElementiGruppo(GruppoInterno)
			Next
		End If
		Return NumeroElem
	End Function
	''' <summary>
	''' Builds the short location label first, then appends the "int. " unit text with ", ". The
	''' result is written back into sender, which is passed ByRef.
	''' </summary>
	Public Sub CalcolaCondominioEdificioScalaInterno_Corto(ByRef sender As Object)
		Call CalcolaCondominioEdificioScala_Corto(sender)
		sender = Txt_ConcatenaStringa(sender, "int. " & UI_GetStringaInterno(UI_Interno, UI_Subalterno,, UI_Codice), ", ")
	End Sub
	''' <summary>
	''' Resets sender and then appends the condominium, building and stair codes. The "ed. " and
	''' "sc. " pieces are never empty strings, so those prefixes appear even when a code is blank.
	''' </summary>
	Public Sub CalcolaCondominioEdificioScala_Corto(ByRef sender As Object)
		sender = ""
		sender = Txt_ConcatenaStringa(sender, Condominio_Codice, " - ")
		sender = Txt_ConcatenaStringa(sender, "ed. " & Edificio_Codice, ", ")
		sender = Txt_ConcatenaStringa(sender, "sc. " & Scala_Codice, ", ")
	End Sub
	''' <summary>
	''' Same construction as the short label, using names instead of codes.
	''' </summary>
	Public Sub CalcolaCondominioEdificioScala_Lungo(ByRef sender As Object)
		sender = ""
		sender = Txt_ConcatenaStringa(sender, Condominio_Nome, " - ")
		sender = Txt_ConcatenaStringa(sender, "ed. " & Edificio_Nome, ", ")
		sender = Txt_ConcatenaStringa(sender, "sc. " & Scala_Nome, ", ")
	End Sub
	Public Sub CalcolaRagioneSociale(ByRef sender As Object)
		sender = RagioneSociale
	End Sub
	''' <summary>
	''' Joins the name with the unit text from UI_GetStringaInterno using " - ".
	''' </summary>
	Public Sub CalcolaRagioneSocialeConInterno(ByRef sender As Object)
		sender = Txt_ConcatenaStringa(RagioneSociale, UI_GetStringaInterno(UI_Interno, UI_Subalterno,, UI_Codice), " - ")
	End Sub

	''' <summary>
	''' Resolves the share through the Id_Quota_Persona link field. GetQuotePersona collects this
	''' value from each row.
	''' </summary>
	Public Property LinkQuotaPersona As CQuotaPersona
		Get
			Return CType(CType(getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement, CQuotaPersona)
		End Get
		Set(value As CQuotaPersona)
			CType(getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement = value
		End Set
	End Property

	Public Property IdQuotaPersona() As Integer
		Get
			Return getCampo("Id_Quota_Persona").asInteger
		End Get
		Set(ByVal value As Integer)
			getCampo("Id_Quota_Persona").asInteger = value
		End Set
	End Property

	Public Property IdUI() As Integer
		Get
			Return getCampo("Id_UI").AsInteger
		End Get
		Set(ByVal value As Integer)
			getCampo("Id_UI").AsInteger = value
		End Set
	End Property

	''' <summary>
	''' Loads from MainDB when nothing is cached or the cached Id differs from IdUI, so changing
	''' IdUI triggers a reload on the next call.
	''' </summary>
	Public Function GetUI() As CUnitàImmobiliare

		If Not FunzioniFrameWorkMS.AssignedAndSet(mUI) OrElse mUI.Id <> IdUI Then
			mUI = DirectCast(MainDB.CaricaOggettoDaCampoNumerico(GetType(CUnitàImmobiliare), "id", IdUI, True), CUnitàImmobiliare)
		End If

		Return mUI
	End Function

	Public Property IdEsercizio() As Integer
		Get
			Return getCampo("Id_esercizio").AsInteger
		End Get
		Set(ByVal value As Integer)
			getCampo("Id_esercizio").AsInteger = value
		End Set
	End Property

	''' <summary>
	''' Same cache rule as GetUI, keyed on IdEsercizio.
	''' </summary>
	Public Function GetEsercizio() As CEsercizio

		If Not FunzioniFrameWorkMS.AssignedAndSet(mEsercizio) OrElse mEsercizio.Id <> IdEsercizio Then
			mEsercizio = DirectCast(MainDB.CaricaOggettoDaCampoNumerico(GetType(CEsercizio), "id", IdEsercizio, True), CEsercizio)
		End If

		Return mEsercizio
	End Function

	Public Property IdAnagrafica() As Integer
		Get
			Return getCampo("Id_Anagrafica").AsInteger
		End Get
		Set(ByVal value As Integer)
			getCampo("Id_Anagrafica").AsInteger = value
		End Set
	End Property

	''' <summary>
	''' Same cache rule as GetUI, keyed on IdAnagrafica.
	''' </summary>
	Public Function GetAnagrafica() As CAnagrafica

		If Not FunzioniFrameWorkMS.AssignedAndSet(mAnagrafica) OrElse mAnagrafica.Id <> IdAnagrafica Then
			mAnagrafica = DirectCast(MainDB.CaricaOggettoDaCampoNumerico(GetType(CAnagrafica), "id", IdAnagrafica, True), CAnagrafica)
		End If

		Return mAnagrafica
	End Function

	Public Property Percentuale() As Double
		Get
			Return getCampo("Percentuale").asDouble
		End Get
		Set(ByVal value As Double)
			getCampo("Percentuale").asDouble = value
		End Set
	End Property

	Public Property DataInizio() As Date
		Get
			Return getCampo("Data_Inizio").asDateTime
		End Get
		Set(ByVal value As Date)
			getCampo("Data_Inizio").asDateTime = value
		End Set
	End Property

	Public Property DataFine() As Date
		Get
			Return getCampo("Data_Fine").asDateTime
		End Get
		Set(ByVal value As Date)
			getCampo("Data_Fine").asDateTime = value
		End Set
	End Property

	Public Property Esercizio_DataFine() As Date
		Get
			Return getCampo("Esercizio_Data_Fine").AsDateTime
		End Get
		Set(ByVal value As Date)
			getCampo("Esercizio_Data_Fine").AsDateTime = value
		End Set
	End Property

	Public Property RagioneSociale() As String
		Get
			Return getCampo("Ragione_Sociale").AsString
		End Get
		Set(ByVal value As String)
			getCampo("Ragione_Sociale").AsString = value
		End Set
	End Property

	Public Property Ruolo_Valore() As String
		Get
			Return getCampo("ruolo_valore").AsString
		End Get
		Set(ByVal value As String)
			getCampo("ruolo_valore").AsString = value
		End Set
	End Property

	Public Property Ruolo_DescrizioneBreve() As String
		Get
			Return getCampo("Ruolo_Descrizione_Breve").AsString
		End Get
		Set(ByVal value As String)
			getCampo("Ruolo_Descrizione_Breve").AsString = value
		End Set
	End Property

End Class

''' <summary>
''' Row holding only an Id_UI link field. LinkUI reads and writes the linked CUnitàImmobiliare
''' through it.
''' </summary>
Public Class CMini_UIPerRipartizione
	Inherits CMiniBase_Dettaglio

	Public Sub New()
		MyBase.new

		ElencoCampi.CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare))

	End Sub

	Public Property LinkUI() As CUnitàImmobiliare
		Get
			Return CType(CType(getCampo("Id_UI"), CPerLinkField).LinkedElement, CUnitàImmobiliare)
		End Get
		Set(ByVal value As CUnitàImmobiliare)
			CType(getCampo("Id_UI"), CPerLinkField).LinkedElement = value
		End Set
	End Property

End Class
