' Database maintenance patches, each a Boolean function taking a sender and a CheckedListBox,
' where True means the patch succeeded. Most of them add entries to global catalogs through
' CatalogoGlobale_Crea, log through MainController and stop at the first entry that cannot be
' created. Others load persistent objects, recompute fields and save only the objects whose State
' shows a change. The rest run SQL or rebuild table metadata through MainDB. A small set of
' helpers reads SQL script files from the application's database folder and runs them.
Imports System.Data.Common
Imports ADODB
Imports TalleRio.ApplicationInspector

Partial Public Module mMSPatch

#Region "12/05/2023 - Aggiungere alla struttura catalogo 'Allineamento orizzontale' una nuova alternativa chiamata Giustificato"
	' Data Creazione   : 12/05/2023
	Public Function PatchCreaCR_AllineamentoOrizzontale(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		' The four alignment entries are created in the order GIUST, CENT, SIN, DES, but the last
		' argument gives them 4, 2, 1 and 3, so that value does not follow creation order.
		Dim NOME_OPERAZIONE As String = "CR_AllineamentoOrizzontale"

		' Each entry is checked on its own, and the first failure ends the patch. Entries created
		' before the failure are kept.
		If Not Assigned(CatalogoGlobale_Crea(NOME_OPERAZIONE, "GIUST", "Giustificato", True, , , , 4)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & NOME_OPERAZIONE & ": 'GIUST' ", "Patch")
			Return False
		End If
		If Not Assigned(CatalogoGlobale_Crea(NOME_OPERAZIONE, "CENT", "Centrato", True, , , , 2)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & NOME_OPERAZIONE & ": 'CENT' ", "Patch")
			Return False
		End If
		If Not Assigned(CatalogoGlobale_Crea(NOME_OPERAZIONE, "SIN", "Sinistra", True, , , , 1)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & NOME_OPERAZIONE & ": 'SIN' ", "Patch")
			Return False
		End If
		If Not Assigned(CatalogoGlobale_Crea(NOME_OPERAZIONE, "DES", "Destra", True, , , , 3)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & NOME_OPERAZIONE & ": 'DES' ", "Patch")
			Return False
		End If

		Return True
	End Function
#End Region

#Region "20/09/2022 - Fix Webservice della versione GeCoOnline"
	''' <summary>
	''' Loads the program settings, passes each of the three service URLs through
	''' WEB_InserisciHTTPS, then saves the settings and returns whether the save gave srOk.
	''' </summary>
	Public Function PatchGeCoOnline_Https(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		With MainGecoonline.ImpostazioniProgramma
			.Carica()

			.URL_Login = WEB_InserisciHTTPS(.URL_Login)
			.URL_IAF = WEB_InserisciHTTPS(.URL_IAF)
			.URL_Servizio = WEB_InserisciHTTPS(.URL_Servizio)
			' When State is still psNoModificato, nothing is written and the patch reports
			' success, so running it again after a successful run does no work.
			If .State <> PerState.psNoModificato Then Return .Persisti = SqlRisultato.srOk
		End With
		Return True
	End Function

#End Region

#Region "24/08/2022 - Modificato catalogo NumeroBonificiPerDisposizione - problema con TEXT_TO_INT"
	''' <summary>
	''' Rewrites an old true/false value of this local parameter as a number: "true" becomes 4 and
	''' "false" becomes 5. Any other value is left as it is. A missing parameter counts as success.
	''' </summary>
	Public Function PatchSceltaTipofileBonifici(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim lParametro As CParametroSistema = MainInstaller.GetParametroLocale("frmChiediConCombo", "NumeroBonificiPerDisposizione")
		If AssignedAndSet(lParametro) Then
			' ToLower makes the match ignore case, so "True" and "TRUE" both take the first
			' branch. The integer assigned is stored as the string "4".
			If lParametro.ValoreStringa.ToLower = "true" Then
				lParametro.ValoreStringa = 4
			ElseIf lParametro.ValoreStringa.ToLower = "false" Then
				lParametro.ValoreStringa = 5
			End If
			' A value that is neither true nor false leaves State unchanged, so nothing is saved
			' and the function falls through to True.
			If lParametro.State <> PerState.psNoModificato Then Return lParametro.Persisti() = SqlRisultato.srOk
		End If
		Return True
	End Function
#End Region

	Public Function PatchAgendaAggiungiTipoContratto(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

		If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "CONT", "Contratti", True, , , , 17)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: 'CONT' ", "Patch")
			Return False
		End If

		Return True
	End Function

#Region "27/04/2022 - Aggiornare elenco dei Rivenditori FASTWEB"

	Public Function PatchAggiungiRivenditori(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Return True
	End Function
#End Region

#Region "22/02/2020 - Modifiche a catalogo GestoreServizi"
	''' <summary>
	''' Updates the description of the existing TBOX service, if it is found, then ensures nine
	''' service entries exist. Only a failed creation makes the patch return False.
	''' </summary>
	Public Function PatchCreaCatalogoServizi2020(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

		' Modifiche al catalogo ServizioGeCo
		Dim lServer As CCatalogo = MainDB.TrovaCollezioneGlobale("ServiziGeCo").TrovaIlPrimoDalValoreDelCampo("Valore", "TBOX")
		If lServer IsNot Nothing Then
			lServer.DescrizionePlurale = "Server Fisico per la gestione dello studio (condivisione file In locale e cloud, centralino, Database derver, VPN)"
			' The result of Persisti is not checked, and a missing TBOX entry is skipped, so
			' neither can make the patch fail.
			If lServer.State <> PerState.psNoModificato Then lServer.Persisti()
		End If

		' Fiscale => FISCM
		If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", "FISCM", "Servizi fiscali (manuale)", True, , , , "FISCM")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: FISCM", "Patch")
			Return False
		End If

		' Fiscale => FISCC
		If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", "FISCC", "Servizi fiscali (completo)", True, , , , "FISCC")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: FISCC", "Patch")
			Return False
		End If

		' Fiscale => FISCA
		If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", "FISCA", "Servizi fiscali (annuale)", True, , , , "FISCA")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: FISCA", "Patch")
			Return False
		End If

		' DUVRI
		If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", "DUVRI", "DUVRI / DVR", True, , , , "DUVRI")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: DUVRI", "Patch")
			Return False
		End If

		' Esiste già, serve cmq
		If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", "SCDEG", "Condominio CheckUp", True, , , , "SCDEG")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: SCDEG", "Patch")
			Return False
		End If

		' T-PHONE - TPHONE
		If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", "TPHONE", "T-PHONE", True, , , , "TPHONE", "Risponditore automatico per la gestione guasti")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: TPHONE", "Patch")
			Return False
		End If

		' V-Box - VBOX
		Dim lVBox As String = "VBOX"
		If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", lVBox, "V-BOX", True, , , , lVBox, "Server virtuale per gestione DB e file")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: VBOX", "Patch")
			Return False
		End If

		' WEB - WEB
		Dim lWEB As String = "WEB"
		If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", lWEB, "Sito WEB dello studio", True, , , , lWEB)) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: WEB", "Patch")
			Return False
		End If

		' GeCo MrDoc - MRDOC
		Dim lMrDoc As String = "MRDOC"
		If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", lMrDoc, "MISTER DOC", True, , , , lMrDoc, "Richiesta visure, dati catastali, dati per completare il registro anagrafe condominiale, ecc.")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: MRDOC", "Patch")
			Return False
		End If

		Return True
	End Function
