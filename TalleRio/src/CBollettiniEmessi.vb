' Describes a search over issued payment slips and loads the rows that match it. The constructor
' declares persisted fields for the origin, date ranges, codes and flags, and typed properties
' read and write those fields. The collections Nominativi, Condomini, Esercizi and Stati hold
' further filters. GetDettagli turns all these filters into one SQL query over flow dispositions,
' barcode rates and their details. For origin PPA it then fills payment data parsed from each
' row's SysUtils text and filters and sorts the rows in memory. CacheDisposizioni and
' CacheRegistrazioni call back into GetDettagli and rely on its rows being already loaded.
Imports MessaggiTrayGeco
Public Class CBollettiniEmessi
	Inherits CVirtualElement

	Public Sub New()
		MyBase.New

		' Declares the persisted fields. The properties below look each one up by these exact
		' names, so a rename must be made in both places.
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Origine", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "OrigineBarcode")
		ElencoCampi.CreaEAggiungiCampo ("Scadenza_Dal", PerFieldType.ftDateTime) 
		ElencoCampi.CreaEAggiungiCampo ("Scadenza_Al", PerFieldType.ftDateTime) 
		ElencoCampi.CreaEAggiungiCampo ("Pagati_Dal", PerFieldType.ftDateTime) 
		ElencoCampi.CreaEAggiungiCampo ("Pagati_Al", PerFieldType.ftDateTime) 
		ElencoCampi.CreaEAggiungiCampo ("Riversati_Dal", PerFieldType.ftDateTime) 
		ElencoCampi.CreaEAggiungiCampo ("Riversati_Al", PerFieldType.ftDateTime) 
		ElencoCampi.CreaEAggiungiCampo ("Codice_Riversamento", PerFieldType.ftString,MainDB.MaxStringLength()) 
		ElencoCampi.CreaEAggiungiCampo ("Codice_Bollettino", PerFieldType.ftString,MainDB.MaxStringLength()) 
		ElencoCampi.CreaEAggiungiCampo("Escludi_Flussi_Non_Ancora_Inviati", PerFieldType.ftBoolean, 1, False, True, True)
        ElencoCampi.CreaEAggiungiCampo("Pronti_Da_Registrare", PerFieldType.ftBoolean, 1, False, True, True)
		ElencoCampi.CreaEAggiungiCampo("Attivi", PerFieldType.ftBoolean, 1, False, True, True)

	End Sub

	''' <summary>
	''' Each property reads its field through GetControlValueValido and writes it through the typed
	''' accessor. GetDettagli reads these values each time it builds the query.
	''' </summary>
	Public Property ProntiDaRegistrare As Boolean
		Get
			Return CType(getCampo("Pronti_Da_Registrare").GetControlValueValido, Boolean)
		End Get
		Set(ByVal value As Boolean)
			getCampo("Pronti_Da_Registrare").asBoolean = value
		End Set
	End Property
    Public Property EscludiFlussiNonAncoraInviati As Boolean
        Get
            Return CType(getCampo("Escludi_Flussi_Non_Ancora_Inviati").GetControlValueValido, Boolean)
        End Get
        Set(ByVal value As Boolean)
            getCampo("Escludi_Flussi_Non_Ancora_Inviati").asBoolean = value
        End Set
    End Property
	Public Property Attivi As Boolean
		Get
			Return CType(getCampo("Attivi").GetControlValueValido, Boolean)
		End Get
		Set(ByVal value As Boolean)
			getCampo("Attivi").asBoolean = value
		End Set
	End Property

	''' <summary>
	''' The origin catalogue entry. Its Id goes into the query, and a Valore of "PPA" switches on
	''' the SysUtils-based handling in GetDettagli.
	''' </summary>
	Public Property LinkOrigine As CCatalogo
		Get
			Return CType((CType(getCampo("Id_Origine"), CPerLinkField)).LinkedElement, CCatalogo)
		End Get
		Set(ByVal value As CCatalogo)
			CType(getCampo("Id_Origine"), CPerLinkField).LinkedElement = value
		End Set
	End Property

	Private mEsercizi As CPerCollection
	''' <summary>
	''' Created empty on first read. An empty collection adds no condition on exercises to the
	''' query.
	''' </summary>
	Public Property Esercizi As CPerCollection
		Get
			If mEsercizi Is Nothing Then
				mEsercizi = New CPerCollection(GetType(CEsercizio), Nothing, Nothing)
			End If
			Return mEsercizi
		End Get
		Set(ByVal value As CPerCollection)
			mEsercizi = value
		End Set
	End Property

	Private mNominativi As CPerCollection
	Public Property Nominativi As CPerCollection
		Get
			If mNominativi Is Nothing Then
				mNominativi = New CPerCollection(GetType(CAnagrafica), Nothing, Nothing)
			End If
			Return mNominativi
		End Get
		Set(ByVal value As CPerCollection)
			mNominativi = value
		End Set
	End Property


	Public Property CodiceRiversamento As String
		Get
			Return CStr(getCampo("Codice_Riversamento").GetControlValueValido)
		End Get
		Set(value As String)
			getCampo("Codice_Riversamento").asString = value
		End Set
	End Property
	
	Public Property CodiceBollettino As String
		Get
			Return CStr(getCampo("Codice_Bollettino").GetControlValueValido)
		End Get
		Set(value As String)
			getCampo("Codice_Bollettino").asString = value
		End Set
	End Property
	
	''' <summary>
	''' A value of Date.MinValue means this bound is unset. Either bound of a range may be given
	''' alone.
	''' </summary>
	Public Property ScadenzaDal As Date
		Get
			Return CType(getCampo("Scadenza_Dal").GetControlValueValido, Date)
		End Get
		Set (ByVal value As DateTime)
			getCampo("Scadenza_Dal").asDateTime = value
		End Set
	End Property
	Public Property ScadenzaAl As Date
		Get
			Return CType(getCampo("Scadenza_Al").GetControlValueValido, Date)
		End Get
		Set (ByVal value As DateTime)
			getCampo("Scadenza_Al").asDateTime = value
		End Set
	End Property
	Public Property PagatiDal As Date
		Get
			Return CType(getCampo("Pagati_Dal").GetControlValueValido, Date)
		End Get
		Set (ByVal value As DateTime)
			getCampo("Pagati_Dal").asDateTime = value
		End Set
	End Property
	Public Property PagatiAl As Date
		Get
			Return CType(getCampo("Pagati_Al").GetControlValueValido, Date)
		End Get
		Set (ByVal value As DateTime)
			getCampo("Pagati_Al").asDateTime = value
		End Set
	End Property
    Public Property RiversatiDal As Date
        Get
            Return CType(getCampo("Riversati_Dal").GetControlValueValido, Date)
        End Get
        Set(ByVal value As DateTime)
            getCampo("Riversati_Dal").asDateTime = value
        End Set
    End Property
    Public Property RiversatiAl As Date
        Get
            Return CType(getCampo("Riversati_Al").GetControlValueValido, Date)
        End Get
        Set(ByVal value As DateTime)
            getCampo("Riversati_Al").asDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Cancelling closes the form through the main controller as a menu-opened form.
    ''' </summary>
    Public Overrides Sub Annulla(vSender As Object)
		MainController.ChiudiForm(Me, eTipoApertura.VoceMenu)
	End Sub

	Public Overrides Sub DoChiudiMaschera(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
	End Sub


	''' <summary>
	''' Returns the single condominium when Condomini holds exactly one. Otherwise, including when
	''' it is empty, it returns Nothing.
	''' </summary>
	Public Function GetCondominio() As CCondominio
		If Condomini.Count = 1 Then
			Return CType(Condomini(0), CCondominio)
		Else
			Return Nothing
		End If
	End Function


	''' <summary>
	''' Rows are queried only on the first call or when pRicarica is True. Otherwise the rows
	''' already in mDettagli are returned unchanged, so filter changes take effect only after a
	''' reload. pOrdinamento shapes the ORDER BY and, for payment-date orderings, the in-memory
	''' sort.
	''' </summary>
	Friend Function GetDettagli(Optional ByVal pRicarica As Boolean = False, Optional ByVal pOrdinamento As eTipoOrdinamento = eTipoOrdinamento.eTO_Condominio) As CPerDetails
		Dim mSys As String = ""
		' Computed before the Carica call below, so it reflects whether rows already existed on
		' entry.
		Dim CaricaBollettini As Boolean =Not Assigned(mDettagli) Or pRicarica

		ElencoDettagli.Carica(mDettagli, GetType(CBollettiniEmessi_Dettaglio), True)

		If caricabollettini Then

			Dim vOrigine As CCatalogo = LinkOrigine
			Dim QRY As String

			QRY = "Select distinct FlussiTelematiciDisposizioni.id as Id_Bollettino,"
			QRY += " FlussiTelematiciDisposizioni.id as id,"

			QRY += " Condomini.Nome as Nome_Condominio,"
			QRY += " Condomini.Codice as Codice_Condominio,"
			QRY += " Esercizi.Nome as Esercizio_NomeBreve,"

			QRY += " FlussiTelematici.Descrizione as Descrizione_Flusso,"
			QRY += " FlussiTelematici.id as Id_Flusso,"

			' Data_Pagamento and Data_Riversamento leave the query as the constant Date.MinValue.
			' For origin PPA the real values are set afterwards from SysUtils, so ordering by
			' Data_Pagamento in SQL does not change the row order.
			QRY += " " & MainDB.SqlDate(Date.MinValue) & " as Data_Pagamento,"
			QRY += " " & MainDB.SqlDate(Date.MinValue) & " as Data_Riversamento,"

			QRY += " FlussiTelematici.SysUtils as SysUtils_Flusso,"


			QRY += " Barcoderate.scadenza as Data_Scadenza,"
			QRY += " Barcoderate.causale as Descrizione,"
			QRY += " Barcoderate.Barcode,"
			QRY += " CatalogoOrigine.Valore as Valore_Origine,"
			QRY += " CatalogoOrigine.Descrizione as Descrizione_Origine,"

			QRY += " flussitelematicidisposizioni.Id as Id_Bollettino,"

			QRY += " flussitelematicidisposizioni.Id as Id_Disposizione_AsInteger,"
			QRY += " flussitelematicidisposizioni.SysUtils as SysUtils,"
			QRY += " Anagrafica.Ragione_Sociale,"
			QRY += " Anagrafica.Id as Id_Anagrafica,"


			' Each disposition row carries the total of its rate detail amounts. That is why every
			' other selected column appears in the Group By.
			QRY += " sum (Barcoderatedettagli.importo) as importo"

			QRY += " from FlussiTelematiciDisposizioni,"
			QRY += " Barcoderate,"
			QRY += " Barcoderatedettagli,"
			QRY += " FlussiTelematici,"
			QRY += " FlussiTelematiciGruppi,"
			QRY += " GruppiRate,"
			QRY += " condomini,"
			QRY += " Esercizi,"
			QRY += " anagrafica,"
			QRY += " Catalogo as CatalogoOrigine"

			QRY += " Where"
			QRY += " (flussitelematicidisposizioni.id_barcode = Barcoderate.Id)"
			QRY += " And (Barcoderatedettagli.id_barcode_rata = Barcoderate.Id)"
			QRY += " And (Barcoderatedettagli.id_gruppo_rate = gruppirate.Id)"
			QRY += " And (gruppirate.id_esercizio = esercizi.Id)"
			QRY += " And (flussitelematicidisposizioni.Id_Gruppo = FlussiTelematiciGruppi.Id)"
			QRY += " And (FlussiTelematiciGruppi.Id_Flusso = FlussiTelematici.Id)"
			QRY += " And (FlussiTelematici.Id_Origine = CatalogoOrigine.Id)"
			QRY += " And (CatalogoOrigine.Id = " & LinkOrigine.Id & ")"
			QRY += " And (flussitelematicidisposizioni.id_condominio = condomini.Id)"
			QRY += " And (flussitelematicidisposizioni.id_anagrafica = anagrafica.Id)"
			QRY += " And (esercizi.id_condominio = condomini.id)"

			' Keeps only flows whose SysUtils text contains PPASubmissionID.
			If EscludiFlussiNonAncoraInviati Then
				mSys = "PPASubmissionID"
				QRY += " And (FlussiTelematici.SysUtils like " & MainDB.SqlString("%" & mSys & "%") & ")"
			End If

			' Requires an active condominium that is not ceded and an active exercise.
			If Attivi Then
				QRY += " And (Condomini.Attivo = 'S')"
				QRY += " And (Condomini.Ceduto = 'N')"
				QRY += " And (Esercizi.Attivo = 'S')"
			End If

			' An empty list adds no condition. Ids are joined with ", ", so ids 4 and 7 give "in
			' (4, 7)".
			If Nominativi.Count > 0 Then
				QRY += " And (FlussiTelematiciDisposizioni.id_anagrafica in (" & Nominativi.ListaValoriSeparati("Id", False, "", "", False, ", ") & "))"
			End If
			If Condomini.Count > 0 Then
				QRY += " And (FlussiTelematiciDisposizioni.id_condominio in (" & Condomini.ListaValoriSeparati("Id", False, "", "", False, ", ") & "))"
			End If
			If Esercizi.Count > 0 Then
				QRY += " And (GruppiRate.id_esercizio in (" & Esercizi.ListaValoriSeparati("Id", False, "", "", False, ", ") & "))"
			End If
			If ScadenzaDal <> Date.MinValue Then
				QRY += " And (Barcoderate.scadenza >= " & MainDB.SqlDate(ScadenzaDal) & ")"
			End If
			If ScadenzaAl <> Date.MinValue Then
				QRY += " And (Barcoderate.scadenza <= " & MainDB.SqlDate(ScadenzaAl) & ")"
			End If


			Dim wStato As eFlussoTelematicoStatoDisposizionePagoPA
			mSys = ""
			' The selected states are ORed together. For example, states 1 and 3 give two LIKE
			' tests, one on "%StatoPagoPA=1%" and one on "%StatoPagoPA=3%", and a row passes if
			' either matches. An empty Stati adds nothing.
			For Each wStato In Stati
				mSys = Txt_ConcatenaStringa(mSys, "(FlussiTelematicidisposizioni.SysUtils like " & MainDB.SqlString("%" & "StatoPagoPA=" & CInt(wStato) & "%") & ")", " OR ")
			Next
			If mSys <> "" Then
				QRY += " And (" & mSys & ")"
			End If

			' Payment and remittance dates live inside SysUtils, so SQL can only require the key
			' to be present. The actual range check happens on the loaded rows.
			If PagatiDal <> Date.MinValue OrElse PagatiAl <> Date.MinValue Then
				mSys = "PPADataPagamento"
				QRY += " And (FlussiTelematiciDisposizioni.SysUtils like " & MainDB.SqlString("%" & mSys & "%") & ")"
			End If

			If RiversatiDal <> Date.MinValue OrElse RiversatiAl <> Date.MinValue Then
				mSys = "PPADataRiversamento"
				QRY += " And (FlussiTelematiciDisposizioni.SysUtils like " & MainDB.SqlString("%" & mSys & "%") & ")"
			End If


			mSys = ""
			' The slip code is first brought with "0" to the length the flow manager gives for
			' this origin, then compared case-insensitively. Without a set origin it is used as
			' typed, and a debugger break fires when debugging.
			If CodiceBollettino <> "" Then
				If  AssignedAndSet( vOrigine) Then
					mSys = Txt_Fill(CodiceBollettino, "0", MainGestoreFlussiTelematici.GetLunghezzaCodiceBollettino(MainGestoreFlussiTelematici.GetEnumOrigine(vOrigine)), True, True)
				Else
				    If MainController.IsDebugging then System.Diagnostics.Debugger.Break()
				    mSys = CodiceBollettino
				End If
			End If
			If mSys <> "" Then
				QRY += " And (" & MainDB.SqlLower() & "(FlussiTelematiciDisposizioni.Codice_Bollettino) = " & MainDB.SqlString(mSys).ToLower & ")"
			End If

			
			mSys = ""
			
			
			' With ProntiDaRegistrare set and no remittance code, mSys becomes just
			' "PPACodiceRiversamento=", so only dispositions whose SysUtils holds that key pass. A
			' code such as 123 is first brought to 18 characters with "0" and lower-cased. For
			' other origins no condition is added.
			If CodiceRiversamento <> "" OrElse ProntiDaRegistrare Then
				If vOrigine.Valore = "PPA" Then

					mSys = ""
					If CodiceRiversamento <> "" Then mSys = Txt_Fill(CodiceRiversamento, "0", 18, True, True)
					mSys = "PPACodiceRiversamento="  & mSys.ToLower
					QRY += " And (FlussiTelematiciDisposizioni.SysUtils like " & MainDB.SqlString("%" & mSys & "%") & ")"
				else
				    If MainController.IsDebugging then System.Diagnostics.Debugger.Break()
				End If
			End If
			If mSys <> "" Then
				QRY += " And (FlussiTelematiciDisposizioni.SysUtils like " & MainDB.SqlString("%" & mSys & "%") & ")"
			End If
			QRY += " Group By"
			QRY += " FlussiTelematiciDisposizioni.id,"
			QRY += " FlussiTelematici.Descrizione,"
			QRY += " Data_Pagamento,"
			QRY += " FlussiTelematici.SysUtils,"
			QRY += " Barcoderate.scadenza,"
			QRY += " Barcoderate.causale,"
			QRY += " Barcoderate.Barcode,"
			QRY += " CatalogoOrigine.Valore,"
			QRY += " CatalogoOrigine.Descrizione,"
			QRY += " flussitelematicidisposizioni.Id,"
			QRY += " flussitelematicidisposizioni.SysUtils,"

			QRY += " Id_Disposizione_AsInteger,"
			QRY += " Anagrafica.Ragione_Sociale,"
			QRY += " Anagrafica.Id,"
			QRY += " flussitelematici.id,"
			QRY += " Esercizi.Nome,"
			QRY += " condomini.nome,"
			QRY += " condomini.codice"
			QRY += " Order By"
			' eTO_DataPagamento and eTO_Conto both lead with the constant Data_Pagamento column,
			' so SQL effectively orders them by due date and flow description. The in-memory sort
			' below then imposes payment-date order.
			If pOrdinamento = eTipoOrdinamento.eTO_DataPagamento Then
				QRY += " Data_Pagamento,"
			ElseIf pOrdinamento = eTipoOrdinamento.eTO_Conto Then
				QRY += " Data_Pagamento,"
			ElseIf pOrdinamento = eTipoOrdinamento.eTO_Condominio Then
				QRY += " condomini.codice,"
				QRY += " condomini.nome,"

			ElseIf pOrdinamento = eTipoOrdinamento.eTO_Nominativo Then
				QRY += " anagrafica.ragione_sociale,"
				QRY += " anagrafica.id,"
			End If
			QRY += " Barcoderate.scadenza,"
			QRY += " FlussiTelematici.Descrizione" 
			mDettagli.CaricaDaQuery(QRY, False, MainDB, GetType(CBollettiniEmessi_Dettaglio))

			' Computed before any row is removed, so the registrations cover every queried slip.
			' CacheDisposizioni calls GetDettagli again, but mDettagli is already set and
			' pRicarica is False, so that nested call returns these rows instead of querying
			' again.
			Dim vCache_RegistrazioniContabili As CPerCollection = CacheRegistrazioni(CacheDisposizioni())

			If LinkOrigine.Valore = "PPA" Then
				Dim dett As CBollettiniEmessi_Dettaglio
				For Each dett In mDettagli
				    ' These four values are parsed from each row's own SysUtils text. The date
				    ' filters below depend on them.
				    dett.DataPagamento = MainGestoreFlussiTelematici.GetDataPagamentoPagoPA_DaSysUtils(dett.SysUtils)
			        dett.DataRiversamento = MainGestoreFlussiTelematici.GetDataRiversamentoPagoPA_DaSysUtils(dett.SysUtils)
			        dett.Stato = MainGestoreFlussiTelematici.GetStatoPagoPA_DaSysUtils(dett.SysUtils)
			        dett.CodiceRiversamento = MainGestoreFlussiTelematici.GetCodiceRiversamentoPagoPA_DaSysUtils(dett.SysUtils)
				Next

				Dim idx As Integer

				' Walks from the end so that removing a row does not shift the rows still to
				' visit. Continue For keeps a row from being removed twice.
				For idx = (mDettagli.Count - 1) to 0 step -1
					dett = CType(mDettagli(idx), CBollettiniEmessi_Dettaglio)

					If PagatiDal <> Date.MinValue OrElse PagatiAl <> Date.MinValue Then
						' Each payment date is treated as a one-day span. A zero overlap with
						' PagatiDal–PagatiAl drops the row.
						If Data_GiorniSovrapposti(dett.DataPagamento, dett.DataPagamento, PagatiDal, PagatiAl, Nothing, Nothing) = 0 Then
							'rimuovi bollettino
							mDettagli.Remove(dett)
							Continue For
						End If
					End If

					If RiversatiDal <> Date.MinValue OrElse RiversatiAl <> Date.MinValue Then
						If Data_GiorniSovrapposti(dett.DataRiversamento, dett.DataRiversamento, RiversatiDal, RiversatiAl, Nothing, Nothing) = 0 Then
							'rimuovi bollettino
							mDettagli.Remove(dett)
							Continue For
						End If
					End If

					' Drops rows whose barcode already has accounting registrations in the cache,
					' leaving only slips still to be registered.
					If ProntiDaRegistrare AndAlso PagoPA_GetRegistrazioniDaBarcode(dett.Barcode, vCache_RegistrazioniContabili).Count > 0 Then
						mDettagli.Remove(dett)
					End If
				Next

				' The payment date is known only now, read from SysUtils, so the query could not order by
				' it: the rows are ordered here, keeping the query's order among slips paid on the same day.
				If pOrdinamento = eTipoOrdinamento.eTO_DataPagamento OrElse pOrdinamento = eTipoOrdinamento.eTO_Conto Then
					Dim vPerData As New CPerElementItemComparer("Data_Pagamento", SortOrder.Ascending, eCPerElementCompareType.Data)
					' Records each row's position after filtering as 0, 1, 2 and so on.
					Dim vOrdineQuery As New Dictionary(Of CPerElement, Integer)
					For Each vDettaglio As CPerElement In mDettagli
						vOrdineQuery.Add(vDettaglio, vOrdineQuery.Count)
					Next
					' Compares rows by Data_Pagamento first. On a tie, for example rows at
					' positions 2 and 5 with the same date, the one at position 2 comes first.
					mDettagli.Sort(Comparer(Of CPerElement).Create(Function(x, y) If(vPerData.Compare(x, y) <> 0, vPerData.Compare(x, y), vOrdineQuery(x).CompareTo(vOrdineQuery(y)))))
				End If
			End If
		End If

		Return mDettagli

	End Function


	''' <summary>
	''' Collects the slip code of each disposition, taken from pDisposizioni or loaded through
	''' CacheDisposizioni. It then fetches the accounting registrations whose Barcode matches one of
	''' those codes.
	''' </summary>
	Public Function CacheRegistrazioni(Optional pDisposizioni As CPerCollection = Nothing) As CPerCollection
		Dim vCache_Bollettini As CPerCollection = pDisposizioni
		If vCache_Bollettini Is Nothing Then
			vCache_Bollettini = CacheDisposizioni()
		End If

		Dim mDisp As CFlussoTelematicoPagoPA_Disposizione
		Dim mListaBarcodes As New List(Of String)
		For Each mDisp In vCache_Bollettini
			mListaBarcodes.Add(mDisp.CodiceBollettino)
		Next
		Return Cache_GetOggettiDaCampoStringa(New CRegistrazioneContabile, mListaBarcodes, "Barcode", 300)
	End Function

	''' <summary>
	''' Gathers the disposition id of each current detail row and loads those dispositions. It reads
	''' the rows through GetDettagli without reload, so it triggers a query only if no rows exist
	''' yet.
	''' </summary>
	Public Function CacheDisposizioni() As CPerCollection
		Dim vDett As CBollettiniEmessi_Dettaglio
		Dim mListaIDDisp As New List(Of Integer)
		For Each vDett In GetDettagli()
			mListaIDDisp.Add(vDett.IdDisposizioneAsInteger)
		Next

		Return Cache_GetOggettiDaID(New CFlussoTelematicoPagoPA_Disposizione, mListaIDDisp, 300)
	End Function

	Private mCondomini As CPerCollection
	''' <summary>
	''' Created and filled with CCondominio elements on first read. Its Count drives both the id
	''' filter in GetDettagli and the result of GetCondominio.
	''' </summary>
	Public Property Condomini As CPerCollection
		Get
			If mCondomini Is Nothing Then
				mCondomini = New CPerCollection(True, Me, MainDB)
				mCondomini.CaricaElementi(GetType(CCondominio))
			End If
			Return mCondomini
		End Get
		Set (value As CPerCollection)
			mCondomini = value
		End Set
	End Property

	Private mStati As List (Of eFlussoTelematicoStatoDisposizionePagoPA)
	''' <summary>
	''' Created empty on first read. An empty list adds no state condition to the query.
	''' </summary>
	Public Property Stati As List (Of eFlussoTelematicoStatoDisposizionePagoPA)
		Get
			If mStati Is Nothing Then
				mStati = new List (Of eFlussoTelematicoStatoDisposizionePagoPA)
			End If
			Return mStati
		End Get
		Set( value As List (Of eFlussoTelematicoStatoDisposizionePagoPA))
			mStati = value
		End Set
	End Property

	Private mDettagli As CPerDetails
	''' <summary>
	''' Every read goes through GetDettagli without reload, so after the first load it returns the
	''' cached rows.
	''' </summary>
	Public ReadOnly Property Dettagli As CPerDetails
		Get 
			Return GetDettagli()
		End Get
	End Property


	''' <summary>
	''' Adds to the framework's detail list a "Dettagli" collection of CBollettiniEmessi_Dettaglio.
	''' The collection is joined on Id_BollettiniEmessi to this element's Id, and its automatic
	''' loading is switched off.
	''' </summary>
	Public Overrides Sub DoLoadDetails(vSender as Object)
		MyBase.DoLoadDetails (vSender)
		Dim vColl As CPerCollDetails = CType (vSender,CPerCollDetails)
		Dim mJoins As New CPerListaJoins
		mJoins.Add(New CPerJoin("Id_BollettiniEmessi",getCampo("Id")))

		Dim vDetails As CPerDetails = vColl.AggiungiDettagli(0, 0, GetType(CBollettiniEmessi_Dettaglio), mJoins, "Dettagli", False)
		vDetails.AutoCaricamento = false
	End Sub
	
	
End Class
