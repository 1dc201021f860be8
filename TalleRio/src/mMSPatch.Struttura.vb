' Runs one-off database patches that create catalog entries, rename stored class and table names,
' fix column types and fill in or move field values. Every function takes a sender and a
' checklist, which the shown bodies never read, and returns True when its steps went through and
' False when one failed, with most failures also logged through MainController. The work goes
' through the shared MainDB connection. Raw SQL steps are chained so a later statement runs only
' after the earlier one reports srOk, while catalog patches build entries through
' CatalogoGlobale_Crea or by persisting CCatalogo objects. Some patches look up existing rows
' first, so a second run leaves those rows alone.
Imports CrystalDecisions.CrystalReports.Engine
Imports MSControls
Imports TMaxLabCommon
Imports PresentazioneOrizzontaleScadenziario
Imports TalleRio.Controlli
Imports TalleRio.Entities

Partial Public Module mMSPatch
#Region "Patch di struttura"
	''' <summary>
	''' Builds a three-level catalog. It makes a 'GestoreServizi' entry under the 'Catalogo' domain,
	''' then the 'ServiziGeCo' and 'Rivenditori' subdomain entries, then seven service entries under
	''' ServiziGeCo. The parent has to be loaded or saved first, because both subdomains copy its
	''' Descrizione into their Dominio.
	''' </summary>
	Public Function PatchCreaCatalogoGestoreServizi(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wCatGestore As CCatalogo
		' The same collection is reused for all three lookups below.
		Dim wCollCatGestore As New CPerCollection(True, Nothing, MainDB)
		Dim wSql As String

		wSql = "Select * From Catalogo"
		wSql &= " Where Catalogo.Dominio = 'Catalogo'"
		wSql &= " And Catalogo.Descrizione = 'GestoreServizi'"
		wSql &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
		wCollCatGestore.CaricaDaQuery(wSql, True, MainDB, GetType(CCatalogo))
		' The parent is created only when the query finds no match; otherwise the first match is
		' reused.
		If wCollCatGestore.Count = 0 Then
			wCatGestore = New CCatalogo
			wCatGestore.Dominio = "Catalogo"
			wCatGestore.SottoDominio = "Tipi_Dominio"
			wCatGestore.Proteggi = True
			wCatGestore.Descrizione = "GestoreServizi"
			wCatGestore.DescrizioneBreve = "GS"
			wCatGestore.DescrizionePlurale = "GestoreServizi"
			' The result of Persisti is tested as a Boolean, and a true value is treated as a
			' failed save. In that case the patch stops before any child entry is created.
			If wCatGestore.Persisti Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: dominio 'Catalogo'", "Patch")
				Return False
			End If
		Else
			wCatGestore = wCollCatGestore(0)
		End If

		wSql = "Select * From Catalogo"
		wSql &= " Where Catalogo.Dominio = 'GestoreServizi'"
		wSql &= " And Catalogo.Descrizione = 'ServiziGeCo'"
		wSql &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
		wCollCatGestore.CaricaDaQuery(wSql, True, MainDB, GetType(CCatalogo))
		If wCollCatGestore.Count = 0 Then
			Dim wSottoDominio As New CCatalogo
			' Dominio becomes the parent's Descrizione, 'GestoreServizi', which is the value the
			' lookup above searches for, so a later run finds this row instead of adding another.
			wSottoDominio.Dominio = wCatGestore.Descrizione
			wSottoDominio.SottoDominio = "Tipi_Sotto_Dominio"
			wSottoDominio.Proteggi = True
			wSottoDominio.Descrizione = "ServiziGeCo"
			wSottoDominio.DescrizioneBreve = "ServiziGeCo"
			wSottoDominio.DescrizionePlurale = "ServiziGeCo"
			If wSottoDominio.Persisti Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: sottodominio 'ServiziGeCo' ", "Patch")
				Return False
			End If
		End If

		' Each service is added under 'ServiziGeCo' with the same code as its value and short
		' description. The first call that returns nothing stops the patch, and the entries after
		' it stay uncreated until the patch runs again.
		If Not Assigned(FunzioniEStampeBralaTix.CatalogoGlobale_Crea("ServiziGeCo", "770", "Modello 770", True, Nothing, True, False, "770", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: 770", "Patch")
			Return False
		End If

		If Not Assigned(FunzioniEStampeBralaTix.CatalogoGlobale_Crea("ServiziGeCo", "CU", "Certificazione Unica", True, Nothing, True, False, "CU", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: CU", "Patch")
			Return False
		End If

		If Not Assigned(FunzioniEStampeBralaTix.CatalogoGlobale_Crea("ServiziGeCo", "PRI", "Privacy", True, Nothing, True, False, "PRI", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: PRI", "Patch")
			Return False
		End If

		If Not Assigned(FunzioniEStampeBralaTix.CatalogoGlobale_Crea("ServiziGeCo", "ONL", "Sito condominiale", True, Nothing, True, False, "ONL", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: ONL", "Patch")
			Return False
		End If

		If Not Assigned(FunzioniEStampeBralaTix.CatalogoGlobale_Crea("ServiziGeCo", "BAK", "Backup online", True, Nothing, True, False, "BAK", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: BAK", "Patch")
			Return False
		End If

		If Not Assigned(FunzioniEStampeBralaTix.CatalogoGlobale_Crea("ServiziGeCo", "PEC", "PEC", True, Nothing, True, False, "PEC", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: PEC", "Patch")
			Return False
		End If

		If Not Assigned(FunzioniEStampeBralaTix.CatalogoGlobale_Crea("ServiziGeCo", "GECO", "GECO", True, Nothing, True, False, "GECO", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: GECO", "Patch")
			Return False
		End If

		' Uses the same check-then-create pattern as ServiziGeCo, here for the 'Rivenditori'
		' subdomain.
		wSql = "Select * From Catalogo"
		wSql &= " Where Catalogo.Dominio = 'GestoreServizi'"
		wSql &= " And Catalogo.Descrizione = 'Rivenditori'"
		wSql &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
		wCollCatGestore.CaricaDaQuery(wSql, True, MainDB, GetType(CCatalogo))
		If wCollCatGestore.Count = 0 Then
			Dim wSottoDominio As New CCatalogo
			wSottoDominio.Dominio = wCatGestore.Descrizione
			wSottoDominio.SottoDominio = "Tipi_Sotto_Dominio"
			wSottoDominio.Proteggi = True
			wSottoDominio.Descrizione = "Rivenditori"
			wSottoDominio.DescrizioneBreve = "Rivenditori"
			wSottoDominio.DescrizionePlurale = "Rivenditori"
			If wSottoDominio.Persisti Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: sottodominio 'Rivenditori' ", "Patch")
				Return False
			End If
		End If

		Return True
	End Function

	''' <summary>
	''' Rewrites RegistroLog.Tabella values that MainDB can no longer map to a class. For each such
	''' name it reads one Operazione text and takes its third space-separated word as the new name.
	''' For example, "Modifica record CFoo x" splits into four words, index 2 is "CFoo", and every
	''' row with that Tabella becomes "CFoo". It always returns True, and failed updates are only
	''' logged.
	''' </summary>
	Function PatchCorreggiNomeTabellaInLogOperazioni(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wGestDB As New CGestoreDB
		Dim wNomeClasse As String
		Dim wNomeTabella As String
		Dim wSql As String
		Dim wIndice As Integer

		Dim wListaTabelle As List(Of Object) = MainDB.GetListaValoridaSql("Select distinct Tabella from RegistroLog")
		If wListaTabelle.Count > 0 Then
			For wIndice = 0 To wListaTabelle.Count - 1
				' If the value cannot be converted to a string, the name becomes empty and the
				' next check skips it.
				Try
					wNomeTabella = CStr(wListaTabelle(wIndice) & "")
				Catch ex As Exception
					wNomeTabella = ""
				End Try

				If wNomeTabella <> "" Then
					If Not Assigned(MainDB.TrovaClasseDalNomeTabella(wNomeTabella)) Then
						' With limit 1, a single row decides the class word for every row that
						' shares this table name.
						wSql = "Select operazione from registrolog where tabella = " & QuotaStringa(wNomeTabella) & " limit 1 "
						wNomeClasse = MainDB.LeggiDaSql(wSql)
						Dim wParole() As String = Split(wNomeClasse & "", " ")
						' An operation text with fewer than three words leaves the name empty, so
						' those rows are not updated.
						If wParole.Length > 2 Then
							wNomeClasse = CStr(wParole.GetValue(2))
						Else
							wNomeClasse = ""
						End If
						If wNomeClasse <> "" Then
							wSql = "Update registrolog set tabella = " & QuotaStringa(wNomeClasse) & " where tabella = " & QuotaStringa(wNomeTabella)
							If MainDB.EseguiSql(wSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srErroreGenerico Then
								MainController.ScriviLog(TipoLog.Errore, "PatchCorreggiNomeTabellaInLogOperazioni", wSql, "fallito")
							End If
						End If
					End If
				End If
			Next
		End If
		Return True
	End Function

	''' <summary>
	''' Finds every prototype field of type ftCurrency and runs an ALTER TABLE built by AlterField
	''' for its table.
	''' </summary>
	Public Function PatchCorreggiCampiCurrency(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wRett As Boolean
		Dim wPrototipo As CPerElement = Nothing
		Dim wCampo As CPerField
		Dim wComando As String

		Try
			For Each wPrototipo In MainDB.ListaPrototipi
				For Each wCampo In wPrototipo.ElencoCampi
					If wCampo.FieldType = PerFieldType.ftCurrency Then
						' The field is flagged with a type error before AlterField is called, so
						' AlterField sees it in that state when building the clause.
						wCampo.UltimaVerifica = SqlRisultato.srErroreCampoTipo
						wComando = "ALTER TABLE " & wPrototipo.NomeTabella & " " & MainDB.AlterField("", wCampo)
						If wComando <> "" Then
							' AlterField output may hold several statements joined by "|$|", and
							' only the first one is executed.
							wComando = SplitInList(wComando, "|$|")(0)
							' This inner Try means a failing field is logged and the loop goes on
							' to the next one. wRett stays False only when an error escapes the
							' loops themselves.
							Try
								If MainDB.EseguiSql(wComando, "", True, True, False, Nothing, Nothing, True, "") <> SqlRisultato.srOk Then
									MainController.ScriviLog(TipoLog.Errore, "PatchCorreggiCampiCurrency", _
									 "Impossibile correggere il campo " & wCampo.FieldName, _
									 "IN " & wPrototipo.NomeTabella)
								End If
							Catch ex As Exception
								MainController.ScriviLog(TipoLog.Errore, "PatchCorreggiCampiCurrency", _
								 "Impossibile correggere il campo " & wCampo.FieldName, _
								 "IN " & wPrototipo.NomeTabella, ex)
							End Try
						End If
					End If
				Next
			Next

			wRett = True

		Catch ex As Exception
			MainController.ScriviLog(TipoLog.Errore, "PatchCorreggiCampiCurrency", _
			 "Impossibile eseguire l'operazione", _
			 "IN " & wPrototipo.NomeTabella, ex)
		End Try

		Return wRett
	End Function

	''' <summary>
	''' Fills in empty site-visibility flags on work sheets from Non_Spedire_Su_Sito: 'N' sets both
	''' flags to 'S', and 'S' sets both to 'N'. Only rows where both flags are Null are touched, so
	''' rows with any other Non_Spedire_Su_Sito value keep their Nulls. The second update runs only
	''' after the first succeeds.
	''' </summary>
	Public Function Patch_AggiornaVisibilitàOnlineSchedeLavoro(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wSql As String

		wSql = "Update SchedeLavori" & _
		  " Set Sito_Visibile_Condomini = 'S'" & _
		  ", Sito_Visibile_Fornitori = 'S'" & _
		  " Where (Non_Spedire_Su_Sito = 'N')" & _
		  " And (Sito_Visibile_Condomini Is Null)" & _
		  " And (Sito_Visibile_Fornitori Is Null) "
		If MainDB.ExecuteSqlNow(Nothing, wSql) = SqlRisultato.srOk Then
			wSql = "Update SchedeLavori" & _
			  " Set Sito_Visibile_Condomini = 'N'" & _
			  ", Sito_Visibile_Fornitori = 'N'" & _
			  " Where (Non_Spedire_Su_Sito = 'S')" & _
			  " And (Sito_Visibile_Condomini Is Null)" & _
			  " And (Sito_Visibile_Fornitori Is Null)"
			Return (MainDB.ExecuteSqlNow(Nothing, wSql) = SqlRisultato.srOk)
		End If

		Return False
	End Function

	''' <summary>
	''' Moves parameter rows saved under the old class name to the runtime name of
	''' CFiscali_ImpostazioniGlobali and sets their parent description. SqlString quotes both
	''' values.
	''' </summary>
	Public Function Patch_NomeClasseImpostazioniFiscali(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wSql As String

		wSql = "Update parametri Set" & _
		  " nome_classe = " & MainDB.SqlString(GetType(CFiscali_ImpostazioniGlobali).Name) & _
		  ", nome_padre_oggetto = " & MainDB.SqlString("Fiscali - Impostazioni globali") & _
		  " Where (nome_classe = 'CEntratel_Flusso_ImpostazioniGlobali')"

		Return (MainDB.ExecuteSqlNow(Nothing, wSql) = SqlRisultato.srOk)
	End Function

	''' <summary>
	''' Runs four updates in a chain, each one only after the previous returns srOk. They enable the
	''' flag where it is Null on esercizi and condomini, then rename the class and the description
	''' in parametri. A failure stops the chain, and the steps already run are not undone here.
	''' </summary>
	Public Function Patch_UpdateStudiSettore2015(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wSql As String

		wSql = "Update esercizi Set abilita_studi_di_settore = 'S'" & _
		  " where abilita_studi_di_settore is null "
		If MainDB.ExecuteSqlNow(Nothing, wSql) = SqlRisultato.srOk Then
			wSql = "Update condomini Set abilita_studi_di_settore = 'S'" & _
			  " Where abilita_studi_di_settore is null"
			If MainDB.ExecuteSqlNow(Nothing, wSql) = SqlRisultato.srOk Then
				wSql = "Update parametri" & _
				  " Set nome_classe = 'CStudiDiSettore_Modello'" & _
				  " Where nome_classe = 'CStudiDiSettore_VK16U'"
				If MainDB.ExecuteSqlNow(Nothing, wSql) = SqlRisultato.srOk Then
					wSql = "Update parametri" & _
					  " Set descrizione = 'CStudiDiSettore_Modello'" & _
					  " Where descrizione = 'StudiDiSettoreVK16U'"
					If MainDB.ExecuteSqlNow(Nothing, wSql) = SqlRisultato.srOk Then
						Return True
					End If
				End If
			End If
		End If

		Return False
	End Function

	''' <summary>
	''' Adds the 'VISONL' attachment type and returns False, with a log entry, when
	''' CatalogoGlobale_Crea gives back nothing.
	''' </summary>
	Public Function PatchCreaCatalogoAllegati_1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", "VISONL", "Visura online", True, Nothing, True, False, "VISONL", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato 'VISONL' ", "Patch")
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Recomputes the short and long description of every real-estate unit, loaded in Id_Scala
	''' order, and shows progress labelled with the owning condominium's short description.
	''' </summary>
	Public Function PatchAggiornaDescrizioniUI(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Const wTitolo As String = "Aggiornamento descrizione U.I."
		Dim wColl As New CPerCollection(True, Nothing, MainDB)
		Dim wUI As CUnitàImmobiliare
		Dim wProgresso As New CProgressoOperazione

		wColl.ListaOrdinamenti.Add("Id_Scala")
		wColl.CaricaElementi(GetType(CUnitàImmobiliare))

		' The progress range runs from 0 to the number of units, and wIndice moves it one step for
		' each unit.
		wProgresso.Inizializza(True, 0, wColl.Count, 3)
		Dim wIndice As Integer = 0
		For Each wUI In wColl
			wIndice += 1
			wUI.SysDescrizioneBreve = wUI.CreaDescrizioneBreve
			wUI.SysDescrizioneLunga = wUI.CreaDescrizioneLunga
			wProgresso.Aggiorna(wIndice, wTitolo, wUI.LinkScala.LinkEdificio.LinkCondominio.SysDescrizioneBreve)
			' Units whose descriptions came out unchanged are not saved.
			If wUI.State <> PerState.psNoModificato Then wUI.Persisti(False, True, True)
		Next
		wProgresso.Termina()

		Return True
	End Function

	''' <summary>
	''' Drops the table only on an existing database, and skips the step on one just created. The
	''' EseguiSql result is ignored, so the patch returns True even when the drop fails.
	''' </summary>
	Public Function PatchEliminaTabelleObsolete3(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wSql As String
		If Not MainInstaller.DBAppenaCreato Then
			wSql = "DROP Table SeqCodiceBarCodeRat"
			MainDB.EseguiSql(wSql, "", True, True, False, Nothing, Nothing, False, "")
		End If

		Return True
	End Function

	''' <summary>
	''' Copies sysutils into tag wherever tag is Null, then clears sysutils on every attachment row,
	''' including rows whose tag was already set. The clearing runs only after the copy succeeds.
	''' </summary>
	Public Function Patch_UpdateTagAllegati(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wSql As String

		wSql = "Update allegati" & _
		  " Set tag = sysutils" & _
		  " Where tag is null"
		If MainDB.ExecuteSqlNow(Nothing, wSql) = SqlRisultato.srOk Then
			wSql = "Update allegati" & _
			  " Set sysutils = null"

			Return (MainDB.ExecuteSqlNow(Nothing, wSql) = SqlRisultato.srOk)
		End If

		Return False
	End Function

	''' <summary>
	''' Succeeds when CatalogoGlobale_Crea returns a catalog entry; wRis only records that outcome
	''' as srOk.
	''' </summary>
	Function PatchAggiungiCatalogoModelloEtichettaRegistrazione(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wRis As SqlRisultato = SqlRisultato.srNonEseguito
		Dim wCatalogo As CCatalogo

		wCatalogo = CatalogoGlobale_Crea("TipiImpaginazione", "ETREG", "Etichetta registrazione contabile", True, Nothing, True, False, "", "", 0, False)
		If Assigned(wCatalogo) Then
			wRis = SqlRisultato.srOk
		End If

		Return (wRis = SqlRisultato.srOk)
	End Function

	''' <summary>
	''' Works like the registration-label patch above, here for the 'ETPAG' layout type.
	''' </summary>
	Function PatchAggiungiCatalogoModelloEtichettaPagamento(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wRis As SqlRisultato = SqlRisultato.srNonEseguito
		Dim wCatalogo As CCatalogo

		wCatalogo = CatalogoGlobale_Crea("TipiImpaginazione", "ETPAG", "Etichetta pagamento", True, Nothing, True, False, "", "", 0, False)
		If Assigned(wCatalogo) Then
			wRis = SqlRisultato.srOk
		End If

		Return (wRis = SqlRisultato.srOk)
	End Function

	''' <summary>
	''' Adds four attachment types whose codes come from GetCodiceServizio. It then turns the old
	''' 'VISONL' type into the VisuraUI type and finally re-codes attachment barcodes that still
	''' carry the 'VISONL' prefix.
	''' </summary>
	Public Function PatchCreaCatalogoAllegati_2(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wCodice As String

		wCodice = MainGestoreMisterDoc.GetCodiceServizio(eTipoServizioMisterDoc.VisuraFabbricato)
		If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", wCodice, "Visura fabbricato", True, Nothing, True, False, wCodice, "Visure fabbricati", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato '" & wCodice & "'", "Patch")
			Return False
		End If

		wCodice = MainGestoreMisterDoc.GetCodiceServizio(eTipoServizioMisterDoc.ControlloResidenza)
		If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", wCodice, "Controllo residenza", True, Nothing, True, False, wCodice, "Controlli residenza", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato '" & wCodice & "'", "Patch")
			Return False
		End If

		wCodice = MainGestoreMisterDoc.GetCodiceServizio(eTipoServizioMisterDoc.VisuraCameraleSemplice)
		If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", wCodice, "Visura camerale semplice", True, Nothing, True, False, wCodice, "Visure camerali semplici", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato '" & wCodice & "'", "Patch")
			Return False
		End If

		wCodice = MainGestoreMisterDoc.GetCodiceServizio(eTipoServizioMisterDoc.VisuraCatastaleNazionale)
		If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", wCodice, "Visura catastale nazionale", True, Nothing, True, False, wCodice, "Visure catastali nazionali", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato '" & wCodice & "'", "Patch")
			Return False
		End If

		' The old entry is found by its Valore 'VISONL'. If it exists, its value and short
		' description become the VisuraUI code.
		Dim wCatalogoVisuraUpdate As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiAllegato").TrovaIlPrimoDalValoreDelCampo("Valore", "VISONL", False)
		If AssignedAndSet(wCatalogoVisuraUpdate) Then
			wCatalogoVisuraUpdate.Valore = MainGestoreMisterDoc.GetCodiceServizio(eTipoServizioMisterDoc.VisuraUI)
			wCatalogoVisuraUpdate.DescrizioneBreve = wCatalogoVisuraUpdate.Valore
			wCatalogoVisuraUpdate.Descrizione = "Visura immobile"
			wCatalogoVisuraUpdate.DescrizionePlurale = "Visure immobili"
			' A true result from Persisti means the save failed, so the patch returns False before
			' touching any attachment.
			If wCatalogoVisuraUpdate.Persisti(True, True, True) Then
				Return False
			End If
		End If

		Dim wColl As New CAllegati
		Dim wAllegato As CAllegato
		Dim wCatalogoVisuraImmobile As CCatalogo = MainGestoreMisterDoc.GetCatalogoServizio(eTipoServizioMisterDoc.VisuraUI)
		Dim wCatalogoVisuraCondominio As CCatalogo = MainGestoreMisterDoc.GetCatalogoServizio(eTipoServizioMisterDoc.VisuraFabbricato)

		' The attachment details are filtered to the VisuraUI type with Attivi set to False. Only
		' attachments whose barcode starts with 'VISONL' are changed below.
		wColl.Tipi.Add(wCatalogoVisuraImmobile)
		wColl.Attivi = False
		For Each wDettaglio As CAllegati_Dettaglio In wColl.Dettagli
			wAllegato = wDettaglio.LinkAllegato
			If wAllegato.Barcode <> "" AndAlso wAllegato.Barcode.StartsWith("VISONL") Then
				' For example, barcode "VISONL123" leaves the suffix "123". For a CCondominio
				' owner it becomes the VisuraFabbricato code followed by "123", and its type
				' changes too. For other owner classes the barcode and type stay as they are, but
				' the flag on the next branch is still set.
				wCodice = wAllegato.Barcode.Replace("VISONL", "")
				If wAllegato.ClasseElemento = "CCondominio" Then
					wAllegato.Barcode = wCatalogoVisuraCondominio.Valore & wCodice
					wAllegato.LinkTipo = wCatalogoVisuraCondominio
				ElseIf wAllegato.ClasseElemento = "CUnitàImmobiliare" Then
					wAllegato.Barcode = wCatalogoVisuraImmobile.Valore & wCodice
					wAllegato.LinkTipo = wCatalogoVisuraImmobile
				End If
				wAllegato.IsMisterDoc = True
				' Only attachments with pending changes are saved, and the first failed save stops
				' the patch with False.
				If wAllegato.State <> PerState.psNoModificato Then
					If wAllegato.Persisti(True, True, True) Then
						Return False
					End If
				End If
			End If
		Next

		Return True
	End Function

	''' <summary>
	''' Renames the 'ET' layout entry, looked up by Valore, to the personal-data label. It returns
	''' True when the entry is missing or already has that description.
	''' </summary>
	Public Function PatchAggiornaNomeEtichette(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim wCatalogoEtichetta As CCatalogo

		wCatalogoEtichetta = CatalogoGlobale_Esiste("TipiImpaginazione", "ET", "Valore", False, Nothing, False, 5)
		If AssignedAndSet(wCatalogoEtichetta) Then
			wCatalogoEtichetta.Descrizione = "Etichette - dati anagrafici"
			If wCatalogoEtichetta.State <> PerState.psNoModificato Then
				' Here the result of Persisti is compared with srOk, so any other result makes the
				' patch return False.
				Return (wCatalogoEtichetta.Persisti = SqlRisultato.srOk)
			End If
		End If

		Return True
	End Function
#End Region
End Module
