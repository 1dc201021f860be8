' Holds the filter for a list of payment dispositions and loads the rows that match it. The stored
' fields give an execution date range and a flag for unconfirmed payments only, and Condomini can
' limit the condomini searched. GetDettagli turns all of these into one SQL query and caches the
' loaded CBonificiTelematici_Dettaglio rows in mDettagli until a reload is requested.
' GetRegistrazioni and GetCondominio then work on those rows and on the selected condomini.
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniEStampeBralaTix

Class CBonificiTelematici
	Inherits CVirtualElement

	''' <summary>
	''' Cached result of GetDettagli, which Dettagli returns without reloading.
	''' </summary>
	Private mDettagli As CPerDetails
	''' <summary>
	''' Condomini the query is limited to. An empty collection means no limit.
	''' </summary>
	Private mCondomini As CPerCollection

	Sub New()
		MyBase.New()


		Me.ElencoCampi.CreaEAggiungiCampo("Data_Esecuzione_Inizio", PerFieldType.ftDateTime)
		Me.ElencoCampi.CreaEAggiungiCampo("Data_Esecuzione_Fine", PerFieldType.ftDateTime)

		' ftStrBool stores the flag as a one-character string with default "S", and
		' SoloDaConfermare reads it back as a Boolean.
		Me.ElencoCampi.CreaEAggiungiCampo("Solo_Da_Confermare", PerFieldType.ftStrBool, 1, False, True, "S")
	End Sub

	Public Function GetCondominio() As CCondominio
		Dim vRis As CCondominio
		' Returns a condominio only when exactly one is selected. Zero or several give Nothing.
		If Me.Condomini.Count = 1 Then
			vRis = Me.Condomini(0)
		Else
			vRis = Nothing
		End If
		Return vRis
	End Function

	Public Function GetRegistrazioni(ByRef pDettagli As CPerCollection) As CPerCollection
		Dim vRis As CPerCollection
		Dim vDettaglio As CBonificiTelematici_Dettaglio

		vRis = New CPerCollection(GetType(CRegistrazioneContabile))

		' Each detail contributes the registrations of its linked disposizione, and these are
		' merged as subcollections into one CRegistrazioneContabile collection.
		For Each vDettaglio In pDettagli
			vRis.AggiungiSottoCollezione(vDettaglio.LinkDisposizione10.GetRegistrazioni(True, True))

		Next

		Return vRis
	End Function

	Public Property SoloDaConfermare() As Boolean
		Get
			Return Me.getCampo("Solo_Da_Confermare").GetControlValueBooleanoValido
		End Get
		Set(ByVal value As Boolean)
			Me.getCampo("Solo_Da_Confermare").AsBoolean = value
		End Set
	End Property


	Public Property DataEsecuzione_Inizio() As Date
		Get
			Return Me.getCampo("Data_Esecuzione_Inizio").GetControlValueValido
		End Get
		Set(ByVal value As Date)
			Me.getCampo("Data_Esecuzione_Inizio").AsDateTime = value
		End Set
	End Property

	Public Property DataEsecuzione_Fine() As Date
		Get
			Return Me.getCampo("Data_Esecuzione_Fine").GetControlValueValido
		End Get
		Set(ByVal value As Date)
			Me.getCampo("Data_Esecuzione_Fine").AsDateTime = value
		End Set
	End Property

	Public Overloads Overrides Sub Annulla(ByVal vSender As Object)
		' Closes the form through MainController and does not call the base cancel logic.
		MainController.ChiudiForm(Me, 2)
	End Sub

	''' <summary>
	''' Empty override, so the base closing logic is not run for this element.
	''' </summary>
	Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)
	End Sub

	Friend Shadows Function GetDettagli(Optional ByVal pRicarica As Boolean = False, Optional ByVal pOrdinamento As eTipoOrdinamento = eTipoOrdinamento.eTO_Data) As CPerDetails
		Dim vRicalcola As Boolean
		' The flag is computed before Carica, so a first call with mDettagli still unassigned runs
		' the query even without pRicarica.
		vRicalcola = Not Assigned(mDettagli) Or pRicarica
		ElencoDettagli.Carica(mDettagli, GetType(CBonificiTelematici_Dettaglio), True)
		If vRicalcola Then
			Dim vStr As String
			mDettagli.MultiSelezione = True

			vStr = "Select " & _
							" DisposizioneDieci.id as id_disposizione_10," & _
							" DisposizioneDieci.importo," & _
							" DisposizioneDieci.data_esecuzione," & _
							" qry_pagamenti.min_confermato as confermato," & _
							" FlussiDisposizioniPagamenti.data_creazione as data_flusso," & _
							" FlussiDisposizioniPagamenti.descrizione as riferimento_flusso," & _
							" qry_pagamenti.codice_condominio," & _
							" qry_pagamenti.nome_condominio"
			vStr = vStr & " From" & _
						  " FlussiDisposizioniPagamenti," & _
						  " disposizionipagamento," & _
						  " DisposizioneDieci,"

			Dim vQueryqry_pagamentiInn As String
			' qry_pagamenti pairs each non-cancelled disposizione with the condominio of the
			' accounting entries whose payments it mentions.
			vQueryqry_pagamentiInn = "(Select qry.id As id_disposizione_dieci, min (qry_pag.confermato) As min_confermato, " & _
																" condomini.posizione As posizione_condominio," & _
																" Condomini.codice As codice_condominio, Condomini.nome As nome_condominio" & _
																" From" & _
																" (Select Id, sys_short_desc As testo From disposizionedieci" & _
																" Where data_annullamento Is null"

			If DataEsecuzione_Inizio <> Nothing Then
				vQueryqry_pagamentiInn = vQueryqry_pagamentiInn & _
																 " And (DisposizioneDieci.data_esecuzione >= " & MainDB.SqlDate(DataEsecuzione_Inizio) & ")"
			End If
			' testopag wraps a payment id in a LIKE pattern: id 57 gives '%x57x%', so the join
			' below matches disposizioni whose sys_short_desc contains x57x.
			vQueryqry_pagamentiInn = vQueryqry_pagamentiInn & _
															 " ) As qry," & _
															 " (select id, id_registrazione_contabile, confermato, '%x' " & MainDB.SqlConcat & " registrazionicontabilipagamenti.id " & MainDB.SqlConcat & " 'x%' as testopag" & _
															 " From registrazionicontabilipagamenti" & _
															 " Where (id <> 0)"
			' When SoloDaConfermare is set, only payments with confermato 'N' are kept.
			If SoloDaConfermare Then
				vQueryqry_pagamentiInn = vQueryqry_pagamentiInn & _
																  " And (confermato ='N')"
			End If
			If DataEsecuzione_Inizio <> Nothing Then
				vQueryqry_pagamentiInn = vQueryqry_pagamentiInn & _
																 " And (data_scadenza >= " & MainDB.SqlDate(DataEsecuzione_Inizio) & ")"
			End If
			vQueryqry_pagamentiInn = vQueryqry_pagamentiInn & _
															 " ) As qry_pag," & _
															 " registrazionicontabili, esercizi, Condomini" & _
															 " where" & _
															 " (qry.testo Like qry_pag.testopag)" & _
															 " And (qry_pag.id_registrazione_contabile = registrazionicontabili.id)" & _
															 " And (registrazionicontabili.id_esercizio = esercizi.id)" & _
															 " And (esercizi.id_condominio = condomini.id)"
			' ListaValoriSeparati builds the comma-separated Id list for IN. With no condomini
			' selected, the filter is skipped and all condomini are included.
			If Me.Condomini.Count > 0 Then
				vQueryqry_pagamentiInn = vQueryqry_pagamentiInn & _
																 " And (condomini.id In (" & Me.Condomini.ListaValoriSeparati("Id",, "", "", , ", ") & "))"
			End If

			' Grouping by disposizione and condominio with MIN(confermato) yields one confirmation
			' value per pair, even when several payments match.
			vQueryqry_pagamentiInn = vQueryqry_pagamentiInn & _
															 " Group by qry.id, Condomini.posizione, Condomini.codice, Condomini.nome" & _
															 ") as qry_pagamenti"

			vStr = vStr & vQueryqry_pagamentiInn

			' id_testa holds the parent key as the disposizionepagamento id followed by
			' '-CDisposizionePagamento', so id 12 must match '12-CDisposizionePagamento'.
			vStr = vStr & " Where " & _
						  " (FlussiDisposizioniPagamenti.id = disposizionipagamento.id_flusso)" & _
						  " And (DisposizioneDieci.id = qry_pagamenti.id_disposizione_dieci)" & _
						  " and (disposizionipagamento.id " & MainDB.SqlConcat & "'-CDisposizionePagamento' = DisposizioneDieci.id_testa)"

			' An unset date (Nothing) leaves that side of the range open.
			If DataEsecuzione_Inizio <> Nothing Then
				vStr = vStr & " And (DisposizioneDieci.data_esecuzione >= " & MainDB.SqlDate(DataEsecuzione_Inizio) & ")"
			End If
			If DataEsecuzione_Fine <> Nothing Then
				vStr = vStr & " And (DisposizioneDieci.data_esecuzione <= " & MainDB.SqlDate(DataEsecuzione_Fine) & ")"
			End If

			vStr = vStr & " ORDER BY"
			' Each branch ends with a comma because the flow description and the disposizione id
			' are always appended as the final tie-breakers.
			If pOrdinamento = eTipoOrdinamento.eTO_Codice Then
				vStr = vStr & " qry_pagamenti.Posizione_condominio,"
				vStr = vStr & " qry_pagamenti.nome_condominio,"

				vStr = vStr & " DisposizioneDieci.Data_esecuzione DESC,"
			ElseIf pOrdinamento = eTipoOrdinamento.eTO_Data Then
				vStr = vStr & " DisposizioneDieci.Data_esecuzione DESC,"
				vStr = vStr & " qry_pagamenti.Posizione_condominio,"
				vStr = vStr & " qry_pagamenti.nome_condominio,"
			ElseIf pOrdinamento = eTipoOrdinamento.eTO_NumeroRiferimento Then
				vStr = vStr & " FlussiDisposizioniPagamenti.Data_creazione DESC,"
				vStr = vStr & " FlussiDisposizioniPagamenti.id,"
				vStr = vStr & " DisposizioneDieci.Data_esecuzione DESC,"
				vStr = vStr & " qry_pagamenti.Posizione_condominio,"
				vStr = vStr & " qry_pagamenti.nome_condominio,"

			Else
				vStr = vStr & " DisposizioneDieci.Data_esecuzione DESC,"
			End If

			vStr = vStr & " FlussiDisposizioniPagamenti.descrizione," & _
												" DisposizioneDieci.id"


			' Rows are loaded into the existing mDettagli as CBonificiTelematici_Dettaglio
			' elements.
			mDettagli.CaricaDaQuery(vStr,, MainDB, GetType(CBonificiTelematici_Dettaglio),, True)

		End If
		Return mDettagli
	End Function


	Public Property Condomini() As CPerCollection
		Get
			' The collection is created lazily, so Count checks never meet Nothing. Setting it to
			' Nothing only yields a new empty collection on the next read.
			If mCondomini Is Nothing Then mCondomini = New CPerCollection(GetType(CCondominio))
			Return mCondomini
		End Get
		Set(ByVal value As CPerCollection)
			mCondomini = value
		End Set
	End Property


	Public ReadOnly Property Dettagli As CPerDetails
		Get
			' Uses the cached list. Call GetDettagli(True) to run the query again after changing
			' the filters.
			Return Me.GetDettagli()
		End Get
	End Property

	Public Overloads Overrides Sub DoLoadDetails(ByVal vSender As Object)
		MyBase.DoLoadDetails(vSender)
		Dim vColDet As CPerCollDetails
		vColDet = vSender
		Dim vJoins As New CPerListaJoins
		' Detail rows link to this element through their Id_Bonifici field, which must match this
		' element's Id.
		vJoins.Add(New CPerJoin("Id_Bonifici", Me.getCampo("Id"), , , ))

		' Automatic loading is turned off for this detail collection.
		vColDet.AggiungiDettagli(0, 0, GetType(CBonificiTelematici_Dettaglio), vJoins, "Dettagli", False).AutoCaricamento = False

	End Sub

End Class