#End Region


#Region "09/07/2021 - 3% sanzione per inadempimento registro anagrafico"
	' Data Creazione: 09/07/2021
	Public Function PatchAggiornaDatiDisposizione10(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		' Loads every CDisposizione10, clears the generic descriptions in SQL, then deletes each
		' record that has no linked payment and rebuilds the descriptions of the others.
		Dim lPerColl As New CPerCollection(GetType(CDisposizione10))
		lPerColl.Carica()
		Dim lDisposizione As CDisposizione10
		Dim lRecords As Int32 = lPerColl.Count
		If lRecords > 0 Then
			' Only rows whose short description is exactly 'Disposizione 10' get the placeholder
			' values '-' and '(0)'. This runs once, before the loop.
			Dim lSql As String = "Update disposizionedieci set sys_long_desc = '-', sys_short_desc = '(0)'"
			lSql &= " where (sys_short_desc = 'Disposizione 10')"
			MainDB.EseguiSql(lSql)

			Dim pb As CProgressoOperazione = New CProgressoOperazione
			pb.Inizializza(True, 0, lRecords, 1)
			' The loop walks from the last index down to 0. If Elimina removes an item from the
			' collection, the lower indexes not yet visited do not shift.
			For i As Integer = lPerColl.Count - 1 To 0 Step -1
				lDisposizione = lPerColl(i)
				' The progress position counts up while i counts down. With 10 records, i = 9
				' shows "Elemento 1/10" and i = 0 shows "Elemento 10/10".
				pb.Aggiorna(lRecords - i, "Aggiornamento descrizione Disposizioni10", "Elemento " & lRecords - i & "/" & lRecords)
				If Not AssignedAndSet(lDisposizione.LinkPagamento) Then
					lDisposizione.Elimina()
				Else
					lDisposizione.SysDescrizioneBreve = lDisposizione.CreaDescrizioneBreve
					lDisposizione.SysDescrizioneLunga = lDisposizione.CreaDescrizioneLunga
					' Saves only when the rebuilt descriptions changed the object, so unchanged
					' records cause no write.
					If lDisposizione.State <> PerState.psNoModificato Then lDisposizione.Persisti(, , True)
				End If
			Next
			pb.Termina()
		End If

		Return True
	End Function
#End Region


#Region "28/07/2021 - Aggiungere al catalogo TipiInterventi la categoria generica 'N.D.' e una contenente l'acronimo 'FACC90' "
	Public Function PatchAggiungiTipoIntervento_CategoriaGenerica(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim lListaValoriNonAmmessi As New CPerCollection(True,, MainDB)

		If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "???", "N.D. - in attesa di specifiche dell'A.d.E.", , , , , "?")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipoSpesaCertificazioneStraordinaria - ?", "Patch")
			Return False
		End If
		Return True
	End Function

	Public Function PatchAggiungiTipoIntervento_Facciate90(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim lListaValoriNonAmmessi As New CPerCollection(True,, MainDB)

		If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "FACC90", "Bonus Facciate - 90%", , , , , "FACC90")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipoSpesaCertificazioneStraordinaria - FACC90", "Patch")
			Return False
		End If
		Return True
	End Function

#End Region

#Region "20/07/2021 - Patch per inserire i Metodi della Classe check"

	''' <summary>
	''' Builds the script path as the application path plus "\database\" plus the given file name
	''' and reads the whole text. When pFixOwner is set and the text is not empty, it passes the
	''' text through MainDB.FixOwnerTestoImportato.
	''' </summary>
	Public Function PATCH_LeggiCodiceDaEseguire(ByVal pNomeFile As String, Optional pFixOwner As Boolean = True) As String
		Dim lNomeFileScript As String = MainInstaller.Applicazione_GetPath & "\database\" & pNomeFile
		Dim lCodice As String = FILE_ReadAllText(lNomeFileScript)
		If pFixOwner AndAlso lCodice <> "" Then
			lCodice = MainDB.FixOwnerTestoImportato(lCodice)
		End If
		Return lCodice
	End Function

	Public Function PatchFunzioneDB_NominativiUI_1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Return DB_ImportaFunzione("f_nominativi_ui.sql")
	End Function

	''' <summary>
	''' An empty script text makes this return False without running anything. Otherwise the result
	''' is whether MainDB.EseguiSql gave srOk.
	''' </summary>
	Public Function DB_ImportaFunzione(ByVal pNome As String) As Boolean
		Dim lCodice As String = PATCH_LeggiCodiceDaEseguire(pNome, True)
		If lCodice <> "" Then
			Return MainDB.EseguiSql(lCodice) = SqlRisultato.srOk
		End If
		Return False
	End Function

	''' <summary>
	''' With Nothing, imports every top-level file in the database folder whose name starts with
	''' "f_". Otherwise it imports the names given.
	''' </summary>
	Public Function DB_ImportaFunzioni(pNomiFunzioni As List(Of String)) As Boolean
		Dim lListaNomiFunzioni As New List(Of String)
		If pNomiFunzioni Is Nothing Then
			For Each lFileName As String In My.Computer.FileSystem.GetFiles(MainInstaller.Applicazione_GetPath & "\database\", FileIO.SearchOption.SearchTopLevelOnly, "f_*")
				' Only the file name is kept, because PATCH_LeggiCodiceDaEseguire adds the folder
				' path again.
				lListaNomiFunzioni.Add(My.Computer.FileSystem.GetName(lFileName))
			Next
		Else
			' The caller's list is used as given. An empty list runs no imports and returns True.
			lListaNomiFunzioni = pNomiFunzioni
		End If

		Dim lEsito As Boolean = True
		For Each lNomeFile As String In lListaNomiFunzioni
			' A failed import does not stop the loop; this function returns False if any import
			' failed.
			If Not DB_ImportaFunzione(lNomeFile) Then lEsito = False
		Next

		Return lEsito

	End Function

#End Region

#Region "14/07/2021 - Aggiungere il codice del nuovo tipo pagamento: PagoPA"

	Public Function PatchAggiungiTipoPagamento_PagoPA(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

		' Unlike the other catalog patches, a failure here is not logged. It only returns False.
		If Not Assigned(CatalogoGlobale_Crea("TipiPagamento", "PPA", "PagoPA")) Then
			Return False
		End If

		Return True
	End Function
#End Region

#Region "29/06/2021 - Ampliare lunghezza campo 'interno'. "
	Public Function Patch_AumentaCaratteriInterno(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		' Changes the interno column of unitaimmobiliari to character varying with no length
		' given, which in PostgreSQL syntax removes the length limit.
		Dim lSql As String = "ALTER TABLE unitaimmobiliari ALTER COLUMN interno TYPE character varying"
		Return MainDB.ExecuteSqlNow(,lSql,,, True) = SqlRisultato.srOk
	End Function
#End Region

#Region "20/05/2021 - Fix Indirizzi di Postalizzazione"
	Public Function PatchAggiornaIndirizzoPostalizzazione(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

		' Targets recipients whose send type is the sendposta flow and who have no address. Each
		' one is given the postal address of its linked registry record.
		Dim lTipoFlussoPostalizzazione As CCatalogo = MainDB.TrovaCollezioneGlobale("MD_Tipo_Flusso").TrovaIlPrimoDalValoreDelCampo("Valore", "sendposta")
		Dim lDestinatari As New CPerCollection(GetType(CMultidialogo_Destinatario))
		lDestinatari.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Invio", " = ", lTipoFlussoPostalizzazione.Id)
		' The value "null" with the " is " operator builds an IS NULL condition, so recipients
		' that already have an address are not loaded.
		lDestinatari.ListaCondizioni.AggiungiFiltro("", "Id_Indirizzo", " is ", "null")

		lDestinatari.Carica()
		If lDestinatari.Count > 0 Then
			Dim lProgressBar As New CProgressoOperazione
			Dim lDestinatario As CMultidialogo_Destinatario
			Dim index As Integer = 0

			Dim lRecords As Int32 = lDestinatari.Count
			lProgressBar.Inizializza(True, 0, lDestinatari.Count, 3)
			For Each lDestinatario In lDestinatari
				index += 1
				lProgressBar.Aggiorna(index, "Aggiornamento dati postalizzazione", "Destinatario " & index & "/" & lRecords)
				' When the registry record has no postal address, the link stays unset and the
				' recipient is not saved.
				lDestinatario.LinkIndirizzo = lDestinatario.LinkAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
				If AssignedAndSet(lDestinatario.LinkIndirizzo) Then
					If lDestinatario.State <> PerState.psNoModificato Then
						If lDestinatario.Persisti(False, , True) Then
							If MainController.IsDebugging Then
								Stop
							End If
						End If
					End If
				End If

			Next
			lProgressBar.Termina()
		End If

		Return True

	End Function
#End Region

#Region "07/02/2021 - Aggiornare la descrizione delle DeleghiePerAvvisi"
	''' <summary>
	''' Rebuilds the short and long descriptions of every notice model and sets Straordinario to
	''' False on each. A model is saved only when these assignments changed its State.
	''' </summary>
	Public Function PatchAggiornaDescrizioneModelliAvvisi(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

		Dim lModelli As New CPerCollection(GetType(CModelloAvviso))
		lModelli.Carica()


		If lModelli.Count > 0 Then
			Dim lProgressBar As New CProgressoOperazione
			Dim lModello As CModelloAvviso

			Dim index As Integer = 0

			Dim lRecords As Int32 = lModelli.Count
			lProgressBar.Inizializza(True, 0, lModelli.Count, 3)
			For Each lModello In lModelli
				index += 1
				lProgressBar.Aggiorna(index, "Aggiornamento modelli/avvisi", "Elemento " & index & "/" & lRecords)

				lModello.SysDescrizioneBreve = lModello.CreaDescrizioneBreve
				lModello.SysDescrizioneLunga = lModello.CreaDescrizioneLunga
				lModello.Straordinario = False
				If lModello.State <> PerState.psNoModificato Then
					If lModello.Persisti(False, , True) Then
						If MainController.IsDebugging Then
							Stop
						End If
					End If
				End If
			Next
			lProgressBar.Termina()
		End If

		Return True

	End Function
#End Region

#Region "18/08/2021 - Aggiungi nuovo catalogo Canali Minerva"
	''' <summary>
	''' Creates six contact channels in a fixed order: E-Mail, Speedy Help, SMS, WhatsApp, WhatsApp
	''' vocale, Telefono. The first failed creation is logged and ends the patch.
	''' </summary>
	Public Function PatchCreaCanaliAttivitàModelliAvvisi(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

		If Not Assigned(CatalogoGlobale_Crea("CanaliAttivitàModelliAvvisi", "@", "E-Mail", , , , , "Email")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione CanaliAttivitàModelliAvvisi: Email", "Patch")
			Return False
		End If

		If Not Assigned(CatalogoGlobale_Crea("CanaliAttivitàModelliAvvisi", "Help", "Speedy Help", , , , , "Help")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione CanaliAttivitàModelliAvvisi: Help", "Patch")
			Return False
		End If

		If Not Assigned(CatalogoGlobale_Crea("CanaliAttivitàModelliAvvisi", "SMS", "SMS", , , , , "SMS")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione CanaliAttivitàModelliAvvisi: SMS", "Patch")
			Return False
		End If

		If Not Assigned(CatalogoGlobale_Crea("CanaliAttivitàModelliAvvisi", "WA", "WhatsApp", , , , , "WA")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione CanaliAttivitàModelliAvvisi: WA", "Patch")
			Return False
		End If

		If Not Assigned(CatalogoGlobale_Crea("CanaliAttivitàModelliAvvisi", "WAV", "WhatsApp vocale", , , , , "WAV")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione CanaliAttivitàModelliAvvisi: WAV", "Patch")
			Return False
		End If

		If Not Assigned(CatalogoGlobale_Crea("CanaliAttivitàModelliAvvisi", "TEL", "Telefono", , , , , "Tel")) Then
			MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione CanaliAttivitàModelliAvvisi: Tel", "Patch")
			Return False
		End If

		Return True
	End Function
#End Region

#Region "10/11/2023 - Nuovi Campi dalla versione 2.28"

	Public Function PatchNuoviCampiV228(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		' Metadata for the recipient type is rebuilt only in debugging sessions or for CAF-archive
		' and LanvaRia studios. Everywhere else the patch does nothing and still reports success.
		If MainController.IsDebugging OrElse
		 MainInstaller.AnagraficaStudio.IsArchivioCAF OrElse
		 MainInstaller.AnagraficaStudio.IsLanvaRia Then
			Dim lMSG_Destinatario As New CMultidialogo_Destinatario
			MainDB.CostruisciMetadati(False, False, , , True,, lMSG_Destinatario)
		End If
		Return True
	End Function
	''' <summary>
	''' Each V228 patch below builds an empty instance of one persistent type and asks
	''' MainDB.CostruisciMetadati to rebuild that type's metadata. The result is not checked, so
	''' these patches always return True.
	''' </summary>
	Public Function PatchNuoviCampiV228_1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim lMSG_Licenza As New CMultidialogo_Licenza
		MainDB.CostruisciMetadati(False, False, , , True,, lMSG_Licenza)
		Return True
	End Function
	Public Function PatchNuoviCampiV228_2(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim lFattura As New CFattura
		MainDB.CostruisciMetadati(False, False, , , True,, lFattura)
		Return True
	End Function
	Public Function PatchNuoviCampiV228_3(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim lGestoreServizioServizio As New CGestoreServizi_Servizio
		MainDB.CostruisciMetadati(False, False, , , True,, lGestoreServizioServizio)
		Return True
	End Function
	''' <summary>
	''' Rebuilds the metadata of the barcode installment first, then of its detail type, in that
	''' order.
	''' </summary>
	Public Function PatchNuoviCampiV228_5(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim lBarCodeRata As New CBarCodeRata
		MainDB.CostruisciMetadati(False, False, , , True,, lBarCodeRata)
		Dim lBarCodeRata_Dettaglio As New CBarCodeRata_Dettaglio
		MainDB.CostruisciMetadati(False, False, , , True,, lBarCodeRata_Dettaglio)
		Return True
	End Function
	Public Function PatchNuoviCampiV228_6(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
		Dim lMultidialogo_BPP As New CMultidialogo_BPP
		MainDB.CostruisciMetadati(False, False, , , True,, lMultidialogo_BPP)
		Return True
	End Function

#End Region


End Module
