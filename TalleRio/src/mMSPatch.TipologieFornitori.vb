' Holds one-off data patches; every function takes the same sender and CheckedListBox parameters
' and returns a Boolean success flag, usually after logging any detected failure under "Patch"
' through MainController.ScriviLog. Many add catalog entries through CatalogoGlobale_Crea and stop
' at the first one that returns Nothing, leaving earlier entries in place. Others rewrite catalog
' or parameter rows, rebuild table indexes, merge duplicate catalog entries, re-encrypt user
' passwords, or empty whole tables with direct SQL through MainDB. Objects loaded through the
' persistence layer are written back with Persisti only when their State is no longer
' psNoModificato.
Imports System.Data.Common
Imports MessaggiTrayGeco

Partial Public Module mMSPatch

	'PatchGeCo
	Public Function PatchCreaCatalogoServiziCanone_Lavori (ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vDominio As String, vValore As String, vDescrizione As String, vVisibile As Boolean
	
		vDominio = "ServiziGeCo"
		vValore = "GECOCAN"
		vDescrizione = "Canone assistenza annuale programma"
		vVisibile = True
	
		' Creates two ServiziGeCo entries in order, GECOCAN then SIN; a Nothing result is logged
		' and ends the patch with False, so if SIN fails the GECOCAN entry already created stays.
		If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, vValore, "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: " & vValore, "Patch", "", Nothing)
			return false
		End If
		vDominio = "ServiziGeCo"
		vValore = "SIN"
		vDescrizione = "Lavori & Sinistri"
		vVisibile = True
	
		If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, vValore, "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: " & vValore, "Patch", "", Nothing)
			return false
		End If
	
		Return True
	End Function

	''' <summary>
	''' Adds the single entry S to the TipoSpesaCertificazioneStraordinaria domain; unlike the
	''' ServiziGeCo patches it passes the fixed "Z" rather than vValore as the eighth argument, and
	''' a failure is logged with a fixed message before returning False.
	''' </summary>
	Public Function PatchAggiungiTipoIntervento_BonusVerde (ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vDominio As String, vValore As String, vDescrizione As String, vVisibile As Boolean
	
		vDominio = "TipoSpesaCertificazioneStraordinaria"
		vValore = "S"
		vDescrizione = "Bonus Verde - 36%"
		vVisibile = True
	
		If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "Z", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipoSpesaCertificazioneStraordinaria - S", "Patch", "", Nothing)
			return false
		End If
		Return True
	End Function

	''' <summary>
	''' Drops and rebuilds the indexes of each prototype table whose VirtualDB flag is off, showing
	''' a progress window while it goes.
	''' </summary>
	Public Function Patch_RicostruisciIndici(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vPrototipo As CPerElement
		Dim vNomeTabella As String, vSql As String, vDT As DataTable
		Dim vIndex As Integer = 0
		Dim vErrore As Boolean = False
		Dim vCatalogo As CPerCollection = new CPerCollection(GetType(CCatalogo), Nothing, Nothing)
	
	
		' The catalog load only gates the work: with zero catalog records no index is touched and
		' the function returns True.
		vCatalogo.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
		If vCatalogo.Count > 0 Then
			With New CProgressoOperazione
				.Inizializza(True, 0, MainDB.ListaPrototipi.Count, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
				For Each vPrototipo In MainDB.ListaPrototipi
					If Not vPrototipo.VirtualDB Then
	
						' The Try is per table, so a failure on one table does not stop the
						' others. Errors are logged, and the function then returns False.
						Try
							vIndex += 1
							.Aggiorna(vIndex, "Aggiornamento indici", "Tabella " & vIndex)
	
								' Indexes are dropped first and the cached list cleared, so the
								' schema read next reflects the table as it is after the drop.
								MainDB.DropTuttiGliIndici(vPrototipo.NomeTabella)
								vPrototipo.ElencoIndici = Nothing
	
								' The restriction array follows the ADO.NET Indexes collection
								' layout, with the table name in the third slot to limit the
								' result to this table.
								vDT = MainDB.Connection.GetSchema("Indexes", New String(){Nothing, Nothing, vPrototipo.NomeTabella, Nothing})
								vPrototipo.ElencoIndici.ControllaECostruisci(vDT, Nothing, Nothing)
	
	
						Catch ex As Exception
							' The message carries the table name and exception text; vErrore makes
							' the function return False only after the remaining tables have been
							' processed.
							MainController.ScriviLog(TipoLog.Errore, "Errore nell'aggiornamento degli indici della tabella: " & vPrototipo.NomeTabella & " - " & ex.Message, "Patch", "", Nothing)
							vErrore = True
						End Try
	
					End If
				Next vPrototipo
				' Termina runs after the loop whether or not some tables failed, before the error
				' flag decides the result.
				.Termina()
			End With
			If vErrore Then Return False
		End If
	
		Return True
	
	End Function
	
	''' <summary>
	''' Rewrites the descriptions of the catalog row with Valore ZB in domain CBI using
	''' accent-replaced text.
	''' </summary>
	Public Function Patch_FixAccentateCBI(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vSQL As String
		Dim vDescrizione As String
		Dim vSysLongDesc As String
		' Txt_SostituisciAccenti is called with True, and the same cleaned text goes into
		' descrizione and descrizione_plurale; sys_long_desc is that text followed by " -  ZB"
		' with two spaces after the dash.
		vDescrizione = FunzioniGlobali.Txt_SostituisciAccenti("Incasso certificati conformità",true)
		vSysLongDesc = vDescrizione & " -  ZB"
		
		vSQL = "Update catalogo set sys_long_desc = " & MainDB.SqlString(vSysLongDesc) & ", descrizione = " & MainDB.SqlString(vDescrizione) & "," 
		vSQL += " descrizione_plurale = " & MainDB.SqlString(vDescrizione)
		' Only rows with Valore ZB in domain CBI are touched; if none exists the update changes
		' nothing and the patch still returns True.
		vSQL &= " Where (Valore = 'ZB')"
		vSQL &= " And (Dominio = 'CBI')"
		MainDB.ExecuteSqlNow(Nothing, vSQL, -1, Nothing, True, False, True)
		Return True
	End Function
	
	''' <summary>
	''' Copies the date of the program-level WWW/AvvisiLettiFinoA parameter into the local parameter
	''' of the same name; nothing happens if the program parameter is not found.
	''' </summary>
	Public Function Patch_FixAvvisiVistiFinoA(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vParametroOver As CParametroSistema
		Dim vParametroLocale as CParametroSistema
		vParametroOver = GetParametroProgramma("WWW", "AvvisiLettiFinoA", False, "", "")
		If AssignedAndSet(vParametroOver) Then
			vParametroLocale = MainInstaller.GetParametroLocale("WWW", "AvvisiLettiFinoA", True, False)
			vParametroLocale.ValoreData = vParametroOver.ValoreData
			' The write happens only when the state differs from psNoModificato, as in the other
			' patches here that persist objects.
			if vParametroLocale.State <> PerState.psNoModificato then vParametroLocale.Persisti(True, True, True, Nothing, False, True, True)
		End If		
		Return True
	End Function

	''' <summary>
	''' Renames the Rate/SceltaRataPerSubentro parameter to SceltaRataPerSubentroVenditore and seeds
	''' SceltaRataPerSubentroAcquirente with the same string value, so both start from the former
	''' single setting.
	''' </summary>
	Public Function Patch_AggiornaParamentriRataSubentro(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vParametro As CParametroSistema
		Dim vParametroAcquirente As CParametroSistema

		vParametro = GetParametroProgramma("Rate", "SceltaRataPerSubentro", True, "", "")
		If AssignedAndSet(vParametro) Then
			vParametro.NomeProprietà = "SceltaRataPerSubentroVenditore"
			If vParametro.State <> PerState.psNoModificato Then vParametro.Persisti(True, True, True, Nothing, False, True, True)
			' Its value comes from vParametro after the rename, so the seller and buyer settings
			' end up holding the same string.
			vParametroAcquirente = GetParametroProgramma("Rate", "SceltaRataPerSubentroAcquirente", True, "", "")
			vParametroAcquirente.ValoreStringa = vParametro.ValoreStringa
			If vParametroAcquirente.State <> PerState.psNoModificato Then vParametroAcquirente.Persisti(True, True, True, Nothing, False, True, True)
		End If
		Return True
	End Function
	
	''' <summary>
	''' Adds AVV then COMM to TipiCategorie with an empty eighth argument; the first failure is
	''' logged with the value in quotes and ends the patch.
	''' </summary>
	Public Function PatchAggiungiCatalogoTipoFornitori (ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vDominio As String, vValore As String, vDescrizione As String, vVisibile As Boolean
	
		vDominio = "TipiCategorie"
		vValore = "AVV"
		vDescrizione = "Avvocato"
		vVisibile = True
	
		If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
			return false
		End If
		
		vDominio = "TipiCategorie"
		vValore = "COMM"
		vDescrizione = "Commercialista"
		vVisibile = True
	
		If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
			return false
		End If

	
		Return True
	End Function

	''' <summary>
	''' Normalises the TipiUI entry found by Valore "Fo" to the uppercase code FO with fixed
	''' descriptions; if no such entry is found nothing changes and True is still returned.
	''' </summary>
	Public Function PatchCorreggiDicituraFondoTipoUI (ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vTipoUI As CCatalogo
	    
	    
		vTipoUI = MainDB.TrovaCollezioneGlobale("TipiUI").TrovaIlPrimoDalValoreDelCampo("Valore", "Fo", False, "", False, "")
		If AssignedAndSet(vTipoUI) Then
			vTipoUI.Valore = "FO"
			vTipoUI.Descrizione = "Fondo"
			vTipoUI.DescrizionePlurale = "Fondi"
			vTipoUI.DescrizioneBreve = "FO"
			' Persisted only when the object's state is no longer psNoModificato after the
			' assignments.
			If vTipoUI.State <> PerState.psNoModificato Then vTipoUI.Persisti(True, True, False, Nothing, False, True, True)
		End If
		Return True
	End Function
	
	''' <summary>
	''' Merges duplicate catalog entries in two domains, FT in TipiAllegato and NIB in
	''' TipiImpaginazioneTesto: the first match is kept, references to any match are pointed at it,
	''' then the other matches are deleted.
	''' </summary>
	Public Function Patch_EliminaDoppioniCatalogo(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim  vNonUsati As CPerCollection = new CPerCollection(GetType(CCatalogo), Nothing, Nothing)
		Dim vSql As String, vIndice As Integer
		Dim vCatalogo As CCatalogo
		Dim vWhere As String
	    
	    
		vNonUsati = MainDB.TrovaCollezioneGlobale("TipiAllegato").TrovaDalValoreDelCampo("Valore", "FT", "", False)
		If vNonUsati.Count > 1 Then
			' vWhere lists every matching Id, the kept one included; for Ids 5, 9 and 12 it is "5,
			' 9, 12", allegati rows pointing at any of them move to 5, then 12 and 9 are deleted.
			vWhere = vNonUsati.ListaValoriSeparati("Id", False, "", "", False, ", ")
			vCatalogo = vNonUsati(0)
	        
			' References are moved before deletion so no allegati row is left pointing at a
			' removed catalog Id.
			vSql = "Update allegati set id_tipo = " & vCatalogo.Id
			vSql += " Where (id_tipo in (" & vWhere & "))"
			MainDB.ExecuteSqlNow(Nothing, vSql, -1, Nothing, True, False, True)
			' Going backward from the last item down to index 1 keeps entry 0 and leaves the lower
			' indices unchanged if Elimina takes items out of the collection.
			For vIndice = vNonUsati.Count - 1  to 1 Step -1
				vCatalogo = vNonUsati(vIndice)
				vCatalogo.Elimina(True, True, Nothing)
			Next
		End If
	    
	    
		vNonUsati = MainDB.TrovaCollezioneGlobale("TipiImpaginazioneTesto").TrovaDalValoreDelCampo("Valore", "NIB", "", False)
		' Same merge for modellomoduli.id_tipo_impaginazione; a count of 0 or 1 means there is
		' nothing to merge.
		If vNonUsati.Count > 1 Then
			vWhere = vNonUsati.ListaValoriSeparati("Id", False, "", "", False, ", ")
			vCatalogo = vNonUsati(0)
	        
			vSql = "Update modellomoduli set id_tipo_impaginazione = " & vCatalogo.Id
			vSql += " Where (id_tipo_impaginazione in (" & vWhere & "))"
			MainDB.ExecuteSqlNow(Nothing, vSql, -1, Nothing, True, False, True)
			For vIndice = vNonUsati.Count - 1  to 1 Step -1
				vCatalogo = vNonUsati(vIndice)
				vCatalogo.Elimina(True, True, Nothing)
			Next
	        
		End If
		Return True
	End Function
	
	''' <summary>
	''' Re-encrypts each stored user password: the columns become character varying, each password
	''' is decoded with DecodificaCodice and passed to TripleDES_EncryptData with that row's
	''' Master_guid as second argument, and the result is written back.
	''' </summary>
	Public Function Patch_TripleDESPasswordUtente(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vSql As String, vDR As DbDataReader
		Dim vStatements As List(Of String)
	    
		' Stops in the debugger when MainController reports a debugging session, before any schema
		' change is made.
		IF MainController.IsDebugging() Then Debugger.break
	    
		' The ALTER statements run before any value is rewritten, so both columns are character
		' varying when the new values arrive.
		vSql = "ALTER TABLE utenti ALTER COLUMN password_ TYPE character varying"
		MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, True, "")
	    
		vSql = "ALTER TABLE utenti ALTER COLUMN username_ TYPE character varying"
		MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, True, "")
	    
		vSql = "SELECT * FROM utenti"
		' CaricaDataReader leaves its reader in MainDB.DataReader, which is picked up on the next
		' line.
		MainDB.CaricaDataReader(vSql, Nothing)
		vDR = MainDB.DataReader
	    
		' Updates are only collected while the reader is open and run after Close, so no statement
		' is executed on MainDB while the reader is still reading.
		vStatements = New List(Of String)
		If vDR.HasRows then
			While vDR.Read()
				' Each UPDATE targets one row by its id; the new value is quoted through SqlString
				' while the id is appended as read.
				vStatements.Add("Update utenti set password_ = " & MainDB.SqlString(TripleDES_EncryptData(DecodificaCodice(CStr(vDR("Password_")),false), CStr(vDR("Master_guid")))) & " Where id = " &  vDR("id"))
			End While
		End If
		vDR.Close()
	    
		For each vSql In vStatements
			MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, True, "")
		Next
		Return True
	End Function
	
	''' <summary>
	''' For each user, sets DataCambioPassword from DataAggiornamento and stores the encrypted
	''' current password as PasswordPrecedente.
	''' </summary>
	Public Function Patch_AggiornaDataModificaPasswordUtente(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vUtente As CUtente
		Dim vUtenti As CPerCollection = new CPerCollection(GetType(CUtente), Nothing, Nothing)
	    
		vUtenti.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
		For each vUtente In vUtenti
	        
			' FormattaData with the Italian format turns the date into text and CDate parses that
			' text back into a Date.
			vUtente.DataCambioPassword = CDate(FormattaData(vUtente.DataAggiornamento, eTipoFormatoData.eTFD_Italiano))
			' Uses the same TripleDES_EncryptData call, keyed by the user's MasterGuid, as the
			' re-encryption patch above.
			vUtente.PasswordPrecedente = TripleDES_EncryptData(vUtente.Password, vUtente.MasterGuid)
	        
			if vUtente.State <> PerState.psNoModificato then vUtente.Persisti(True, True, False, Nothing, False, True, True)
		Next
		Return True
	End Function

	''' <summary>
	''' Deletes every row of Permessi with no filter; nothing is checked and True is always
	''' returned.
	''' </summary>
	Public Function Patch_EliminaPermessiClasse(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vSql As String
	    
		' elimino i permessi
		vSql = "Delete From Permessi"
		MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "")
		Return True
	End Function
	
	''' <summary>
	''' Empties the servizigeco table entirely and returns True.
	''' </summary>
	Public Function Patch_ResettaServizi(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vSql As String

		vSql = "DELETE FROM servizigeco"
		MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "")
		Return True
	End Function
	
	''' <summary>
	''' Adds the single TBOX entry to ServiziGeCo with the same pattern and log message as the
	''' GECOCAN and SIN entries.
	''' </summary>
	Public Function PatchCreaCatalogoServizioTBOX (ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vDominio As String, vValore As String, vDescrizione As String, vVisibile As Boolean
	
		vDominio = "ServiziGeCo"
		vValore = "TBOX"
		vDescrizione = "T-BOX"
		vVisibile = True
	
		If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, vValore, "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: " & vValore, "Patch", "", Nothing)
			return false
		End If
	
		Return True
	End Function

	''' <summary>
	''' Ensures a Tipi_Sotto_Dominio row described as F24_TipoVersamentoCumulativo exists under the
	''' Fiscali domain, then adds entries T and U to that new domain.
	''' </summary>
	Public Function PatchCreaCatalogoF24_TipoVersamentoCumulativo (ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vCatalogo As CPerCollection = new CPerCollection(GetType(CCatalogo), Nothing, Nothing)
		Dim vSQL As String
		Dim vTipoDominio As CCatalogo
		Dim vSottoDominio As CCatalogo
		
		
		' First step: find the row in domain Catalogo described as Fiscali with sotto_dominio
		' Tipi_Dominio; its Dominio value names the domain that holds the new sub-domain.
		vSQL = "Select * From Catalogo"
		vSQL &= " Where Catalogo.Dominio = 'Catalogo'"
		vSQL &= " And Catalogo.Descrizione = 'Fiscali'"
		vSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
		
		vCatalogo.CaricaDaQuery(vSQL, True, MainDB, GetType(CCatalogo), "", True)
		' Without that row the patch cannot place the sub-domain, so it logs and returns False.
		If vCatalogo.Count = 0 Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nel recupero del catalogo verifica pagamento: dominio 'Catalogo'", "Patch", "", Nothing)
			return False
		End If
		vTipoDominio = vCatalogo(0)
	
		vCatalogo = New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
		vSQL = "Select * From Catalogo"
		vSQL &= " Where Catalogo.Dominio = " & MainDB.SqlString(vTipoDominio.Dominio)
		vSQL &= " And Catalogo.Descrizione = 'F24_TipoVersamentoCumulativo'"
		vSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
		vCatalogo.CaricaDaQuery(vSQL, True, MainDB, GetType(CCatalogo), "", True)
		' The sub-domain row is created only when absent, so running the patch again does not add
		' a second row.
		If vCatalogo.Count = 0 Then
			vSottoDominio = New CCatalogo() With {.Dominio = vTipoDominio.Dominio,
			.SottoDominio = "Tipi_Sotto_Dominio", .Proteggi=True, .Descrizione="F24_TipoVersamentoCumulativo", .DescrizioneBreve="F24_TipoVersamentoCumulativo",
			.DescrizionePlurale="F24_TipoVersamentoCumulativo"}
			' Persisti returning anything other than 0 is treated as a failure.
			If vSottoDominio.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vTipoDominio.Dominio & ": sottodominio 'F24_TipoVersamentoCumulativo' ", "Patch", "", Nothing)
				return False
			End If
		Else
			vSottoDominio = vCatalogo(0)
		End If
	
		' With the sub-domain in place, T and U are added in that order; a failure on T stops
		' before U is attempted.
		If Not Assigned(CatalogoGlobale_Crea("F24_TipoVersamentoCumulativo", "T", "Raggiungimento importo massimo", True, Nothing, True, False, "T", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Note ST: ""T""", "Patch", "", Nothing)
			return false
		End If
		If Not Assigned(CatalogoGlobale_Crea("F24_TipoVersamentoCumulativo", "U", "Importo massimo non raggiunto", True, Nothing, True, False, "U", "", 0, False)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Note ST: ""U""", "Patch", "", Nothing)
			return false
		End If
	
		Return True
	End Function
	
	''' <summary>
	''' Adds code 1628 to CodiciTributoF24 and returns True only when CatalogoGlobale_Crea gives
	''' back an object; a failure is not logged here.
	''' </summary>
	Public Function PatchAggiungiDatiCatalogoF24_1628 (ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vRisultato As SqlRisultato = SqlRisultato.srNonEseguito
	
		If Assigned(CatalogoGlobale_Crea("CodiciTributoF24", "1628", "1628", True, Nothing, True, False, "", "", 0, False)) Then
			vRisultato = SqlRisultato.srOk
		End If
		Return vRisultato = SqlRisultato.srOk
	End Function
	
	''' <summary>
	''' Deletes the fo row of sotto_dominio Id_Tipo_Causale in domain Fatture, then removes
	''' data\catalogo.xml under the application path.
	''' </summary>
	Public Function PatchEliminaTipoFattura_FornituraDoppia(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim vSql As String
		Dim vPathXMLWithFile As String
		vSql = "Delete from catalogo where dominio = 'Fatture' and valore = 'fo' and sotto_dominio = 'Id_Tipo_Causale'"
		MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "")
	
		vPathXMLWithFile = MainInstaller.Applicazione_GetPath & "\data\catalogo.xml"
		' A missing file is not an error; the patch returns True either way.
		If My.Computer.FileSystem.FileExists(vPathXMLWithFile) Then
			My.Computer.FileSystem.DeleteFile(vPathXMLWithFile)
		End If
		Return True
	End Function

		''' <summary>
		''' Adds twelve supplier categories to TipiCategorie in a fixed order: CITOF, MANCAR, DIS,
		''' MANPOM, SERRA, SMAL, ARCH, CER, FAL, ING, SPU, VIGI.
		''' </summary>
		Public Function PatchAggiungiCatalogoTipologieFornitori (ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
			Dim vDominio As String, vValore As String, vDescrizione As String, vVisibile As Boolean
	
			vDominio = "TipiCategorie"
			vValore = "CITOF"
			vDescrizione = "Manutenzione citofoni"
			vVisibile = True
	
			' The first failed creation logs its value and returns False; if SERRA fails, for
			' example, CITOF to MANPOM stay created and SMAL onward are never attempted.
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
		
		vDominio = "TipiCategorie"
		vValore = "MANCAR"
		vDescrizione = "Manutenzione carraio"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
		
		vDominio = "TipiCategorie"
		vValore = "DIS"
		vDescrizione = "Disinfestazione"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
		
		vDominio = "TipiCategorie"
		vValore = "MANPOM"
		vDescrizione = "Manutenzione pompe"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
		
		vDominio = "TipiCategorie"
		vValore = "SERRA"
		vDescrizione = "Serramentista"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
		
		vDominio = "TipiCategorie"
		vValore = "SMAL"
		vDescrizione = "Smaltimento"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
		
		vDominio = "TipiCategorie"
		vValore = "ARCH"
		vDescrizione = "Architetto"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
		
		vDominio = "TipiCategorie"
		vValore = "CER"
		vDescrizione = "Ente certificatore"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
	    
		vDominio = "TipiCategorie"
		vValore = "FAL"
		vDescrizione = "Falegname"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
	    
		vDominio = "TipiCategorie"
		vValore = "ING"
		vDescrizione = "Ingegnere"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
	    
		vDominio = "TipiCategorie"
		vValore = "SPU"
		vDescrizione = "Spurgo fognature"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
	    
		vDominio = "TipiCategorie"
		vValore = "VIGI"
		vDescrizione = "Vigilanza"
		vVisibile = True
	
			If Not Assigned(CatalogoGlobale_Crea(vDominio, vValore, vDescrizione, vVisibile, Nothing, True, False, "", "", 0, False)) Then
				MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & vValore & "' ", "Patch", "", Nothing)
				return false
			End If
		' True is reached only after all twelve creations returned an object.
		Return True
	End Function

End Module
