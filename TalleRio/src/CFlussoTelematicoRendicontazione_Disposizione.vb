''' <summary>
''' Disposition of a rendicontazione flow that finds the accounting registrations it refers to and
''' describes itself through its CBI causal code. GetOggettiCollegati matches the disposition's
''' linked-object tag against payments, collections, generic movements and rendiconto registrations.
''' The searches it runs depend on which causal lists of the parent flow contain its code. Results
''' that all dispositions of a flow share are cached on the flow, built once from the tags of every
''' disposition, so later calls only filter in memory. Grouping keys and descriptions come from the
''' causal catalog, the condominium and the IBAN.
''' </summary>
Public Class CFlussoTelematicoRendicontazione_Disposizione
	Inherits CFlussoTelematico_Disposizione

	Public Sub New()
		MyBase.New()
		Dim Lnk As CPerLinkField = ElencoCampi.getCampo("Id_Gruppo")
		Lnk.ClasseElemento = GetType(CFlussoTelematicoRendicontazione_Gruppo)
	End Sub

	Public Overrides Function GetTipoCausale() As eTipoCausaleDisposizione
		Return eTipoCausaleDisposizione.Pagata
	End Function
	
	Public Overrides Function GetOggettiCollegati() As CPerCollection
		Const RegfPag As String = "registrazionicontabilipagamenti"
		Dim NomeTabella As String
		Dim ColRC As New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
		Dim ColRCTmp As CPerCollection
		Dim RC As CRegistrazioneContabile
		Dim RCP As CRegistrazioneContabile_Pagamento
		Dim CAUSALE As String = GetCausale()
		Dim SysUtilsCorrente As String
		Dim Trovato As Boolean
		
		' Collects the distinct lowercased linked-object tags of every disposition in the flow;
		' the one-time cache queries below use them, so the first call covers all dispositions.
		' E.g. tags "AB1", "ab1", "C2" yield ["ab1", "c2"].
		Dim ListaBarcode As New List(Of String)
		For Each disp As CFlussoTelematico_Disposizione In LinkGruppo.LinkFlusso.GetDisposizioni(False, "", SortOrder.None, CType(0, eCPerElementCompareType), Nothing, False)
			SysUtilsCorrente = disp.GetTAG_OggettoCollegato().ToLower
			Trovato = False
			For Each barcode As String In ListaBarcode
				If barcode = SysUtilsCorrente Then
					Trovato = True
					Exit For
				End If
			Next
			If Not Trovato Then ListaBarcode.Add(SysUtilsCorrente)
		Next
		'*** COLLEGATI AI PAGAMENTI
		If LinkGruppo.LinkFlusso.CausaliPagamentiFornitori.TrovaIlPrimoDalValoreDelCampo("Valore", CAUSALE, False, "", False, "") IsNot Nothing Then
			' Payment branch, entered only when the causal code is among the flow's
			' supplier-payment causals; results are restricted to registrations of the flow's
			' rendiconto catalog type.
			ColRCTmp = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
			ColRCTmp.ListaCondizioni.AggiungiFiltro("", "id_Tipo", " = ", LinkGruppo.LinkFlusso.LinkCatalogoRendiconto.Id, "", True, " AND ", "", "", Nothing, Nothing)
			Dim codOP As STRUCT_CodiceBollettinoOrdinePagamento = ScorporaCodiceBollettinoOrdinePagamento()
			Dim ColRCP As CPerCollection = GetPagamentiDaCodiceOrdinePagamento(codOP)
			' Iterates backwards so RemoveAt does not shift indexes still to be visited; only
			' confirmed payments remain.
			For Ind As Integer = ColRCP.Count - 1 To 0 Step -1
				RCP = CType(ColRCP(Ind), CRegistrazioneContabile_Pagamento)
				If Not RCP.Confermato Then ColRCP.RemoveAt(Ind)
			Next
			'MODIFICA 04/08/2023
			'Doveva automatizzarmi le disposizioni dei pagamenti ma non lo faceva. 
			'Si controlla se creo correttamente alfa
			If ColRCP.Count > 0 Then
				' With confirmed payments, the subquery takes their parent registration ids;
				' otherwise it falls back to payment rows whose lowercased sysutils contains this
				' disposition's tag.
				NomeTabella = "Select distinct Id_Registrazione_Contabile from " & RegfPag
				NomeTabella &= " where (id in (" & ColRCP.ListaValoriSeparati("Id", False, "", "", False, ", ") & "))"
			Else
				'quando va su questo ramo non trova le righe in registrazionicontbililipagamenti
				'e nemmeno in registrazioniContabili. Quindi controllo in altri modi
				'per creare almeno alfa
				NomeTabella = "Select Id_Registrazione_Contabile from " & RegfPag
				NomeTabella &= " where (" & MainDB.SqlLower & "(sysutils) Like " & MainDB.SqlString("%" & GetTAG_OggettoCollegato() & "%").ToLower & ")"
			End If

			ColRCTmp.ListaCondizioni.AggiungiFiltro("", "Id", " In ", "(" & NomeTabella & ")", "", True, " AND ", "", "", Nothing, Nothing)
			ColRCTmp.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
			If ColRCTmp.Count > 0 Then ColRC.AggiungiSottoCollezione(ColRCTmp, True, False, True, True)
		End If
		'*** COLLEGATI AGLI INCASSI
		If LinkGruppo.LinkFlusso.CausaliIncassiFreccia.TrovaIlPrimoDalValoreDelCampo("Valore", CAUSALE, False, "", False, "") IsNot Nothing Then
			' Collection branch, only for codes among the flow's Freccia collection causals; it
			' needs an exact case-insensitive match between the registration barcode and this
			' disposition's composite bulletin code.
			ColRCTmp = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
			ColRCTmp.ListaCondizioni.AggiungiFiltro("", "id_Tipo", " = ", LinkGruppo.LinkFlusso.LinkCatalogoIncasso.Id, "", True, " AND ", "", "", Nothing, Nothing)
			ColRCTmp.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(barcode)", " = ", MainDB.SqlString(GetCodiceBollettinoPerIncasso).ToLower, "", True, " AND ", "", "", Nothing, Nothing)
			ColRCTmp.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
			If ColRCTmp.Count > 0 Then ColRC.AggiungiSottoCollezione(ColRCTmp, True, False, True, True)
		End If
		
		'*** COLLEGATI AGLI INCASSI CERCANDOLI NEL SYSUTILS
		'2019-09-30 ottimizzato precaricamento perchè faceva una query per disposizione
		If LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliIncassi Is Nothing Then
			' Filled once per flow with collection registrations whose lowercased barcode equals
			' any collected tag; the loop below keeps only those equal to this disposition's tag.
			LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliIncassi = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
			LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliIncassi.ListaCondizioni.AggiungiFiltro("", "id_Tipo", " = ", LinkGruppo.LinkFlusso.LinkCatalogoIncasso.Id, "", True, " AND ", "", "", Nothing, Nothing)
			LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliIncassi.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(barcode)", " in ", "(" & ListOf_CreaStringaSeparata(ListaBarcode, ",", True) & ")", "", True, " AND ", "", "", Nothing, Nothing)
			LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliIncassi.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
		End If
		For Each RC In LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliIncassi
			If RC.Barcode.ToLower = GetTAG_OggettoCollegato.ToLower Then ColRC.AggiungiNuovo(RC, -1, Nothing, True, Nothing, True)
		Next
		
		If LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliMovimentiGenerici Is Nothing Then
			' Same one-time pattern for generic movements, but matched as a substring of sysutils
			' through a LIKE over all tags, then re-checked in memory with Contains.
			LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliMovimentiGenerici = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
			LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliMovimentiGenerici.ListaCondizioni.AggiungiFiltro("", "id_Tipo", " = ", LinkGruppo.LinkFlusso.LinkCatalogoMovimentoGenerico.Id, "", True, " AND ", "", "", Nothing, Nothing)
			LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliMovimentiGenerici.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(sysutils)", " like ", MainDB.SQLLikeAny(ListaBarcode, True), "", True, " AND ", "", "", Nothing, Nothing)
			LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliMovimentiGenerici.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
		End If
		For Each RC In LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliMovimentiGenerici
			' non sono molto sicuro di voler controllare tutto il sysutils
			If RC.SysUtils.ToLower.Contains(GetTAG_OggettoCollegato.ToLower) Then ColRC.AggiungiNuovo(RC, -1, Nothing, True, Nothing, True)
		Next
		' The rendiconto searches run when nothing has been linked so far, when the causal is
		' "19", or when it is among the flow's rendiconto causals; a code outside that list, with
		' matches already found above, skips them.
		If ColRC.Count = 0 OrElse CAUSALE = "19" OrElse LinkGruppo.LinkFlusso.CausaliRendiconto.TrovaIlPrimoDalValoreDelCampo("Valore", CAUSALE, False, "", False, "") IsNot Nothing Then
			'*** COLLEGATI A RENDICONTI
			If LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliRendiconto Is Nothing Then
				' Cached subquery of rendiconto-type registration ids whose sysutils contains any
				' tag; the loop below filters it per disposition with Contains.
				NomeTabella = "Select distinct registrazionicontabili.id"
				NomeTabella &= " from registrazionicontabili"
				NomeTabella &= " where (registrazionicontabili.id_tipo = " & LinkGruppo.LinkFlusso.LinkCatalogoRendiconto.Id & ")"
				NomeTabella &= " and (" & MainDB.SqlLower & "(registrazionicontabili.sysutils) Like " & MainDB.SQLLikeAny(ListaBarcode, True) & ")"
				LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliRendiconto = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
				LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliRendiconto.ListaCondizioni.AggiungiFiltro("", "id", " In ", "(" & NomeTabella & ")", "", True, " AND ", "", "", Nothing, Nothing)
				LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliRendiconto.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
			End If
			For Each RC In LinkGruppo.LinkFlusso.CacheRegistrazioniContabiliRendiconto
				If RC.SysUtils.ToLower.Contains(GetTAG_OggettoCollegato.ToLower) Then ColRC.AggiungiNuovo(RC, -1, Nothing, True, Nothing, True)
			Next
			'*** COLLEGATI A PAGAMENTI DI RENDICONTI
			If LinkGruppo.LinkFlusso.CachePagamentiRendiconto Is Nothing Then
				' Cached payments of rendiconto-type registrations whose payment sysutils contains
				' any tag, joined to their parent registration; the loaded collection is also
				' passed to the MainGarbage cache helper.
				NomeTabella = "Select distinct registrazionicontabilipagamenti.id"
				NomeTabella &= " from registrazionicontabili,"
				NomeTabella &= " registrazionicontabilipagamenti"
				NomeTabella &= " where (registrazionicontabili.id_tipo = " & LinkGruppo.LinkFlusso.LinkCatalogoRendiconto.Id & ")"
				NomeTabella &= " and (registrazionicontabilipagamenti.id_registrazione_contabile = registrazionicontabili.id)"
				NomeTabella &= " and (" & MainDB.SqlLower & "(registrazionicontabilipagamenti.sysutils) Like " & MainDB.SQLLikeAny(ListaBarcode, True) & ")"
				LinkGruppo.LinkFlusso.CachePagamentiRendiconto = New CPerCollection(GetType(CRegistrazioneContabile_Pagamento), Nothing, Nothing)
				LinkGruppo.LinkFlusso.CachePagamentiRendiconto.ListaCondizioni.AggiungiFiltro("", "id", " In ", "(" & NomeTabella & ")", "", True, " AND ", "", "", Nothing, Nothing)
				LinkGruppo.LinkFlusso.CachePagamentiRendiconto.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
				'[manca la warning dei doppi pagamenti quindi vale la pena]
				FunzioniEStampeBralaTix.MainGarbage.CACHE_RegistrazioniContabili_DaPagamenti(LinkGruppo.LinkFlusso.CachePagamentiRendiconto)
			End If
			For Each RCP In LinkGruppo.LinkFlusso.CachePagamentiRendiconto
				If RCP.SysUtils.ToLower.Contains(GetTAG_OggettoCollegato.ToLower) Then
					' A payment adds its parent registration only if no entry with that id is
					' already in the result, so several payments of one registration, or a
					' registration found earlier, give a single entry.
					If ColRC.TrovaIlPrimoDalValoreDelCampo("id", RCP.LinkRegistrazioneContabile.Id, False, "", False, "") Is Nothing Then ColRC.AggiungiNuovo(RCP.LinkRegistrazioneContabile, -1, Nothing, True, Nothing, True)
				End If
			Next
		End If
		Return ColRC
	End Function
	
	Public Overrides Function GetCatalogoCausaleCBI() As CCatalogo
		Dim RifCausale As String = GetCausale()
		Dim Risposta As CCatalogo = Nothing
		' Looks the causal code up in the global CausaliCBI catalog by Valore; an empty code or no
		' match falls back to the base implementation.
		If RifCausale <> "" Then
			Risposta = CType(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", GetCausale(), False, "", False, ""), CCatalogo)
		End If
		If Not AssignedAndSet(Risposta) Then
			Risposta = MyBase.GetCatalogoCausaleCBI
		End If
		Return Risposta
	End Function
	
	Public Overrides Sub CalcolaGruppoTipo(ByRef Sender As Object)
		' Sets the grouping key through the ByRef Sender: code X with description D gives "X - D".
		' When the flow separates by current account, " - " and the account number are appended,
		' so one causal on two accounts forms two groups.
		Sender = GetCausale() & " - " & GetDescrizioneCausale
		If LinkGruppo.LinkFlusso.SeparaCC Then
			Sender = Sender & " - " & LinkContoCorrente.Numero
		End If
	End Sub
	
	Public Overrides Function GetDescrizioneGruppo() As String   ' Overridable per gestione personalizzata
		Dim Risposta As String = ""
		' Builds the group's condominium short description, when one is set, followed by the IBAN
		' after " - ".
		Dim Cd As CCondominio = LinkGruppo.GetCondominio
		If AssignedAndSet(Cd) Then
			Risposta = Txt_ConcatenaStringa(Risposta, Cd.SysDescrizioneBreve, ", ", False)
		End If
		Risposta = Txt_ConcatenaStringa(Risposta, GetIBAN, " - ", False)
		
		Return Risposta
	End Function
	
	''' <summary>
	''' Shadows the base link with the rendicontazione group type, matching the class the
	''' constructor assigns to Id_Gruppo.
	''' </summary>
	Public Shadows Property LinkGruppo As CFlussoTelematicoRendicontazione_Gruppo
		Get
			Dim Lf As CPerLinkField = getCampo("Id_Gruppo")
			Return CType(Lf.LinkedElement, CFlussoTelematicoRendicontazione_Gruppo)
		End Get
		Set(ByVal value As CFlussoTelematicoRendicontazione_Gruppo)
			Dim Lf As CPerLinkField = getCampo("Id_Gruppo")
			Lf.LinkedElement = value
		End Set
	End Property
	
	Public Overrides Function GetDescrizioneCausale() As String
		' Returns a fixed text when neither the CBI lookup nor the base catalog gives a result.
		Dim Tc As CCatalogo = GetCatalogoCausaleCBI()
		If AssignedAndSet(Tc) Then
			Return Tc.Descrizione
		Else
			Return "Causale non riconosciuta"
		End If
	End Function
	
	Public Overrides Function CreaDescrizioneLunga(Optional ByVal vFromEditor As Boolean = False) As String
		' Joins the company name and the condominium name, each only when linked, with ", "; then
		' adds the operation date after " - " and the formatted amount after two spaces.
		Dim Risposta As String = ""
		If AssignedAndSet(LinkAnagrafica) Then
			Risposta = Txt_ConcatenaStringa(Risposta, LinkAnagrafica.RagioneSociale, ", ", False)
		End If
		If AssignedAndSet(LinkCondominio) Then
			Risposta = Txt_ConcatenaStringa(Risposta, LinkCondominio.Nome, ", ", False)
		End If
		Risposta = Txt_ConcatenaStringa(Risposta, CStr(GetDataOperazione), " - ", False)
		
		Risposta = Txt_ConcatenaStringa(Risposta, FormattaValuta(GetImporto, True, 0, " "), "  ", False)
		Return Risposta
	End Function


End Class
