' Data patches that each bring catalog entries or stored records up to a required shape, all with
' the same signature and a Boolean result; vSender and vCheckList are never read here. Most
' patches ensure entries exist through CatalogoGlobale_Crea. Some first make sure a header row
' exists in the Catalogo table, found by Dominio, Sotto_Dominio and Descrizione and created with
' Proteggi set when absent. A header's Descrizione becomes the domain name its values are created
' under. Others rewrite descriptions of entries taken from global collections, or backfill columns
' with SQL. Every failure is logged through MainController.ScriviLog under "Patch" and reported as
' False.
Imports TalleRio.FunzioniGlobali

Partial Public Module mMSPatch

#Region " Aggiornamenti "
	''' <summary>
	''' Ensures the 'CategorieRegistrazione' header row exists under domain 'Registrazioni
	''' Contabili', then ensures its PROC value; the result reflects the header save or the PROC
	''' creation, whichever fails first.
	''' </summary>
	Public Function PatchCreaCatalogoCategoriaRegistrazioniContabili(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim lCatalogo As CCatalogo
		Dim lSQL As String
		Dim lColl As New CPerCollection(True, Nothing, MainDB)

		' The header is matched on all three columns, so a row differing in any one of them is not
		' found and a new header is created.
		lSQL = "Select * From Catalogo"
		lSQL &= " Where Catalogo.Dominio = 'Registrazioni Contabili'"
		lSQL &= " And Catalogo.Descrizione = 'CategorieRegistrazione'"
		lSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"

		lColl.CaricaDaQuery(lSQL, True, MainDB, GetType(CCatalogo))
		' No header yet: build one as a protected 'Tipi_Sotto_Dominio' row whose three description
		' fields all carry the domain name later passed to CatalogoGlobale_Crea.
		If lColl.Count = 0 Then
			lCatalogo = New CCatalogo
			lCatalogo.Dominio = "Registrazioni Contabili"
			lCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
			lCatalogo.Proteggi = True
			lCatalogo.Descrizione = "CategorieRegistrazione"
			lCatalogo.DescrizioneBreve = "CategorieRegistrazione"
			lCatalogo.DescrizionePlurale = "CategorieRegistrazione"
			' If the header cannot be saved the patch stops before creating any value, so PROC is
			' never added under a missing header.
			If lCatalogo.Persisti <> TMaxItemSaveTypeResult.stOK Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo 'CategorieRegistrazione'", "Patch")
				PatchCreaCatalogoCategoriaRegistrazioniContabili = False

				Exit Function
			End If
		Else
			' With several matching rows only the first is used; here it only supplies text for
			' the log message.
			lCatalogo = lColl(0)
		End If
		' The values go in domain "CategorieRegistrazione", which is the header's Descrizione;
		' changing one without the other separates the values from their header.
		If Not Assigned(CatalogoGlobale_Crea("CategorieRegistrazione", "PROC", "Spese di procedura", True, , , , "PROC")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & lCatalogo.Descrizione & "': PROC", "Patch")
			PatchCreaCatalogoCategoriaRegistrazioniContabili = False
		Else
			PatchCreaCatalogoCategoriaRegistrazioniContabili = True
		End If
	End Function

	''' <summary>
	''' Renames the entry whose Valore is "112" in both the TipiCategorie and TipiNumeriUtili
	''' collections; each collection is handled independently and a missing entry is skipped.
	''' </summary>
	Public Function PatchAggiornaDicituraProntoIntervento(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim lCategoria As CCatalogo

		lCategoria = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "112")
		If AssignedAndSet(lCategoria) Then
			lCategoria.Descrizione = "Pronto intervento"
			' The save runs only when State is no longer psNoModificato, so an entry whose State
			' stays unchanged after the assignment is not written again.
			If lCategoria.State <> PerState.psNoModificato Then
				lCategoria.Persisti(, , True)
			End If
		End If
		lCategoria = MainDB.TrovaCollezioneGlobale("TipiNumeriUtili").TrovaIlPrimoDalValoreDelCampo("Valore", "112")
		If AssignedAndSet(lCategoria) Then
			lCategoria.Descrizione = "Pronto intervento"
			If lCategoria.State <> PerState.psNoModificato Then
				lCategoria.Persisti(, , True)
			End If
		End If

		' Reports True whether or not either entry was found or saved.
		PatchAggiornaDicituraProntoIntervento = True
	End Function

	''' <summary>
	''' Adds the single CSV value to the OrigineBarcode domain; the result mirrors whether
	''' CatalogoGlobale_Crea returned an object.
	''' </summary>
	Public Function PatchAggiungiCatalogoOrigineBarcode_CSV(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		If Not Assigned(CatalogoGlobale_Crea("OrigineBarcode", "CSV", "Incassi CSV")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo ""Origine barcode"": 'CSV' ", "Patch")
			PatchAggiungiCatalogoOrigineBarcode_CSV = False
		Else
			PatchAggiungiCatalogoOrigineBarcode_CSV = True
		End If
	End Function

	Public Function PatchAggiornaRivenditoreMBS(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		PatchAggiornaRivenditoreMBS = True
	End Function

	''' <summary>
	''' Builds a three-level chain: the 'FatturazioneElettronica' domain row must already exist, the
	''' 'SDI_StatoXML' sub-domain is created under it if needed, then every state value is ensured
	''' and invoices lacking a state are backfilled.
	''' </summary>
	Public Function PatchCatalotoSDI_Stato(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim lCatalogoPadre As CCatalogo
		Dim lCatalogoSDI_Stato As CCatalogo
		Dim lSQL As String
		Dim lStatoLista As CCatalogo

		' The parent is not created here; without it the patch logs an error and returns False
		' having changed nothing.
		lSQL = "Select * From Catalogo"
		lSQL &= " Where Catalogo.Dominio = 'Catalogo'"
		lSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
		lSQL &= " And Catalogo.Descrizione = 'FatturazioneElettronica'"

		Dim lColl As New CPerCollection(GetType(CCatalogo))
		lColl.CaricaDaQuery(lSQL, True, MainDB, GetType(CCatalogo))
		If lColl.Count = 0 Then
			MainController.ScriviLog(TipoLog.Errore, "Catalogo dominio fatturazione elettronica non trovato", "Patch")
			PatchCatalotoSDI_Stato = False

			Exit Function
		Else
			lCatalogoPadre = lColl(0)

			' The child row's Dominio is the parent's Descrizione: parent Descrizione
			' 'FatturazioneElettronica' gives a child with Dominio 'FatturazioneElettronica' and
			' Descrizione 'SDI_StatoXML', whose values then live in domain 'SDI_StatoXML'. The
			' parent text is quoted through SqlString.
			lSQL = "Select * From Catalogo"
			lSQL &= " Where Catalogo.Dominio = " & MainDB.SqlString(lCatalogoPadre.Descrizione)
			lSQL &= " And Catalogo.Descrizione = 'SDI_StatoXML'"
			lSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"

			lColl.CaricaDaQuery(lSQL, True, MainDB, GetType(CCatalogo))
			If lColl.Count = 0 Then
				' Same protected sub-domain layout as the other header rows: Descrizione,
				' DescrizioneBreve and DescrizionePlurale all equal the domain name.
				lCatalogoSDI_Stato = New CCatalogo
				lCatalogoSDI_Stato.Dominio = lCatalogoPadre.Descrizione
				lCatalogoSDI_Stato.SottoDominio = "Tipi_Sotto_Dominio"
				lCatalogoSDI_Stato.Proteggi = True
				lCatalogoSDI_Stato.Descrizione = "SDI_StatoXML"
				lCatalogoSDI_Stato.DescrizioneBreve = "SDI_StatoXML"
				lCatalogoSDI_Stato.DescrizionePlurale = "SDI_StatoXML"
				If lCatalogoSDI_Stato.Persisti <> TMaxItemSaveTypeResult.stOK Then
					MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoPadre.Descrizione & ": sottodominio 'SDI_StatoXML' ", "Patch")
					PatchCatalotoSDI_Stato = False

					Exit Function
				End If
			Else
				lCatalogoSDI_Stato = lColl(0)
			End If

			' The values are created one by one and the first failure ends the patch, leaving any
			' earlier values in place. The number passed last is also written into the log
			' message.
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "???", "Non definito", True, , , , 0)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 0, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "-", "Non ancora elaborato", True, , , , 5)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 5, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "XML", "Creato file XML", True, , , , 10)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 10, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "PREP", "In preparazione", True, , , , 20)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 20, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "ATT", "In attesa di prelievo dall'A.d.E.", True, , , , 30)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 30, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "ERR", "Rifiutato con errori", True, , , , 50)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 50, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "OK", "Accettato dall'A.d.E.", True, , , , 60)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 60, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			' Creation order and the numbers differ: this value gets 25 and the next one 40 after
			' 60 was already used, so the numbers, not the call order, set their relative
			' position.
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "N.D.", "File non elaborabile", True, , , , 25)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 25, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "PREL", "File prelevato dall'A.d.E.", True, , , , 40)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 40, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "OK_IC", "OK (impossibile consegnare)", True, , , , 57)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 57, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("SDI_StatoXML", "OK_MC", "OK (tentativo consegna fallito)", True, , , , 55)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoSDI_Stato.Descrizione & ": " & 55, "Patch")
				PatchCatalotoSDI_Stato = False

				Exit Function
			End If

			' Runs only after all state values exist, so the lookup for Non_Ancora_Elaborato can
			' find its entry. Its Id is then written into every fatturestudio row whose
			' sdi_id_stato is null. Rows that already have a state are left unchanged.
			lStatoLista = CATALOGO_GetStatoSDI(eSDI_StatoXML.Non_Ancora_Elaborato)
			lSQL = "update fatturestudio set sdi_id_stato = " & lStatoLista.Id & " Where sdi_id_stato is null"
			MainDB.EseguiSql(lSQL, , , , , , , True)
		End If

		PatchCatalotoSDI_Stato = True
	End Function

	''' <summary>
	''' Adjusts the TipoSpesaCertificazioneStraordinaria domain: possibly recodes one entry from Z
	''' to S, rewrites the text of D, then ensures Q, R, T, U and V exist.
	''' </summary>
	Public Function PatchAggiungiTipoInterventoCLPC_2018(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim lCatalogo As CCatalogo

		'Se il codice S non esiste, verifico se la tipologia bonus verde è stata registrata
		'con il codice Z e in tal caso la correggo in S
		lCatalogo = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria").TrovaIlPrimoDalValoreDelCampo("Valore", "S")
		If AssignedAndSet(lCatalogo) Then
			'Il codice S esiste già: non faccio niente
		Else
			lCatalogo = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria").TrovaIlPrimoDalValoreDelCampo("Valore", "Z")
			' The Z entry is recoded only when its lower-cased description starts with "bonus
			' verde", so "Bonus Verde 36%" qualifies but any other Z entry is left alone.
			If AssignedAndSet(lCatalogo) AndAlso lCatalogo.Descrizione.ToLower.StartsWith("bonus verde") Then
				' Valore and DescrizioneBreve are both set to S so the code and its short label
				' stay equal, as they are for the values created below.
				lCatalogo.Valore = "S"
				lCatalogo.DescrizioneBreve = "S"
				If lCatalogo.State <> PerState.psNoModificato Then
					lCatalogo.Persisti(, , True)
				End If
			End If
		End If

		' D keeps its code; only its description is replaced, and only if the entry exists.
		lCatalogo = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria").TrovaIlPrimoDalValoreDelCampo("Valore", "D")
		If AssignedAndSet(lCatalogo) Then
			lCatalogo.Descrizione = "Intervento su involucro di edificio esistente, tranne serramenti ed infissi"
			If lCatalogo.State <> PerState.psNoModificato Then
				lCatalogo.Persisti(, , True)
			End If
		End If

		' The first failed creation ends the patch with False; entries added before it remain.
		If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "Q", "Riqualificazione energetica e SISMABONUS - 80%", True, , , , "Q")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipoSpesaCertificazioneStraordinaria - Q", "Patch")

			PatchAggiungiTipoInterventoCLPC_2018 = False
			Exit Function
		End If
		If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "R", "Riqualificazione energetica e SISMABONUS - 85%", True, , , , "R")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipoSpesaCertificazioneStraordinaria - R", "Patch")

			PatchAggiungiTipoInterventoCLPC_2018 = False
			Exit Function
		End If
		If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "T", "Acquisto e posa in opera di finestre comprensive di infissi", True, , , , "T")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipoSpesaCertificazioneStraordinaria - T", "Patch")

			PatchAggiungiTipoInterventoCLPC_2018 = False
			Exit Function
		End If
		If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "U", "Sostituzione impianti climatizzazione con caldaia a condensazione/generatori ibridi/pompe di calore", True, , , , "U")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipoSpesaCertificazioneStraordinaria - U", "Patch")

			PatchAggiungiTipoInterventoCLPC_2018 = False
			Exit Function
		End If
		If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "V", "Acquisto e posa in opera di micro generatori in sostituzione di impianti esistenti", True, , , , "V")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipoSpesaCertificazioneStraordinaria - V", "Patch")

			PatchAggiungiTipoInterventoCLPC_2018 = False
			Exit Function
		End If

		PatchAggiungiTipoInterventoCLPC_2018 = True
	End Function

	''' <summary>
	''' Adds the AZ value to TipiDicitura, reporting whether CatalogoGlobale_Crea returned an
	''' object.
	''' </summary>
	Public Function PatchAggiungiTipoCondominio_Azienda(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		If Not Assigned(CatalogoGlobale_Crea("TipiDicitura", "AZ", "Azienda", True, , , , "AZ")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipiDicitura - AZ", "Patch")
			PatchAggiungiTipoCondominio_Azienda = False
		Else
			PatchAggiungiTipoCondominio_Azienda = True
		End If
	End Function

	''' <summary>
	''' Same chain as the SDI state patch: requires 'FatturazioneElettronica', ensures the
	''' 'CondizioniPagamento' sub-domain under it, then ensures its three values.
	''' </summary>
	Public Function PatchCatalogoCondizioniPagamento(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim lCatalogoPadre As CCatalogo
		Dim lCatalogoPagamenti As CCatalogo
		Dim lSQL As String
		Dim lColl As CPerCollection

		lSQL = "Select * From Catalogo"
		lSQL &= " Where Catalogo.Dominio = 'Catalogo'"
		lSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
		lSQL &= " And Catalogo.Descrizione = 'FatturazioneElettronica'"

		lColl = New CPerCollection(GetType(CCatalogo))
		lColl.CaricaDaQuery(lSQL, True, MainDB, GetType(CCatalogo))
		If lColl.Count = 0 Then
			MainController.ScriviLog(TipoLog.Errore, "Catalogo dominio fatturazione elettronica non trovato", "Patch")
			PatchCatalogoCondizioniPagamento = False

			Exit Function
		Else
			lCatalogoPadre = lColl(0)

			lSQL = "Select * From Catalogo"
			lSQL &= " Where Catalogo.Dominio = " & MainDB.SqlString(lCatalogoPadre.Descrizione)
			lSQL &= " And Catalogo.Descrizione = 'CondizioniPagamento'"
			lSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"

			lColl.CaricaDaQuery(lSQL, True, MainDB, GetType(CCatalogo))
			If lColl.Count = 0 Then
				lCatalogoPagamenti = New CCatalogo
				lCatalogoPagamenti.Dominio = lCatalogoPadre.Descrizione
				lCatalogoPagamenti.SottoDominio = "Tipi_Sotto_Dominio"
				lCatalogoPagamenti.Proteggi = True
				lCatalogoPagamenti.Descrizione = "CondizioniPagamento"
				lCatalogoPagamenti.DescrizioneBreve = "CondizioniPagamento"
				lCatalogoPagamenti.DescrizionePlurale = "CondizioniPagamento"
				If lCatalogoPagamenti.Persisti <> TMaxItemSaveTypeResult.stOK Then
					MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoPadre.Descrizione & ": sottodominio 'CondizioniPagamento' ", "Patch")
					PatchCatalogoCondizioniPagamento = False

					Exit Function
				End If
			Else
				lCatalogoPagamenti = lColl(0)
			End If

			' These values pass only domain, code and description, unlike the state values, which
			' also pass further arguments.
			If Not Assigned(CatalogoGlobale_Crea("CondizioniPagamento", "TP01", "Pagamento a rate")) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoPagamenti.Descrizione & ": TP01", "Patch")
				PatchCatalogoCondizioniPagamento = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("CondizioniPagamento", "TP02", "Pagamento completo")) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoPagamenti.Descrizione & ": TP02", "Patch")
				PatchCatalogoCondizioniPagamento = False

				Exit Function
			End If
			If Not Assigned(CatalogoGlobale_Crea("CondizioniPagamento", "TP03", "Anticipo")) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lCatalogoPagamenti.Descrizione & ": TP03", "Patch")
				PatchCatalogoCondizioniPagamento = False

				Exit Function
			End If

			' True is set only on this path, after all three values exist.
			PatchCatalogoCondizioniPagamento = True
		End If
	End Function

	''' <summary>
	''' On failure the function value is never assigned, so it stays at the Boolean default False.
	''' </summary>
	Public Function PatchCreaCatalogoAllegati_XMLEFatt(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", "XML-FE", "XML - Fattura Elettronica")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato 'XML-FE' ", "Patch")
		Else
			PatchCreaCatalogoAllegati_XMLEFatt = True
		End If
	End Function

	''' <summary>
	''' Saves global electronic-invoice settings that turn off payment confirmation except for
	''' overdue payments. The outcome of Persisti is not checked, so True is returned whatever the
	''' save gives.
	''' </summary>
	Public Function PatchSetNonConfermaPagamentiEFATT(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim lImpostazioni As CFattureTelematiche_ImpostazioniGlobali

		lImpostazioni = New CFattureTelematiche_ImpostazioniGlobali
		lImpostazioni.ConfermaIPagamenti = False
		lImpostazioni.ConfermaSoloIPagamentiScaduti = True

		lImpostazioni.Persisti()

		PatchSetNonConfermaPagamentiEFATT = True
	End Function

	Public Function PatchModificaDicituraRID(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim lCatalogo As CCatalogo

		' Looks up the MP09 entry in TipiPagamento; unlike the other rename patches it tests only
		' for Nothing before changing the description.
		lCatalogo = CType(MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "MP09"), CCatalogo)
		If lCatalogo IsNot Nothing Then
			lCatalogo.Descrizione = "RID / Addebito diretto"
			' Saves only when the new description actually changed the entry's State.
			If lCatalogo.State <> PerState.psNoModificato Then
				lCatalogo.Persisti()
			End If
		End If

		PatchModificaDicituraRID = True
	End Function

	''' <summary>
	''' Sets importo_bollo to 0 on fatturestudio rows where it is null; rows with a value are
	''' untouched, so running it again changes nothing further.
	''' </summary>
	Public Function PatchInizializzaImportoBolloFattureStudio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim lSQL As String

		lSQL = "Update fatturestudio SET importo_bollo = 0"
		lSQL &= " Where (importo_bollo is null)"
		MainDB.EseguiSql(lSQL, , , , , , , False)

		PatchInizializzaImportoBolloFattureStudio = True
	End Function

	''' <summary>
	''' Adds four supplier categories to TipiCategorie in a nested chain: each is tried only if the
	''' previous one succeeded, and the first failure is logged and returns False.
	''' </summary>
	Public Function PatchAggiungiCategorieFornitori(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "LAB", "Laboratorio analisi")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'LAB' ", "Patch")
			PatchAggiungiCategorieFornitori = False
		Else
			If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "TERMOIDR", "Termoidraulico")) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'TERMOIDR' ", "Patch")
				PatchAggiungiCategorieFornitori = False
			Else
				If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "COMM", "Commerciante")) Then
					MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'COMM' ", "Patch")
					PatchAggiungiCategorieFornitori = False
				Else
					If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "OPMAC", "Operatore macchine (escavatore, ecc.)")) Then
						MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'OPMAC' ", "Patch")
						PatchAggiungiCategorieFornitori = False
					Else
						PatchAggiungiCategorieFornitori = True
					End If
				End If
			End If
		End If
	End Function

	''' <summary>
	''' Adds three reminder-letter types in the same nested chain, each passing True and False in
	''' the fourth and sixth positions.
	''' </summary>
	Public Function PatchCreaCatalogoSolleciti2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		If Not Assigned(CatalogoGlobale_Crea("TipiLettereSollecito", "AGGAVV", "Aggiornamento pratica legale", True, , False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo solleciti: 'AGGAVV' ", "Patch")
			PatchCreaCatalogoSolleciti2 = False
		Else
			If Not Assigned(CatalogoGlobale_Crea("TipiLettereSollecito", "VER2", "Seconda verifica", True, , False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo solleciti: 'VER2' ", "Patch")
				PatchCreaCatalogoSolleciti2 = False
			Else
				If Not Assigned(CatalogoGlobale_Crea("TipiLettereSollecito", "PREAVV", "Preavviso pratica legale", True, , False)) Then
					MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo solleciti: 'PREAVV' ", "Patch")
					PatchCreaCatalogoSolleciti2 = False
				Else
					PatchCreaCatalogoSolleciti2 = True
				End If
			End If
		End If
	End Function

#End Region

End Module
