' Helpers for attachments and the records around them: list copying, checking the shared folder,
' picking a licence, building a recipient query from a rights collection, finding the current
' ordinary financial year, and naming, placing, finding duplicates of and creating attachment
' records. The shared-folder path from CartellaCondivisa_GetPercorso is the root for the suggested
' attachment folder, the file-picker check and the relative paths of created attachments.
' ALLEGATI_SuggerisciPercorsoFile prefixes stored file names with "_^_", and ALLEGATI_GetNomeFile
' strips that prefix again. DIRITTI_ListaIdOggetti supplies DIRITTI_SelezionaDestinatari with one
' id list for each kind of right.
Imports TalleRio.FunzioniGlobali
Imports System.IO
Imports TalleRio.FunzioniFrameWorkMS
Imports System.Web
Imports TalleRio.FunzioniStringhe
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization

Partial Public Module FunzioniEStampeBralaTix

	''' <summary>
	''' Appends each source element to the destination in source order. The destination is not
	''' cleared, so its existing items and any duplicates stay.
	''' </summary>
	Public Sub ListOf_CopiaInAltraLista(Of T)(ByRef pOrigine As List(Of T), ByRef pDestinazione As List(Of T))
		For Each Str As T In pOrigine
			pDestinazione.Add(Str)
		Next
	End Sub
	''' <summary>
	''' Adds each list element to the collection through AggiungiNuovo, in list order, keeping
	''' whatever the collection already holds.
	''' </summary>
	Public Sub Collection_ImportaDaListOf(ByRef pCollectionDaRiempire As CPerCollection, ByRef pListaOrigine As List(Of CPerElement))
		For Each El As CPerElement In pListaOrigine
			pCollectionDaRiempire.AggiungiNuovo(El)
		Next
	End Sub

	''' <summary>
	''' Returns True only when the shared-folder path is non-empty and that directory exists.
	''' Otherwise it returns False, and if asked it shows the warning with the path so the user can
	''' see what was checked.
	''' </summary>
	Public Function VerificaCartellaCondivisa(pMostraMessaggio As Boolean) As Boolean
		Dim PathCartellaCondivisa As Object
		PathCartellaCondivisa = CartellaCondivisa_GetPercorso(False)
		If PathCartellaCondivisa <> "" AndAlso My.Computer.FileSystem.DirectoryExists(PathCartellaCondivisa) Then
			Return True
		Else
			If pMostraMessaggio Then
				MsgBox_AvvisoNessunaCartellaCondivisa(True, False, PathCartellaCondivisa)
			End If
			Return False
		End If
	End Function

	''' <summary>
	''' Loads every licence element. With zero licences it shows a message and returns Nothing. With
	''' exactly one it returns that licence without a dialog. With more it shows the combo dialog,
	''' which lists the "Sys_Long_Desc" field and remembers the choice under
	''' pCodicePerSalvaSelezione.
	''' </summary>
	Public Function ChiediConCombo_LicenzaMultidialogo(pTitolo As String, pSottotitolo As String, pDescrizione As String, pCodicePerSalvaSelezione As String) As CMultidialogo_Licenza
		Dim Scelta As CMultidialogo_Licenza
		Dim Licenze As CPerCollection
		Dim DlgChiediCombo As frmChiediConCombo

		Scelta = Nothing
		Licenze = New CPerCollection(True, Nothing, MainDB)
		Licenze.CaricaElementi(GetType(CMultidialogo_Licenza), "", True)

		If Licenze.Count > 0 Then
			If Licenze.Count = 1 Then
				'Se è presente una sola licenza imposta quella per default e non visualizzo la finestra
				Scelta = Licenze(0)
			Else
				DlgChiediCombo = New frmChiediConCombo
				Scelta = DlgChiediCombo.Mostra(pTitolo, pSottotitolo, pDescrizione, Licenze, Nothing, "Sys_Long_Desc", pCodicePerSalvaSelezione, False, 0, Nothing)
			End If
		Else
			MSMsgBox("Non sono presenti licenze per il servizio di Postalizzazione", Nothing, MsgBoxStyle.Exclamation)
		End If

		Return Scelta
	End Function
	''' <summary>
	''' Gathers the IdOggetto of each right whose TipoOggetto equals pTipo, in collection order and
	''' keeping duplicates. If nothing matches, the list is empty.
	''' </summary>
	Public Function DIRITTI_ListaIdOggetti(ByRef pDiritti As CPerCollection, pTipo As eTipoDiritto) As List(Of Integer)
		Dim Dir As CDiritto
		Dim Ris As New List(Of Integer)

		For Each Dir In pDiritti
			If Dir.TipoOggetto = pTipo Then
				Ris.Add(Dir.IdOggetto)
			End If
		Next
		Return Ris
	End Function

	''' <summary>
	''' Builds one SQL statement that selects anagrafica ids from a UNION of up to three
	''' sub-selects: suppliers by category, persons by role in condominium and exercise, and
	''' explicitly listed anagrafiche. It then loads the matching CAnagrafica rows sorted by
	''' Ragione_Sociale. Each id list is turned into a comma string, and the literal values "-1" and
	''' "0" of that string change which filters are added.
	''' </summary>
	Public Function DIRITTI_SelezionaDestinatari(ByRef pDiritti As CPerCollection,
											Optional pSoloAbilitazioneOnline As Boolean = True,
											Optional pSoloAttivi As Boolean = True) As CPerCollection
		Dim SQL As String
		Dim SelectAnagrafiche As String
		Dim FromAnagrafiche As String
		Dim WhereAnagrafiche As String

		Dim WhereAnagrAnagrafiche As String
		Dim WhereAnagrCondomini As String
		Dim WhereAnagrEsercizi As String
		Dim WhereAnagrRuoli As String
		Dim WhereAnagrFornitori As String

		Dim SelectAnagrAnagrafiche As String
		Dim SelectAnagrFornitori As String
		Dim SelectAnagrRuoliPersone As String
		Dim ListaId As List(Of Integer)
		Dim IdDaInserire As String
		Dim Union As String

		Dim SQL_AbilitazioneOnline_AnagrafichePermesse As String
		Dim SQL_AbilitazioneOnline_QuotePersonePermesse As String

		SelectAnagrafiche = ""
		FromAnagrafiche = ""
		WhereAnagrafiche = ""

		SelectAnagrafiche = "Select Anagrafica.Id"
		FromAnagrafiche = "From Anagrafica"
		WhereAnagrafiche = "Where (Anagrafica.id <> 0)"

		'Prepara parte di query inerente le anagrafiche
		WhereAnagrAnagrafiche = ""
		SelectAnagrAnagrafiche = ""
		ListaId = DIRITTI_ListaIdOggetti(pDiritti, eTipoDiritto.Anagrafiche)
		WhereAnagrAnagrafiche = ListOf_CreaStringaSeparata(ListaId, ",")
		' The direct-anagrafica branch is added only when the list string is not "-1". For
		' example, "12,15" yields "Select anagrafica.Id as Id_Anagrafica From Anagrafica Where Id
		' In (12,15)".
		If WhereAnagrAnagrafiche <> "-1" Then
			SelectAnagrAnagrafiche = "Select anagrafica.Id as Id_Anagrafica" & " From Anagrafica" & " Where Id In (" & WhereAnagrAnagrafiche & ")"
		End If

		'Prepara parte di query inerente i fornitori
		WhereAnagrFornitori = ""
		SelectAnagrFornitori = ""
		ListaId = DIRITTI_ListaIdOggetti(pDiritti, eTipoDiritto.Categorie_fornitori)
		WhereAnagrFornitori = ListOf_CreaStringaSeparata(ListaId, ",")
		' A string of "0" leaves out the supplier branch entirely. "-1" keeps every anagrafica
		' with Fornitore = 'S' and applies no category filter. Any other value restricts by
		' Id_Categoria.
		If WhereAnagrFornitori <> "0" Then
			SelectAnagrFornitori = "Select Anagrafica.Id as Id_Anagrafica from Anagrafica"
			SelectAnagrFornitori &= " Where (Fornitore = 'S')"
			If WhereAnagrFornitori <> "-1" Then
				SelectAnagrFornitori &= " And (Anagrafica.Id_Categoria In (" & WhereAnagrFornitori & "))"
			End If
			' With the online flag set, suppliers are further limited to the ids returned by the
			' GetSQL_AnagraficheElaborabili(True) query, wrapped here as a named subquery.
			If pSoloAbilitazioneOnline Then
				SQL_AbilitazioneOnline_AnagrafichePermesse = "Select qryAnagraficheElaborabili.Id From (" & MainGecoonline.GetSQL_AnagraficheElaborabili(True) & ") As qryAnagraficheElaborabili"
				SelectAnagrFornitori &= " And (Anagrafica.Id In (" & SQL_AbilitazioneOnline_AnagrafichePermesse & "))"
			End If
		End If

		'Calcola la parte di selezione dell'anagrafica per i condomini
		WhereAnagrCondomini = ""
		ListaId = DIRITTI_ListaIdOggetti(pDiritti, eTipoDiritto.Condomini)
		WhereAnagrCondomini = ListOf_CreaStringaSeparata(ListaId, ",")

		'Calcola la parte di selezione dell'anagrafica per gli esercizi
		WhereAnagrEsercizi = ""
		ListaId = DIRITTI_ListaIdOggetti(pDiritti, eTipoDiritto.Esercizi)
		WhereAnagrEsercizi = ListOf_CreaStringaSeparata(ListaId, ",")

		' When the condominium string is "0" but the exercise string is not, the condominium value
		' is cleared to "". The role query then adds neither a condominium list nor the
		' active-condominium check, and the exercise filter alone decides.
		If WhereAnagrCondomini = "0" AndAlso WhereAnagrEsercizi <> "0" Then
			WhereAnagrCondomini = ""
		End If

		'Calcola le parti di selezione dell'anagrafica per i tipi di persona e ruolo
		WhereAnagrRuoli = ""
		SelectAnagrRuoliPersone = ""
		ListaId = DIRITTI_ListaIdOggetti(pDiritti, eTipoDiritto.Ruoli)
		WhereAnagrRuoli = ListOf_CreaStringaSeparata(ListaId, ",")

		'Crea query che seleziona gli Id delle anagrafiche in base ai ruoli nella quote persona
		SelectAnagrRuoliPersone = "Select Distinct QuotePersona.Id_Anagrafica as Id_Anagrafica"
		SelectAnagrRuoliPersone &= " From"
		SelectAnagrRuoliPersone &= " condomini,"
		SelectAnagrRuoliPersone &= " QuotePersona,"
		SelectAnagrRuoliPersone &= " Esercizi"
		SelectAnagrRuoliPersone &= " Where (QuotePersona.Id_Esercizio = Esercizi.Id)"
		SelectAnagrRuoliPersone &= " And (esercizi.id_condominio = condomini.id)"
		' With pSoloAttivi, only quote rows whose data_fine equals the exercise's data_fine are
		' kept.
		If pSoloAttivi Then
			SelectAnagrRuoliPersone &= " And (QuotePersona.data_fine = esercizi.data_fine)"
		End If
		' An explicit condominium list restricts by id. "-1" with pSoloAttivi restricts to
		' condomini with Attivo = 'S'. An empty value adds nothing.
		If WhereAnagrCondomini <> "-1" AndAlso WhereAnagrCondomini <> "" Then
			SelectAnagrRuoliPersone &= " And (Esercizi.id_condominio In (" & WhereAnagrCondomini & "))"
		Else
			If pSoloAttivi AndAlso WhereAnagrCondomini = "-1" Then
				SelectAnagrRuoliPersone &= " And (condomini.Attivo = 'S')"
			End If
		End If
		' Any exercise string other than "-1" becomes an In filter. "-1" adds the active-exercise
		' check only when pSoloAttivi is set.
		If WhereAnagrEsercizi <> "-1" Then
			SelectAnagrRuoliPersone &= " And (QuotePersona.Id_Esercizio In (" & WhereAnagrEsercizi & "))"
		Else
			If pSoloAttivi Then
				SelectAnagrRuoliPersone &= " And (Esercizi.Attivo = 'S')"
			End If
		End If
		' Roles are filtered only when the string is not "-1".
		If WhereAnagrRuoli <> "-1" Then
			SelectAnagrRuoliPersone &= " And (QuotePersona.Id_Tipo_Ruolo In (" & WhereAnagrRuoli & "))"
		End If

		' With the online flag, quote rows are limited to the ids returned by
		' GetSQL_QuotePersoneElaborabili.
		If pSoloAbilitazioneOnline Then
			SQL_AbilitazioneOnline_QuotePersonePermesse = "Select qryQuotePersoneElaborabili.Id From (" & MainGecoonline.GetSQL_QuotePersoneElaborabili() & ") As qryQuotePersoneElaborabili"
			SelectAnagrRuoliPersone &= " And (QuotePersona.Id In (" & SQL_AbilitazioneOnline_QuotePersonePermesse & "))"
		End If

		'Assemblo la stringa da ricercare tra gli ID
		IdDaInserire = ""
		Union = ""

		'Costituisce l'UNION che restituisce gli ID delle anagrafiche dalle 3 tabelle
		IdDaInserire = "Select Distinct Id_Anagrafica From ("

		If SelectAnagrFornitori <> "" Then
			Union = Txt_ConcatenaStringa(Union, SelectAnagrFornitori, " UNION ALL ")
		End If
		If SelectAnagrRuoliPersone <> "" Then
			Union = Txt_ConcatenaStringa(Union, SelectAnagrRuoliPersone, " UNION ALL ")
		End If
		If SelectAnagrAnagrafiche <> "" Then
			Union = Txt_ConcatenaStringa(Union, SelectAnagrAnagrafiche, " UNION ALL ")
		End If

		IdDaInserire = IdDaInserire & Union & ") as qrySottoquery"

		'Inserisce dopo Where, lo rappresendo con la variabile
		WhereAnagrafiche = WhereAnagrafiche & " And Anagrafica.Id In (" & IdDaInserire & ")"
		If pSoloAttivi Then
			WhereAnagrafiche &= " And (Anagrafica.Attivo = 'S')"
		End If

		'Creo la selezione di tutte le anagrafiche
		SQL = SelectAnagrafiche & " " & FromAnagrafiche & " " & WhereAnagrafiche

		' The whole statement becomes an "Id IN (...)" filter on a CAnagrafica collection. Loading
		' happens on Carica, with delegated child loading.
		Dim qct_IdAnagrafiche As New CPerCollection(True, Nothing, MainDB)
		qct_IdAnagrafiche.CaricaElementi(GetType(CAnagrafica))
		qct_IdAnagrafiche.ListaCondizioni.AggiungiFiltro(, "Id", " IN ", "(" & SQL & ")")
		qct_IdAnagrafiche.ListaOrdinamenti.Add("Ragione_Sociale")
		qct_IdAnagrafiche.Carica(True, TipoCaricamentoFigli.Delegato)

		Return qct_IdAnagrafiche
	End Function

	''' <summary>
	''' Returns the ordinary exercise (catalogue TipiEsercizi with Valore "ORD") of the condominium
	''' whose start and end dates include pDataRiferimento, both ends inclusive. If several match,
	''' the one with the earliest Data_Inizio wins. It returns Nothing when the condominium is not
	''' assigned or no row matches.
	''' </summary>
	Public Function ESERCIZIO_GetOrdinarioAttuale(pCondominio As CCondominio, pDataRiferimento As Date) As CEsercizio
		Dim Esercizio As CEsercizio
		Dim tEsercizio As CCatalogo
		Dim qctEsercizio As CPerCollection

		If AssignedAndSet(pCondominio) Then
			tEsercizio = MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaIlPrimoDalValoreDelCampo("Valore", "ORD")
			qctEsercizio = New CPerCollection(True, Nothing, MainDB)
			qctEsercizio.CaricaElementi(GetType(CEsercizio))
			qctEsercizio.ListaCondizioni.AggiungiFiltro(, "Id_Condominio", " = ", pCondominio.Id)
			qctEsercizio.ListaCondizioni.AggiungiFiltro(, "Data_Inizio", " <= ", MainDB.SqlDate(pDataRiferimento))
			qctEsercizio.ListaCondizioni.AggiungiFiltro(, "Data_Fine", " >= ", MainDB.SqlDate(pDataRiferimento))
			qctEsercizio.ListaCondizioni.AggiungiFiltro(, "Id_Tipo_Esercizio", " = ", tEsercizio.Id)
			qctEsercizio.ListaOrdinamenti.Add("Data_Inizio")
			qctEsercizio.Carica(True, TipoCaricamentoFigli.Delegato, Nothing)
			If qctEsercizio.Count > 0 Then
				Esercizio = qctEsercizio.Item(0)
			Else
				Esercizio = Nothing
			End If
		Else
			Esercizio = Nothing
		End If

		Return Esercizio
	End Function

	''' <summary>
	''' Both branches start from NomeSingolo. For CGecoonline_Documento that is the whole result.
	''' For other objects " - " plus the long description is appended unless
	''' pUsaSoloDescrizioneTipoOggetto is set.
	''' </summary>
	Public Function ALLEGATI_GetRiferimentoOggettoAllegatoA(pAllegatoA As CPerElement, pUsaSoloDescrizioneTipoOggetto As Boolean) As String
		Dim Rif As String

		If TypeOf (pAllegatoA) Is CGecoonline_Documento Then
			Rif = (pAllegatoA.NomeSingolo)
		Else
			Rif = (pAllegatoA.NomeSingolo)
			If Not pUsaSoloDescrizioneTipoOggetto Then
				Rif &= " - " & pAllegatoA.CreaDescrizioneLunga
			End If

		End If
		Return Rif
	End Function

	''' <summary>
	''' Builds the user-facing text that says where an attachment will go. An unassigned target
	''' gives the "not enabled" text. The person-precedence flag gives a generic person phrase.
	''' Otherwise the target is named in double quotes.
	''' </summary>
	Public Function ALLEGATI_StringaRiferimentoAllegatoA(pAllegatoA As CPerElement,
														 pIncludiDicituraPrecedenzaPersonna As Boolean,
														 pUsaSoloDescrizioneTipoOggetto As Boolean) As String
		Dim StringaRif As String
		Dim Str As String

		If AssignedAndSet(pAllegatoA) Then
			StringaRif = "Sarà allegato"
			If pIncludiDicituraPrecedenzaPersonna Then
				Str = " alla persona collegata (condòmino, fornitore, ecc.)"
				StringaRif = Txt_ConcatenaStringa(StringaRif, Str)
			Else
				If AssignedAndSet(pAllegatoA) Then
					Str = " a """ & ALLEGATI_GetRiferimentoOggettoAllegatoA(pAllegatoA, pUsaSoloDescrizioneTipoOggetto) & """"
					StringaRif = Txt_ConcatenaStringa(StringaRif, Str)
				End If
			End If
		Else
			StringaRif = "Creazione automatica allegati non abilitata"
		End If
		Return StringaRif
	End Function

	''' <summary>
	''' Works as an allowlist by simple type name: the listed types return True and every other
	''' object returns False. Because Name is compared rather than the type itself, a subclass with
	''' its own name is not allowed. Nothing returns False.
	''' </summary>
	Public Function ALLEGATI_IsPubblicabileOnline(pPadre As CPerElement) As Boolean
		Dim Ris As Boolean
		Dim Classe As String

		If (pPadre Is Nothing) Then
			Ris = False
		Else
			Classe = pPadre.GetType.Name
			If Classe <> GetType(CAnagrafica).Name AndAlso
				Classe <> GetType(CCondominio).Name AndAlso
				Classe <> GetType(CUnitàImmobiliare).Name AndAlso
				Classe <> GetType(CEsercizio).Name AndAlso
				Classe <> GetType(CAssemblea).Name AndAlso
				Classe <> GetType(CSchedaLavoro).Name AndAlso
				Classe <> GetType(CRegistrazioneContabile).Name AndAlso
				Classe <> GetType(CVerbale).Name AndAlso
				Classe <> GetType(CGecoonline_Documento).Name AndAlso
				Classe <> GetType(CBeneComune).Name AndAlso
				Classe <> GetType(CStoricoNonConformità).Name AndAlso
				Classe <> GetType(CSchedaLavoro_Incarico).Name AndAlso
				Classe <> GetType(CSchedaLavoro_Intervento).Name AndAlso
				Classe <> GetType(CFattureTelematiche_Fattura).Name AndAlso
				Classe <> GetType(CFattureTelematiche_FatturazioneElettronica_Fattura).Name AndAlso
				Classe <> GetType(CFattureTelematiche_DocumentiPostali_Fattura).Name AndAlso
				Classe <> GetType(CFattureTelematiche_Multidialogo_Fattura).Name Then

				' The two avviso model types return False quietly. Any other unlisted type, apart
				' from a plain CPerElement, halts in the debugger when debugging, then returns
				' False.
				If Classe = GetType(CModelloAvviso_Attività).Name OrElse
					Classe = GetType(CModelloAvviso).Name Then
					Ris = False
				Else

					If MainController.IsDebugging AndAlso pPadre.GetType.Name <> "CPerElement" Then
						Stop
					End If
					Ris = False
				End If
			Else
				Ris = True
			End If
		End If
		Return Ris
	End Function

	''' <summary>
	''' Passes Nothing, which for a Date is its default value, so the overload below adds no
	''' year-month subfolder.
	''' </summary>
	Public Function ALLEGATI_SuggerisciCartellaDefault() As String
		Return ALLEGATI_SuggerisciCartellaDefault(Nothing)
	End Function

	''' <summary>
	''' Builds the path &lt;shared folder&gt;\&lt;attachments folder name&gt;[\Year-Month] and
	''' creates it if it is missing. It returns "" when there is no shared folder or when creation
	''' throws; in the second case a critical message is shown first. The month is not zero-padded,
	''' so month 3 gives the suffix "-3".
	''' </summary>
	Public Function ALLEGATI_SuggerisciCartellaDefault(pData As Date) As String
		Dim PathCartellaCondivisa As String
		Dim Risposta As String

		PathCartellaCondivisa = CartellaCondivisa_GetPercorso(False)
		Try
			If PathCartellaCondivisa <> "" Then

				PathCartellaCondivisa &= "\" & gConfigurazioneVersione.File.NomeCartellaAllegati
				' In Visual Basic, Nothing here is the default Date value, so that default value
				' means "no date subfolder".
				If pData <> Nothing Then
					PathCartellaCondivisa &= "\" & pData.Year & "-" & pData.Month
				End If
				If Not My.Computer.FileSystem.DirectoryExists(PathCartellaCondivisa) Then
					My.Computer.FileSystem.CreateDirectory(PathCartellaCondivisa)
				End If
				Risposta = PathCartellaCondivisa

			Else
				Risposta = ""
			End If
		Catch ex As Exception
			MSMsgBox("Errore la creazione della cartella In cui archiviare gli allegati:" & vbCrLf &
					 PathCartellaCondivisa & vbCrLf & vbCrLf & ex.Message, Nothing, MsgBoxStyle.Critical)
			Risposta = ""
		End Try
		Return Risposta
	End Function

	''' <summary>
	''' Returns the chosen file path. It returns "" when there is no shared folder (a warning is
	''' shown) or when the dialog is not closed with OK. For attachments of type "IMM" the filter is
	''' limited to image extensions. For IsMisterDoc attachments the name box is prefilled with TAG.
	''' </summary>
	Public Function ALLEGATI_SelezionaFile(pAllegato As CAllegato) As String
		Dim Percorso As String
		Dim PathCartellaCondivisa As String
		Dim CommonDialogFileAllegato As OpenFileDialog
		Dim DefaultFolder As String
		Dim ListaEstensioniImmagini As String

		PathCartellaCondivisa = CartellaCondivisa_GetPercorso(False)
		CommonDialogFileAllegato = New OpenFileDialog

		If PathCartellaCondivisa = "" Then

			MsgBox_AvvisoNessunaCartellaCondivisa(True, True, "")
			Percorso = ""

		Else
			CommonDialogFileAllegato.Filter = ""
			If pAllegato IsNot Nothing Then
				If AssignedAndSet(pAllegato.LinkTipo) AndAlso pAllegato.LinkTipo.Valore = "IMM" Then
					ListaEstensioniImmagini = GetListaEstensioniImmagini()
					CommonDialogFileAllegato.Filter = DLG_GetFiltroImmagini(ListaEstensioniImmagini)
				End If

				If pAllegato.IsMisterDoc Then
					CommonDialogFileAllegato.FileName = pAllegato.TAG
				Else
					CommonDialogFileAllegato.FileName = ""
				End If
			End If

			' Starts in the export folder when one is configured; otherwise the dialog's own
			' default folder is used.
			DefaultFolder = GetPercorsoCartellaEsportazione
			If DefaultFolder <> "" Then
				CommonDialogFileAllegato.InitialDirectory = DefaultFolder
			End If


			If CommonDialogFileAllegato.ShowDialog <> System.Windows.Forms.DialogResult.OK Then

				Percorso = ""
			Else
				Percorso = CommonDialogFileAllegato.FileName
			End If
		End If
		Return Percorso
	End Function

	''' <summary>
	''' Proposes a file name for exporting an attachment, built from invoice, condominium, exercise
	''' and reference parts. It falls back first to the description and then to the stored file
	''' name. The result then gets the file extension, an optional id and, for invoice PDFs, a
	''' ".fatt" suffix.
	''' </summary>
	Public Function ALLEGATI_ProponiNomePerEsportareFile(ByRef pAllegato As CAllegato, pIncludiId As Boolean, pUsaDescrizione As Boolean) As String
		Dim Nome As String = ""
		Dim Estensione As String
		Dim NomeCliente As String = ""
		Dim NomeCondominio As String = ""
		Dim NomeEsercizio As String = ""
		Dim StringFT As Boolean = False
		Dim StringaSuffisso As String = ""
		Dim StringaDaAggiungere As String

		' For "FT" attachments linked to an accounting registration, the first valid invoice gives
		' "name type n. number del date". StringFT is set even when there is no valid invoice, so
		' the ".fatt" suffix can still be applied.
		If AssignedAndSet(pAllegato.LinkTipo) AndAlso pAllegato.LinkTipo.Valore = "FT" Then
			If AssignedAndSet(pAllegato.LinkOggetto) AndAlso
				TypeOf pAllegato.LinkOggetto Is CRegistrazioneContabile Then
				With CType(pAllegato.LinkOggetto, CRegistrazioneContabile)
					If .Fatture.Validi.Count > 0 Then
						With CType(.Fatture.Validi(0), CFattura)
							NomeCliente = .LinkAnagrafica.RagioneSociale & " " & .LinkTipoFattura.DescrizioneBreve & " n. " & .Numero & " del " & FormattaData(.Data, eTipoFormatoData.eTFD_Italiano)
						End With
					End If
				End With
				StringFT = True
			End If
		End If

		StringaDaAggiungere = ""
		' For any registration link, a non-zero number adds "rif n. N". The condominium code and
		' the exercise name are always taken.
		If AssignedAndSet(pAllegato.LinkOggetto) AndAlso
			TypeOf pAllegato.LinkOggetto Is CRegistrazioneContabile Then
			With CType(pAllegato.LinkOggetto, CRegistrazioneContabile)
				If .Numero <> 0 Then
					StringaDaAggiungere = "rif n. " & .Numero
				End If
				NomeCondominio = .LinkEsercizio.LinkCondominio.Codice
				NomeEsercizio = .LinkEsercizio.Nome
			End With
		End If

		' In the IsQuatenex case only the invoice text and the reference are used. Otherwise the
		' name starts from the condominium code and the exercise name. The invoice text is added
		' only for "PDF Cortesia" attachments.
		If MainInstaller.AnagraficaStudio.IsQuatenex Then
			Nome = Txt_ConcatenaStringa(NomeCliente, StringaDaAggiungere, " - ")
		Else
			Nome = NomeCondominio
			If pAllegato.Descrizione = "PDF Cortesia" Then
				Nome = Txt_ConcatenaStringa(Nome, NomeEsercizio, " - ")
				Nome = Txt_ConcatenaStringa(Nome, StringaDaAggiungere, " - ")
				Nome = Txt_ConcatenaStringa(Nome, NomeCliente, " - ")
				If pUsaDescrizione Then
					Nome = Txt_ConcatenaStringa(Nome, pAllegato.Descrizione, " - ")
				End If
			Else
				Nome = Txt_ConcatenaStringa(Nome, NomeEsercizio, " - ")
				Nome = Txt_ConcatenaStringa(Nome, StringaDaAggiungere, " - ")
				If pUsaDescrizione Then
					Nome = Txt_ConcatenaStringa(Nome, pAllegato.Descrizione, " - ")
				End If
			End If
		End If

		' Fallback order: the description, allowed only when pUsaDescrizione is set, then the
		' stored file name without the "_^_" prefix.
		If Nome = "" Then
			If pUsaDescrizione Then
				Nome = pAllegato.Descrizione
			End If
		End If

		If Nome = "" Then
			Nome = ALLEGATI_GetNomeFile(pAllegato)
		End If

		If Nome <> "" Then

			' The extension is taken from the stored file. For example, "ABC - rif n. 5" with Id
			' 42, pIncludiId set and ".pdf" becomes "ABC - rif n. 5 (id 42).pdf". For an invoice,
			' the extension is then swapped for ".fatt.pdf".
			Nome = FILE_FixName(Nome)

			Estensione = FILE_GetEstensione(ALLEGATI_GetNomeFile(pAllegato), True)

			If Estensione = ".pdf" Then
				If StringFT Then
					StringaSuffisso = ".fatt"
				End If
			End If

			If pIncludiId Then
				Nome &= " (id " & pAllegato.Id.ToString & ")"
			End If


			' The extension is appended only when it is non-empty and the lowercased name does not
			' already end with it, which avoids doubling it when the name came from the file name
			' itself.
			If Not Nome.ToLower.EndsWith(Estensione) AndAlso Estensione <> "" Then
				Nome &= Estensione
			End If
			If StringFT AndAlso StringaSuffisso <> "" Then
				Nome = FILE_SostituisciEstensione(Nome, StringaSuffisso & Estensione)
			End If

		End If

		Return Nome

	End Function

	''' <summary>
	''' Keeps only the file name and drops everything up to and including the first "_^_", which is
	''' the prefix added by ALLEGATI_SuggerisciPercorsoFile. For example, "G1-v2_^_scan.pdf" becomes
	''' "scan.pdf". An empty path returns "".
	''' </summary>
	Public Function ALLEGATI_GetNomeFile(pPercorso As String) As String
		Dim NomeFile As String = ""                                 ' Nome del file da esportare

		If pPercorso <> "" Then
			NomeFile = My.Computer.FileSystem.GetName(pPercorso)
			Dim sep As String = "_^_"                   'Aggiunta la cancellazione del codfirm_^nomefile.ext
			Dim p As Integer = NomeFile.IndexOf(sep)
			If p <> -1 Then
				NomeFile = NomeFile.Substring(p + sep.Length)
			End If
		End If

		Return NomeFile
	End Function

	''' <summary>
	''' Applies the path overload to the attachment's stored Percorso.
	''' </summary>
	Public Function ALLEGATI_GetNomeFile(pAllegato As CAllegato) As String
		Return ALLEGATI_GetNomeFile(pAllegato.Percorso)
	End Function

	''' <summary>
	''' When the object has an "Allegati" detail collection, that collection is reloaded and then
	''' filtered by the overload below. Otherwise an empty CAllegato collection is returned.
	''' </summary>
	Public Function ALLEGATI_GetDoppioni(ByRef pAllegatiA As CPerElement, pDescrizione As String, pData As Date, pIdAllegatoDaEscludere As Integer) As CPerCollection
		Dim Ris As CPerCollection
		Dim qct_Allegati As CPerCollection

		qct_Allegati = New CPerCollection(True, Nothing, MainDB)
		qct_Allegati.CaricaElementi(GetType(CAllegato))

		If pAllegatiA.ElencoDettagli.TrovaDalNome("Allegati") IsNot Nothing Then
			' Replaces the freshly created collection with the object's own detail collection, so
			' Carica reloads that one.
			qct_Allegati = pAllegatiA.ElencoDettagli.TrovaDalNome("Allegati")
			qct_Allegati.Carica(True, TipoCaricamentoFigli.Delegato, Nothing)

			Ris = ALLEGATI_GetDoppioni(qct_Allegati, pDescrizione, pData, pIdAllegatoDaEscludere)
		Else
			Ris = qct_Allegati
		End If

		Return Ris
	End Function

	''' <summary>
	''' Collects, into a new collection, the attachments whose description matches pDescrizione
	''' ignoring case, skipping the id pIdAllegatoDaEscludere. If pData is the default Date, the
	''' date is ignored; otherwise Data must be exactly equal.
	''' </summary>
	Public Function ALLEGATI_GetDoppioni(ByRef pAllegati As CPerCollection, pDescrizione As String, pData As Date, pIdAllegatoDaEscludere As Integer) As CPerCollection
		Dim qct_Allegati As CPerCollection
		Dim Allegato As CAllegato
		Dim DescrDaTrovare As String

		qct_Allegati = New CPerCollection(True, Nothing, MainDB)
		qct_Allegati.CaricaElementi(GetType(CAllegato))

		If pAllegati.Count > 0 Then
			DescrDaTrovare = pDescrizione.ToLower
			For Each Allegato In pAllegati
				If Allegato.Id <> pIdAllegatoDaEscludere Then
					If Allegato.Descrizione.ToLower = DescrDaTrovare Then
						If pData = Nothing OrElse Allegato.Data = pData Then
							qct_Allegati.AggiungiNuovo(Allegato)

						End If
					End If
				End If

			Next
		End If
		Return qct_Allegati
	End Function

	''' <summary>
	''' Returns "&lt;year-month attachments folder&gt;\&lt;MasterGuid, joined with
	''' pNomeFileAggiuntivo using "-"&gt;_^_&lt;original file name&gt;". The "_^_" marker lets
	''' ALLEGATI_GetNomeFile recover the original name. It returns "" when no folder can be made.
	''' </summary>
	Public Function ALLEGATI_SuggerisciPercorsoFile(pAllegato As CAllegato, Optional pNomeFileAggiuntivo As String = "") As String
		Dim PathAllegati As String
		Dim NomeFile As String

		PathAllegati = ALLEGATI_SuggerisciCartellaDefault(pAllegato.Data)

		If PathAllegati <> "" Then
			NomeFile = Txt_ConcatenaStringa(pAllegato.MasterGuid, pNomeFileAggiuntivo, "-")
			NomeFile &= "_^_" & My.Computer.FileSystem.GetName(pAllegato.Percorso)

			PathAllegati &= "\" & NomeFile
		End If

		Return PathAllegati

	End Function

	''' <param name="pElemento">
	''' Per la gestione degli allegati è necessario passare come oggetto un elemento di dettaglio.
	''' </param>
	Public Sub ALLEGATI_OGGETTO_Mostra(pElemento As CPerElement, Optional pNomeCollezioneAllegatiDaRicaricare As String = "Allegati")
		Dim AllegatoDiOggetto As CAllegatiOggetto

		If pElemento.State = PerState.psNoModificato Then
			AllegatoDiOggetto = New CAllegatiOggetto
			AllegatoDiOggetto.LinkOggetto = pElemento
			AllegatoDiOggetto.RichiamaModificaModale
			If pNomeCollezioneAllegatiDaRicaricare <> "" Then
				' After editing, the element is set back to unmodified, its named attachment
				' collection is reloaded and the controls bound to its operations are refreshed.
				' An empty collection name skips all three steps.
				pElemento.ForzaStato(PerState.psNoModificato)
				pElemento.ElencoDettagli.TrovaDalNome(pNomeCollezioneAllegatiDaRicaricare).Carica(True, TipoCaricamentoFigli.Delegato, Nothing)
				MainController.RefreshControls(pElemento.ElencoOperazioni)
			End If
		Else
			MSMsgBox("Per visualizzare la lista degli allegati è necessario salvare o annullare le modifiche in corso sull'oggetto", Nothing, MsgBoxStyle.Exclamation)
		End If
	End Sub

	''' <summary>
	''' Turns each generated PDF into a new CAllegato with the link, type, path, description, date,
	''' online flag and rights taken from the standard settings. The collection is returned without
	''' any save call here.
	''' </summary>
	Public Function ALLEGATI_CreaDaDocumentiPDFService(ByRef pImpostazioniStandard As CPubblica_ChiediDati, ByRef pDocumenti As CPdfServiceDocumentList) As CPerCollection
		Dim Allegato As CAllegato
		Dim Descrizione As String
		Dim DocumentoPdfService As CPdfServiceDocument
		Dim Collezione As CPerCollection
		Dim PathCondiviso As String

		Collezione = New CPerCollection(GetType(CAllegato))

		PathCondiviso = CartellaCondivisa_GetPercorso(False)

		For Each DocumentoPdfService In pDocumenti
			Allegato = New CAllegato

			' Link priority: the document's person when the precedence flag is set, then the
			' configured target, then the document's person anyway. If none is assigned,
			' LinkOggetto is left unset.
			If pImpostazioniStandard.AllegaConPrecedenzaAllaPersona AndAlso AssignedAndSet(DocumentoPdfService.Anagrafica) Then
				Allegato.LinkOggetto = DocumentoPdfService.Anagrafica
			ElseIf AssignedAndSet(pImpostazioniStandard.LinkAllegaA) Then
				Allegato.LinkOggetto = pImpostazioniStandard.LinkAllegaA
			ElseIf AssignedAndSet(DocumentoPdfService.Anagrafica) Then
				Allegato.LinkOggetto = DocumentoPdfService.Anagrafica
			End If

			Allegato.LinkTipo = pImpostazioniStandard.LinkTipoAllegato

			' Files in the temporary folder keep their full path. Any other file is stored
			' relative to the shared folder.
			If FILE_IsInCartellaTemp(DocumentoPdfService.NomeFileCreato) Then
				Allegato.Percorso = DocumentoPdfService.NomeFileCreato
			Else
				Allegato.Percorso = GetPercorsoRelativo(DocumentoPdfService.NomeFileCreato, PathCondiviso)
			End If

			Descrizione = FILE_GetNomeSenzaEstensione(DocumentoPdfService.NomeFileCreato)
			Allegato.Descrizione = Descrizione
			Allegato.Data = pImpostazioniStandard.Data
			Allegato.Gecoonline = pImpostazioniStandard.Gecoonline
			If Allegato.Gecoonline Then
				Allegato.IdCartellaGeCoOnline = pImpostazioniStandard.LinkCartellaWeb.IdCartellaWeb
				' Default rights are applied first, with the last argument True, and the
				' document-specific rights are then applied on top, with False. This order decides
				' which set takes effect.
				DIRITTI_AssegnaDirittiDaDefault(Allegato, Allegato.DirittiGecoonline, pImpostazioniStandard.DirittiGecoonline, True)
				DIRITTI_AssegnaDiritti(Allegato, Allegato.DirittiGecoonline, DocumentoPdfService.GetDiritti(Allegato), False)
			End If

			Collezione.AggiungiNuovo(Allegato)

		Next

		Return Collezione
	End Function

	''' <summary>
	''' True only when the file exists and has a length greater than zero. A missing or empty file
	''' gives False.
	''' </summary>
	Public Function FILE_EsisteNonVuoto(pPercorso As String) As Boolean
		If My.Computer.FileSystem.FileExists(pPercorso) AndAlso
			My.Computer.FileSystem.GetFileInfo(pPercorso).Length > 0 Then Return True
		Return False
	End Function

	''' <summary>
	''' Plain open-file dialog with an optional filter and start folder. It returns the chosen name,
	''' or "" when the dialog is not confirmed with OK.
	''' </summary>
	Public Function FILE_OpenDialog(pTitolo As String,
									Optional pCartella As String = "",
									Optional pFiltri As String = "") As String
		Dim CommonDialogFile As OpenFileDialog
		CommonDialogFile = New OpenFileDialog
		CommonDialogFile.Filter = pFiltri
		If pCartella <> "" Then CommonDialogFile.InitialDirectory = pCartella

		If CommonDialogFile.ShowDialog = System.Windows.Forms.DialogResult.OK Then
			Return CommonDialogFile.FileName
		Else
			Return ""
		End If

	End Function

End Module
