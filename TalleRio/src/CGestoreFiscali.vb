' Helper for the fiscal services. It maps codes and flags to display text and file values, reads
' and writes one pipe-separated settings value, and builds a summary of when each condominio's
' fiscal models were created or printed, using stored system parameters. It holds three in-memory
' lists, filled from text files and searched case-insensitively by the Trova/Verifica methods: CF
' codes reported as wrong, homocode CFs, and comuni. The comuni list loads itself on first read.
' The wrong-CF and homocode lists stay empty until ImportaFileCFErrati or CaricaElencoCFOmocodici
' fill them. The wrong-CF file is downloaded either by web URL or through the launcher, then
' imported and put in place of the copy in the application folder.
Imports System.IO
Imports TMaxCommon

Public Class CGestoreFiscali
	Inherits CVirtualElement

	Public Const cCodiceAttivitàStandard As String = "970010"
	Public Const cNaturaGiuridicaStandard As String = "51"

	''' <summary>
	''' Reads the "TipoFrontalieroSvizzero" key from a pipe-separated key/value text. A missing or
	''' empty value falls back to "N.D.", so a catalogue entry with that value is still looked up.
	''' The result is the first catalogue item whose "Valore" field matches.
	''' </summary>
	Public Function GetTipoFrontalieroSvizzero_DaSysUtils(pSysUtils As String) As CCatalogo
		Dim strValore As String
		strValore = FunzioniEStampeBralaTix.TestoValore_GetValore(pSysUtils, "TipoFrontalieroSvizzero", "|")
		If (strValore = "") Then strValore = "N.D."
		Return FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipoFrontalieroSvizzero").TrovaIlPrimoDalValoreDelCampo("Valore", strValore)
	End Function

	''' <summary>
	''' Writes the key back into the same pipe-separated text; the caller's string is replaced
	''' through ByRef, so the caller must store the updated text itself.
	''' </summary>
	Public Sub SetTipoFrontalieroSvizzero_InSysUtils(ByRef pSysUtils As String, pValore As String)
		pSysUtils = FunzioniEStampeBralaTix.TestoValore_SetValore(pSysUtils, "TipoFrontalieroSvizzero", pValore, "|")
	End Sub

	''' <summary>
	''' No return type is declared, so the Boolean comes back as Object. Only the three listed codes
	''' give True. Any other string, including Nothing, falls to Case Else and gives False.
	''' </summary>
	Public Function IsCodiceTributoValidoPer770(pCodiceTributo As String)
		Dim blnRit As Boolean

		Select Case pCodiceTributo
			Case "1040", "1019", "1020"
				blnRit = True
			Case Else
				blnRit = False
		End Select

		Return blnRit
	End Function

	''' <summary>
	''' Human-readable text for each flag value. An unknown value breaks into the debugger when
	''' debugging and returns a marker that includes the numeric enum value, so bad data stays
	''' visible.
	''' </summary>
	Public Function CLPC_GetFlagCessioneSconto_Descrizione(pTipo As eCLPC_FlagCessioneSconto) As String
		Select Case pTipo
			Case eCLPC_FlagCessioneSconto.Non_Cedibile_O_Applicabile
				Return "Credito non cedibile o sconto non applicabile"

			Case eCLPC_FlagCessioneSconto.Non_Ceduto_Non_Scontato
				Return "Credito non ceduto o non corrisposto come contributo mediante sconto"

			Case eCLPC_FlagCessioneSconto.Ceduto_A_Diversi_Dai_Fornitori
				Return "Credito ceduto a soggetti diversi dai fornitori"

			Case eCLPC_FlagCessioneSconto.Sconto_O_Ceduto_A_Fornitori
				Return "Credito corrisposto come contributo mediante sconto o ceduto a fornitori"

			Case eCLPC_FlagCessioneSconto.Corrisposto_Sia_A_Fornitori_Che_Non_Fornitori
				Return "Credito corrisposto in parte come contributo mediante sconto o ceduto a fornitori, in parte ceduto a soggetti diversi dai fornitori"

			Case Else
				If (FunzioniEStampeBralaTix.MainController.IsDebugging) Then Debugger.Break()
				Return "*** Codice non valido (" & pTipo & "***)"
		End Select
	End Function

	''' <summary>
	''' Single-character code written to the output file for each flag. Both
	''' Non_Cedibile_O_Applicabile and any unknown value produce a blank space, so a caller cannot
	''' tell these two cases apart from the result.
	''' </summary>
	Public Function CLPC_GetFlagCessioneSconto_ValorePerFile(pTipo As eCLPC_FlagCessioneSconto) As String
		Select Case pTipo
			Case eCLPC_FlagCessioneSconto.Non_Cedibile_O_Applicabile
				Return " "
			Case eCLPC_FlagCessioneSconto.Non_Ceduto_Non_Scontato
				Return "0"
			Case eCLPC_FlagCessioneSconto.Ceduto_A_Diversi_Dai_Fornitori
				Return "1"
			Case eCLPC_FlagCessioneSconto.Sconto_O_Ceduto_A_Fornitori
				Return "2"
			Case eCLPC_FlagCessioneSconto.Corrisposto_Sia_A_Fornitori_Che_Non_Fornitori
				Return "3"
			Case Else
				If (FunzioniEStampeBralaTix.MainController.IsDebugging) Then Debugger.Break()
				Return " "
		End Select
	End Function

	''' <summary>
	''' Calls the global instance rather than Me, so the mapping from ValorePerFile is shared. A
	''' blank-space result becomes "N.D."; any other value is prefixed, for example "2" becomes
	''' "Cod. 2".
	''' </summary>
	Public Function CLPC_GetFlagCessioneSconto_ValorePerElenco(pTipo As eCLPC_FlagCessioneSconto) As String
		Dim strRit As String

		strRit = FunzioniEStampeBralaTix.MainGestoreFiscali.CLPC_GetFlagCessioneSconto_ValorePerFile(pTipo)
		If (strRit <> " ") Then
			Return "Cod. " & strRit
		Else
			Return "N.D."
		End If
	End Function

	''' <summary>
	''' Loads the system parameters that record when a model's file was created or printed for one
	''' condominio. They are filtered by the model's sub-group, the condominio tax code as parent
	''' object and the model-specific property name, and ordered by object name. All filter values
	''' go through SqlString before being added. For any other pTipo no query runs and clsTemp stays
	''' Nothing.
	''' </summary>
	Public Function GetParametriStatoModelliFiscali(ByRef pCondominio As CCondominio,
			pModello As CFiscali_Modello, pTipo As eTipoParametroStatoModello) As CPerCollection

		Dim clsRit As New CPerCollection(GetType(CParametroSistema))

		Dim clsTemp As CPerCollection = Nothing
		' File creation reads the tax code from pCondominio, while printing reads it from
		' pModello.LinkCondominio. MostraStatoModelliFiscali sets that link to the same condominio
		' before calling, so both give the same filter there.
		If (pTipo = eTipoParametroStatoModello.CreazioneFile) Then
			clsTemp = New CPerCollection(GetType(CParametroSistema))
			clsTemp.ListaCondizioni.AggiungiFiltro("", "sotto_gruppo", " = ", FunzioniEStampeBralaTix.MainDB.SqlString(pModello.GetSottoGruppo_Parametro()))
			clsTemp.ListaCondizioni.AggiungiFiltro("", "nome_padre_oggetto", " = ", FunzioniEStampeBralaTix.MainDB.SqlString(pCondominio.CodiceFiscale))
			clsTemp.ListaCondizioni.AggiungiFiltro("", "Nome_Proprieta", " = ", FunzioniEStampeBralaTix.MainDB.SqlString(pModello.GetProprietà_ParametroCreaFile()))
			clsTemp.ListaOrdinamenti.Add("nome_oggetto")
			clsTemp.Carica()
		ElseIf (pTipo = eTipoParametroStatoModello.Stampa) Then
			clsTemp = New CPerCollection(GetType(CParametroSistema))
			clsTemp.ListaCondizioni.AggiungiFiltro("", "sotto_gruppo", " = ", FunzioniEStampeBralaTix.MainDB.SqlString(pModello.GetSottoGruppo_Parametro()))
			clsTemp.ListaCondizioni.AggiungiFiltro("", "nome_padre_oggetto", " = ", FunzioniEStampeBralaTix.MainDB.SqlString(pModello.LinkCondominio.CodiceFiscale))
			clsTemp.ListaCondizioni.AggiungiFiltro("", "Nome_Proprieta", " = ", FunzioniEStampeBralaTix.MainDB.SqlString(pModello.GetProprietà_ParametroStampaModello()))
			clsTemp.ListaOrdinamenti.Add("nome_oggetto")
			clsTemp.Carica()
		End If

		' The loaded rows are copied into a fresh collection typed on CParametroSistema, so the
		' caller always gets a collection object even when nothing matched.
		If (FunzioniEStampeBralaTix.COLL_IsNotEmpty(clsTemp)) Then clsRit.AggiungiSottoCollezione(clsTemp, True)

		Return clsRit
	End Function

	''' <summary>
	''' For every pair of condominio and service, builds a model of the matching kind and collects
	''' one message listing the file-creation and print dates found in the parameters. The messages
	''' are shown together in a single summary form, and only if at least one pair has dates.
	''' </summary>
	Public Sub MostraStatoModelliFiscali(ByRef pCondomini As CPerCollection, ByRef pServizi As CPerCollection)
		Dim lstMessaggi As New List(Of CMessaggio)
		Dim objMessaggio As CMessaggio
		Dim frmTemp As frmMessaggio
		Dim objCondominio As CCondominio
		Dim objServizio As CGestoreServizi_Fiscale
		Dim objModello As CFiscali_Modello
		Dim strGruppoLog As String
		Dim strDescrizione As String
		Dim clsParametri As CPerCollection
		Dim clsParametro As CParametroSistema

		For Each objCondominio In pCondomini
			For Each objServizio In pServizi
				' The CS service is served by the CLPC model class. Any service type not in this
				' chain ends the whole method after an error box, so no summary is shown even for
				' pairs already processed.
				If (TypeOf objServizio Is CGestoreServizi_Fiscale_770) Then
					objModello = New CFiscali_Modello_770
					objModello.AnnoFiscale = 2024
				ElseIf (TypeOf objServizio Is CGestoreServizi_Fiscale_CU) Then
					objModello = New CFiscali_Modello_CU
					objModello.AnnoFiscale = 2024
				ElseIf (TypeOf objServizio Is CGestoreServizi_Fiscale_CIR) Then
					objModello = New CFiscali_Modello_CIR
					objModello.AnnoFiscale = 2024
				ElseIf (TypeOf objServizio Is CGestoreServizi_Fiscale_CS) Then
					objModello = New CFiscali_Modello_CLPC
					objModello.AnnoFiscale = 2024
				Else
					If (FunzioniEStampeBralaTix.MainController.IsDebugging) Then Debugger.Break()
					FunzioniGlobali.MSMsgBox("E' stato selezionato un servizio non supportato: " & objServizio.GetTestoRiferimento(), , MsgBoxStyle.Critical)
					Return
				End If
				' The model needs its condominio linked before GetGruppoLogCondominio and the
				' print-parameter lookup, which read it.
				objModello.LinkCondominio = objCondominio

				strGruppoLog = objModello.GetGruppoLogCondominio()
				strDescrizione = ""

				If (FunzioniEStampeBralaTix.MainController.IsDebugging) Then
					If (Today().Date > CDate("02/02/2024")) Then Debugger.Break()

				End If

				'Dati relativi alla creazione file
				clsParametri = GetParametriStatoModelliFiscali(objCondominio, objModello, eTipoParametroStatoModello.CreazioneFile)
				' Only parameters with a date set contribute a line. A parameter named "parametri
				' programma" (any case) is listed with a blank name, so the line shows just the
				' date.
				For Each clsParametro In clsParametri
					If (clsParametro.ValoreData <> Nothing) Then
						strDescrizione = FunzioniGlobali.Txt_ConcatenaStringa(strDescrizione, "   " & IIf(clsParametro.NomeOggetto.ToLower <> "parametri programma", clsParametro.NomeOggetto, "") &
											   " -  file creato il " & FunzioniGlobali.FormattaData(clsParametro.ValoreData, FunzioniGlobali.eTipoFormatoData.eTFD_ItalianoCortoDataOra), vbCrLf)

					End If
				Next

				'Dati relativi alla stampa del modello
				clsParametri = GetParametriStatoModelliFiscali(objCondominio, objModello, eTipoParametroStatoModello.Stampa)
				For Each clsParametro In clsParametri
					If (clsParametro.ValoreData <> Nothing) Then
						strDescrizione = FunzioniGlobali.Txt_ConcatenaStringa(strDescrizione, "   " & IIf(clsParametro.NomeOggetto.ToLower <> "parametri programma", clsParametro.NomeOggetto, "") &
											   " -  modello stampato il " & FunzioniGlobali.FormattaData(clsParametro.ValoreData, FunzioniGlobali.eTipoFormatoData.eTFD_ItalianoCortoDataOra), vbCrLf)

					End If
				Next

				' The header line (service short description plus fiscal year) is prepended only
				' when at least one date line exists, so pairs with no activity produce no message
				' at all.
				If (strDescrizione <> "") Then
					strDescrizione = FunzioniGlobali.Txt_ConcatenaStringa(objServizio.LinkTipo.DescrizioneBreve & " - anno fiscale " & objModello.AnnoFiscale, strDescrizione, vbCrLf)
					objMessaggio = New CMessaggio(Nothing, strDescrizione, strGruppoLog)
					FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(lstMessaggi, objMessaggio, 999)
				End If
			Next
		Next

		' The form is shown only when there is something to report; otherwise the method ends
		' silently.
		If (lstMessaggi.Count > 0) Then
			frmTemp = New frmMessaggio
			frmTemp.Carica(eTipoFrmMessaggio.Messaggio, lstMessaggi,
						   "RIEPILOGO MODELLI", , "Dettagli del messaggio", "Dettagli")
		End If
	End Sub

	''' <summary>
	''' Builds the relative folder "Fiscali\&lt;year&gt;\&lt;service short description&gt;" and lets
	''' the services manager resolve it, passing the log group through.
	''' </summary>
	Public Function GetCartella(ByRef pServizio As CGestoreServizi_Servizio, pAnnoFiscale As Integer, Optional pGruppoLog As String = "") As String
		Return FunzioniEStampeBralaTix.MainGestoreServizi.GetCartella(pGruppoLog, "Fiscali\" & pAnnoFiscale & "\" & pServizio.LinkTipo.DescrizioneBreve)
	End Function

	''' <summary>
	''' True as soon as any one of the 770, CU, CIR or CS services may be used on this workstation;
	''' it checks them in that order and stops at the first match.
	''' </summary>
	Public Function IsAlmenoUnServizioAttivo() As Boolean
		If (FunzioniEStampeBralaTix.MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(, "770")) Then
			Return True
		ElseIf (FunzioniEStampeBralaTix.MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(, "CU")) Then
			Return True
		ElseIf (FunzioniEStampeBralaTix.MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(, "CIR")) Then
			Return True
		ElseIf (FunzioniEStampeBralaTix.MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(, "CS")) Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' File in the application folder. With pPrefisso "bak_" the name becomes "bak_CF_Errati.csv";
	''' with no prefix it is the installed file that ImportaFileCFErrati treats as its fallback.
	''' </summary>
	Public Function GetPercorsoFileCFErrati(Optional pPrefisso As String = "") As String
		Return FunzioniEStampeBralaTix.MainInstaller.Applicazione_GetPath() &
			   "\" & pPrefisso & "CF_Errati.csv"

	End Function

	''' <summary>
	''' Replaces CFErrati with the rows of a semicolon-separated file whose header begins "CF
	''' Corretto;CF Errato;Errore" (case-insensitive). On success, and when allowed, the imported
	''' file takes the place of the installed copy. Returns False when the file is missing or empty,
	''' the header differs, or reading fails. If a data row cannot be parsed and the file is not the
	''' installed copy itself, the installed copy is imported instead as a fallback.
	''' </summary>
	Public Function ImportaFileCFErrati(ByRef pPercorsoFile As String, ByRef pLog As List(Of CMessaggio),
										pGruppoLog As String, Optional pSostituisciFileOriginale As Boolean = True) As Boolean
		Dim strTemp As String
		Dim fSR As StreamReader = Nothing
		Dim datCFErrato As DatoCFErrato
		Dim objMessaggio As CMessaggio
		Dim strPercorsoFileInstallazione As String = GetPercorsoFileCFErrati()
		Dim blnRit As Boolean = False

		' A missing or empty file is logged only when a log list is given; the method returns
		' False without touching CFErrati.
		If (FunzioniEStampeBralaTix.FILE_EsisteNonVuoto(pPercorsoFile) = False) Then
			If (pLog IsNot Nothing) Then
				objMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "Impossibile importare il file con i codici fiscali NON presenti in anagrafe tributaria:")
				FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(pLog, objMessaggio, 100)
				objMessaggio = New CMessaggio(Nothing, "  - " & pPercorsoFile)
				FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(pLog, objMessaggio, 100)
			End If
			Return blnRit
		End If

		Try
			Dim vetTemp() As String
			Dim lstCFEscludere As New List(Of String)

			fSR = New StreamReader(pPercorsoFile)
			strTemp = fSR.ReadLine()
			' The header check decides whether the file is in the expected format at all; any
			' other first line is logged and nothing is imported.
			If (strTemp.ToLower.StartsWith("CF Corretto;CF Errato;Errore".ToLower)) Then
				Try
					strTemp = fSR.ReadLine()
					' The list is cleared only after the header has passed, so a file with the
					' wrong header leaves the previous contents intact.
					CFErrati.Clear()
					Do Until (strTemp Is Nothing)
						' Each row must have at least three fields. A shorter row raises an index
						' error, which the inner Catch treats as a non-conforming file.
						vetTemp = strTemp.Split(";")
						datCFErrato = Nothing
						datCFErrato.CF_Corretto = vetTemp(0).Trim
						datCFErrato.CF_Errato = vetTemp(1).Trim
						datCFErrato.CF_CodiceErrore = vetTemp(2).Trim

						'A volte capita che un CF viene segnalato senza la correlazione con quello corretto e viene semplicemente inserito tra i CF esclusi.
						'A questo punto gli CF segnalati come errati vengono inseriti in elenco e quelli corretti vengono buttati fuori
						Dim strCFErrato As String = datCFErrato.CF_Errato.Trim.ToLower
						' Rows whose two codes are equal are kept out of CFErrati, so only rows
						' with a real replacement suggestion are looked up later.
						If (datCFErrato.CF_Corretto.Trim.ToLower = strCFErrato) Then
							If (strCFErrato <> "xxxyyy70a41h501w") Then
								lstCFEscludere.Add(strCFErrato)
							End If
						Else
							CFErrati.Add(datCFErrato)
						End If

						strTemp = fSR.ReadLine()
					Loop

					' Assigning Nothing resets the record so no field from the last row carries
					' over into the fixed entry added next.
					datCFErrato = Nothing
					datCFErrato.CF_Errato = "XXXYYY80A01H501Z"
					CFErrati.Add(datCFErrato)

					If (FunzioniEStampeBralaTix.MainController.IsDebugging) Then
						If (lstCFEscludere.Count > 0) Then Debugger.Break()
					End If

					blnRit = True

				Catch ex As Exception
					If (pLog IsNot Nothing) Then
						objMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Il file scaricato non è conforme alle specifiche", pGruppoLog)
						pLog.Add(objMessaggio)
						objMessaggio = New CMessaggio(Nothing, " - " & ex.Message, pGruppoLog)
						pLog.Add(objMessaggio)
					End If

					' The fallback runs only for a file other than the installed copy, which
					' prevents the installed copy from recursing into itself. That call also
					' clears CFErrati before refilling it. Its success sets
					' pSostituisciFileOriginale to False, so the bad file is never moved over the
					' good copy.
					If (pPercorsoFile.ToLower <> strPercorsoFileInstallazione.ToLower) Then
						blnRit = ImportaFileCFErrati(strPercorsoFileInstallazione, pLog, pGruppoLog, False)
						If (blnRit) Then pSostituisciFileOriginale = False
					End If
				End Try
			Else
				If (pLog IsNot Nothing) Then
					objMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Il file scaricato non è conforme alle specifiche", pGruppoLog)
					pLog.Add(objMessaggio)
					objMessaggio = New CMessaggio(Nothing, " - contenuto della prima riga: " & strTemp, pGruppoLog)
					pLog.Add(objMessaggio)
				End If
			End If

		Catch ex As Exception
			If (pLog IsNot Nothing) Then
				objMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
				pLog.Add(objMessaggio)
			End If
		Finally
			' The reader is closed here in every case, before the file is deleted or renamed
			' further down.
			If (fSR IsNot Nothing) Then fSR.Close()
		End Try

		If (blnRit) Then
			' The installed copy is deleted first, and the imported file is renamed only if that
			' delete succeeded. If the delete fails, both files stay as they were.
			If (pSostituisciFileOriginale) AndAlso (pPercorsoFile.ToLower <> strPercorsoFileInstallazione.ToLower) Then
				If (FunzioniEStampeBralaTix.FILE_Delete(strPercorsoFileInstallazione)) Then
					My.Computer.FileSystem.RenameFile(pPercorsoFile, My.Computer.FileSystem.GetName(strPercorsoFileInstallazione))
				End If
			End If
		End If

		Return blnRit
	End Function

	''' <summary>
	''' Saves the current list of rejected tax codes to pPercorsoDestinazione. Returns True only
	''' when the file was written. It refuses, with a warning, unless at least one fiscal service is
	''' active.
	''' </summary>
	Public Function ScaricaCFErrati(pPercorsoDestinazione As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
		Dim strUrl As String
		Dim objMessaggio As CMessaggio
		Dim strErrore As String

		If (Not IsAlmenoUnServizioAttivo()) Then
			If (pLog IsNot Nothing) Then
				strErrore = "Per scaricare la lista aggiornata dei codici fiscali scartati dall'Agenzia delle Entrate è necessario aver attivato almeno uno dei"
				strErrore = strErrore & " servizi fiscali (CU, 770, CIR, CLPC)."
				objMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, strErrore, pGruppoLog)
				pLog.Add(objMessaggio)

			End If
			Return False
		End If

		' Without a connected launcher the file is fetched straight from the web service, with the
		' login string added to the query. The old destination file is deleted first. The download
		' overwrites any existing file and uses the timeout from the global fiscal settings.
		If (FunzioniEStampeBralaTix.gLauncherConnesso = False) Then
			strUrl = FunzioniEStampeBralaTix.MainGestoreServizi.GetURLBase(True) & "/servizi/fiscali_cu/script/cf_errati.php?" & FunzioniEStampeBralaTix.WEB_StringaLogin(Nothing)

			FunzioniEStampeBralaTix.FILE_Delete(pPercorsoDestinazione, , pLog, pGruppoLog, True)
			Try
				My.Computer.Network.DownloadFile(strUrl, pPercorsoDestinazione, "", "", False, FunzioniEStampeBralaTix.MainFiscali_ImpostazioniGlobali.TimeoutConnessione, True)
				Return True

			Catch ex As Exception
				If (pLog IsNot Nothing) Then
					objMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
					pLog.Add(objMessaggio)
				End If
			End Try

		Else
			' The async launcher call runs on a thread-pool task and is waited on with .Result.
			' This blocks the caller until it finishes, without the continuation needing the
			' calling thread's context.
			Dim objEsito = Task.Run(Async Function() Await FunzioniEStampeBralaTix.Launcher_ScaricaCF_Errati()).Result
			FunzioniEStampeBralaTix.Launcher_MostraEsitoGlobale_Old(objEsito, "Codici fiscali errati", pLog, pGruppoLog, True)
			' The outcome is shown or logged before the check, so a failure is already reported
			' when False is returned.
			If (Not objEsito.IsOk) Then Return False

			With objEsito.GetdatoAggiuntivoTipizzato
				' The text returned by the launcher is written to disk, so later steps can always
				' import from a file whatever path was used to fetch it.
				If (Not FunzioniGlobali.FILE_WriteAllText(pPercorsoDestinazione, .DatiCfErrati, True, "", Nothing, pLog, pGruppoLog)) Then
					strErrore = "Errore creazione file CF errati"
					objMessaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, strErrore, pGruppoLog)
					If (pLog IsNot Nothing) Then pLog.Add(objMessaggio)
					Return False
				End If
			End With

			Return True

		End If
	End Function

	''' <summary>
	''' Created empty on first read, so callers never get Nothing. It holds only what the last
	''' successful ImportaFileCFErrati loaded.
	''' </summary>
	Public Property CFErrati() As List(Of DatoCFErrato)        'Lista degli CF segnalati come errati dall'Agenzia delle Entrate
		Get
			If (Not FunzioniGlobali.Assigned(mCFErrati)) Then
				mCFErrati = New List(Of DatoCFErrato)
			End If
			Return mCFErrati
		End Get
		Set(value As List(Of DatoCFErrato))
			mCFErrati = value
		End Set
	End Property
	Private mCFErrati As List(Of DatoCFErrato)

	''' <summary>
	''' Case-insensitive linear search on the wrong code; the first match wins. When nothing
	''' matches, a default record is returned instead of Nothing, so callers test its CF_Errato
	''' field.
	''' </summary>
	Public Function GetDatiCFErrato(pCFDaVerificare As String) As DatoCFErrato
		Dim strCodiceFiscale As String

		strCodiceFiscale = pCFDaVerificare.ToLower

		For Each clsTemp As DatoCFErrato In CFErrati
			If (clsTemp.CF_Errato.ToLower = strCodiceFiscale) Then
				Return clsTemp
			End If
		Next

		Return New DatoCFErrato
	End Function

	Public Function IsCFTraQuelliNonPresentiInAnagrafeTributaria(pCF As String, ByRef pErroreRestituito As String) As Boolean
		Dim datiCFErrato As DatoCFErrato

		datiCFErrato = GetDatiCFErrato(pCF)
		' A string field left at Nothing compares equal to "" in VB, so the default record from
		' GetDatiCFErrato counts as not found here.
		If (datiCFErrato.CF_Errato <> "") Then
			' The message is appended to whatever the caller already has in pErroreRestituito, so
			' several checks can build one combined error text. A suggested replacement is added
			' only when the row carries one.
			pErroreRestituito = FunzioniGlobali.Txt_ConcatenaStringa(pErroreRestituito, " - C.F. " & datiCFErrato.CF_Errato & " già segnalato come NON presente in anagrafe tributaria", vbCrLf)
			If (datiCFErrato.CF_Corretto <> "") Then
				pErroreRestituito = FunzioniGlobali.Txt_ConcatenaStringa(pErroreRestituito, " (sostituzione suggerita: " & datiCFErrato.CF_Corretto & ")", vbCrLf)
			End If
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Builds the query object for withheld taxes of the given year over all passed condomini.
	''' Minimum amounts are left out and operated withholdings are included.
	''' </summary>
	Public Function GetRitenuteOperate(pAnnoFiscale As Integer, ByRef pCondomini As CPerCollection) As CRitenuteOperate
		Dim clsRit As New CRitenuteOperate

		clsRit.Condomini.AggiungiSottoCollezione(pCondomini, True)
		clsRit.AnnoFiscale = pAnnoFiscale

		clsRit.IncludiMinimi = False
		clsRit.IncludiRitenuteOperate = True

		Return clsRit
	End Function

	''' <summary>
	''' The date range is set to the widest span the code allows, so in practice only the fiscal
	''' year and the condomini limit the payments.
	''' </summary>
	Public Function GetRitenutePagate(pAnnoFiscale As Integer, ByRef pCondomini As CPerCollection) As CRitenutePagate
		Dim clsRit As New CRitenutePagate

		clsRit.Condomini.AggiungiSottoCollezione(pCondomini, True)
		clsRit.AnnoFiscale = pAnnoFiscale

		clsRit.DataInizio = New Date(1800, 1, 1)
		clsRit.DataFine = New Date(9998, 12, 31)

		Return clsRit
	End Function

	''' <summary>
	''' Succeeds only when exactly one entry matches. Zero matches and several matches both give an
	''' error object with the same "CF non trovato" message.
	''' </summary>
	Public Function TrovaCFOmocodice(pCF As String) As CFiscali_CFOmocode
		Dim lstElenco As List(Of CFiscali_CFOmocode)

		lstElenco = TrovaCFOmocodici(pCF)

		If (lstElenco.Count = 1) Then
			Return lstElenco(0)
		Else
			Return New CFiscali_CFOmocode With {.MessaggioErrore = "CF non trovato: " & pCF}
		End If
	End Function

	''' <summary>
	''' Compares the trimmed, lowercased input with each entry's CodiceFiscaleCorretto. A blank
	''' input returns an empty list at once rather than matching entries with an empty code.
	''' </summary>
	Public Function TrovaCFOmocodici(pCF As String) As List(Of CFiscali_CFOmocode)
		Dim lstRit As New List(Of CFiscali_CFOmocode)
		Dim strCF As String
		Dim dtoTemp As CFiscali_CFOmocode

		strCF = pCF.Trim.ToLower

		If (strCF = "") Then
			Return lstRit

		Else
			For Each dtoTemp In CFOmocodici
				If (dtoTemp.CodiceFiscaleCorretto.ToLower = strCF) Then
					lstRit.Add(dtoTemp)
				End If
			Next
		End If

		Return lstRit

	End Function

	''' <summary>
	''' Returns False and leaves the message unchanged when an error was already set, for example by
	''' TrovaCFOmocodice. Otherwise an entry without a code gets a "not found" message, which the
	''' caller sees through ByRef.
	''' </summary>
	Public Function VerificaCFOmocode(ByRef pDatoCFOmocode As CFiscali_CFOmocode) As Boolean
		If (pDatoCFOmocode.MessaggioErrore <> "") Then Return False

		If (pDatoCFOmocode.CodiceFiscaleCorretto = "") Then
			pDatoCFOmocode.MessaggioErrore = "C.F. non trovato (" & pDatoCFOmocode.GetRiferimento() & ")"
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Returns the single matching comune, or the first one when several match and
	''' pScegliPrimoSeComuniMultipli is set. Otherwise it returns an empty comune whose
	''' MessaggioErrore names the search data and, for multiple matches, lists each candidate on its
	''' own line.
	''' </summary>
	Public Function TrovaComune(pComune As String, pProvincia As String, pCodiceCatastale As String,
								pSoloAttivi As Boolean, Optional pScegliPrimoSeComuniMultipli As Boolean = False) As CFiscali_DatiComune
		Dim lstComuni As List(Of CFiscali_DatiComune)
		Dim dtoRit As CFiscali_DatiComune
		Dim strErrore As String = ""
		Dim strElenco As String = ""
		Dim objTemp As CFiscali_DatiComune
		Dim strRif As String

		lstComuni = TrovaComuni(pComune, pProvincia, pCodiceCatastale, pSoloAttivi)
		If (lstComuni.Count = 1) Or (pScegliPrimoSeComuniMultipli AndAlso lstComuni.Count > 1) Then
			Return lstComuni(0)
		Else
			' With two or more matches the message says how many there are. With zero it just says
			' "Comune non trovato".
			If (lstComuni.Count > 1) Then
				strErrore = "Presenza di " & lstComuni.Count & " comuni con questi dati"
				For Each objTemp In lstComuni
					strElenco = FunzioniGlobali.Txt_ConcatenaStringa(strElenco, objTemp.GetRiferimento, vbCrLf)
				Next
			Else
				strErrore = "Comune non trovato"
			End If

			dtoRit = New CFiscali_DatiComune
			' The reference joins comune and province with " - ", then adds the cadastral code
			' with the "cod. " separator passed to Txt_ConcatenaStringa.
			strRif = FunzioniGlobali.Txt_ConcatenaStringa(pComune, pProvincia, " - ")
			strRif = FunzioniGlobali.Txt_ConcatenaStringa(strRif, pCodiceCatastale, "cod. ")
			dtoRit.MessaggioErrore = FunzioniGlobali.Txt_ConcatenaStringa(strErrore & ": ", strRif, vbCrLf)
			dtoRit.MessaggioErrore = FunzioniGlobali.Txt_ConcatenaStringa(dtoRit.MessaggioErrore, strElenco, vbCrLf)
			Return dtoRit
		End If
	End Function

	''' <summary>
	''' Each criterion that is not blank narrows the match, and blank criteria are ignored;
	''' comparisons are case-insensitive. When all three are blank the result is empty, so the full
	''' list is never returned by accident.
	''' </summary>
	Public Function TrovaComuni(pComune As String, pProvincia As String, pCodiceCatastale As String,
								pSoloAttivi As Boolean) As List(Of CFiscali_DatiComune)
		Dim lstRit As New List(Of CFiscali_DatiComune)
		Dim strCodiceCatastale As String
		Dim dtoTemp As CFiscali_DatiComune

		strCodiceCatastale = pCodiceCatastale.Trim.ToLower
		' The comune name is normalised with the same routine used for the 770 file before
		' comparing. The reassignment changes only the local copy, since pComune is passed ByVal.
		pComune = FunzioniEStampeBralaTix.Fix_NomeComuneFile770(pComune).Trim.ToLower
		' A Nothing province is treated as blank.
		pProvincia = If(pProvincia, "").Trim.ToLower

		If (pProvincia = "") AndAlso (pComune = "") AndAlso (strCodiceCatastale = "") Then
			Return lstRit

		Else
			For Each dtoTemp In ElencoComuni
				If (strCodiceCatastale = "") OrElse (dtoTemp.CodiceCatastale.ToLower = strCodiceCatastale) Then
					If (pProvincia = "") OrElse (dtoTemp.Provincia.ToLower = pProvincia) Then
						If (pComune = "") OrElse (dtoTemp.Nome.ToLower = pComune) Then
							' When pSoloAttivi is set, comuni marked inactive are skipped.
							If (Not pSoloAttivi) OrElse (dtoTemp.Attivo) Then
								lstRit.Add(dtoTemp)
							End If
						End If
					End If
				End If
			Next
		End If

		Return lstRit

	End Function

	''' <summary>
	''' Sets an error message on the comune seen by the caller. Returns False if an error was
	''' already present or the comune has no name. An inactive comune always gets the "disattivato"
	''' message, but fails only when pErroreSeDisattivato is True, so a True result can still carry
	''' a message.
	''' </summary>
	Public Function VerificaComune(ByRef pComune As CFiscali_DatiComune, pErroreSeDisattivato As Boolean) As Boolean
		If (pComune.MessaggioErrore <> "") Then Return False

		If (pComune.Nome = "") Then
			pComune.MessaggioErrore = "Comune non trovato (" & pComune.GetRiferimento() & ")"
			Return False
		Else
			If (pComune.Attivo = False) Then
				pComune.MessaggioErrore = "Il comune risulta tra quelli con codice catastale ""disattivato"" (" & pComune.GetRiferimento() & ")"
				If (pErroreSeDisattivato) Then
					Return False
				End If
			End If
		End If

		Return True
	End Function

	''' <summary>
	''' Parses one line of the form code;name;province into a comune and stamps it with the given
	''' active and custom flags. An empty line returns an empty comune. A line with fewer than three
	''' fields raises an index error.
	''' </summary>
	Private Function ImportaDatiComune(ByRef pTesto As String, pValoreAttivoDaImpostare As Boolean,
			pValorePersonalizzatoDaImpostare As Boolean) As CFiscali_DatiComune
		Dim clsRit As New CFiscali_DatiComune
		Dim vetDati() As String

		If (pTesto <> "") Then
			vetDati = pTesto.Split(";")
			clsRit.CodiceCatastale = vetDati(0)
			clsRit.Nome = vetDati(1)
			clsRit.Provincia = vetDati(2)
			clsRit.Attivo = pValoreAttivoDaImpostare
			clsRit.Personalizzato = pValorePersonalizzatoDaImpostare
		End If

		Return clsRit
	End Function

	''' <summary>
	''' Only the first semicolon-separated field is used, as the correct tax code; the rest of the
	''' line is ignored.
	''' </summary>
	Private Function ImportaDatiCFOmocodice(ByRef pTestoRiga As String, pValorePersonalizzatoDaImpostare As Boolean) As CFiscali_CFOmocode
		Dim clsRit As New CFiscali_CFOmocode
		Dim vetDati() As String

		If (pTestoRiga <> "") Then
			vetDati = pTestoRiga.Split(";")
			clsRit.CodiceFiscaleCorretto = vetDati(0)
			clsRit.Personalizzato = pValorePersonalizzatoDaImpostare
		End If

		Return clsRit
	End Function

	''' <summary>
	''' Appends each line of the file to CFOmocodici and returns warnings for skipped duplicates.
	''' Lines starting with "\\" are treated as comments. There is no Catch, so read errors reach
	''' the caller, but the reader and the wait form are always closed in Finally.
	''' </summary>
	Private Function ImportaFileCFOmocodici(ByRef pPercorso As String, pValoreAttivoDaImpostare As Boolean, pValorePersonalizzatoDaImpostare As Boolean,
											Optional pVerificaPresenzaDuplicati As Boolean = False) As List(Of CMessaggio)
		Dim sr As StreamReader = Nothing
		Dim strTemp As String
		Dim objCFO As CFiscali_CFOmocode
		Dim objElenco As New List(Of CFiscali_CFOmocode)
		Dim lstMessaggi As New List(Of CMessaggio)
		Dim objMessaggio As CMessaggio
		Dim strMess As String
		Dim frmTemp As frmAttesa = Nothing

		' The wait form is shown only during a duplicate check, since that check searches the
		' whole list for every line.
		If (pVerificaPresenzaDuplicati) Then
			frmTemp = New frmAttesa
			frmTemp.Mostra("Verifica elenco C.F. omocodici", My.Computer.FileSystem.GetName(pPercorso))
		End If

		Try
		sr = New StreamReader(pPercorso)
		strTemp = sr.ReadLine()
		Do Until (strTemp Is Nothing)
			If (Not strTemp.StartsWith("\\")) Then
				objCFO = ImportaDatiCFOmocodice(strTemp, pValorePersonalizzatoDaImpostare)
				' Without the duplicate check, objElenco stays the empty list created at the
				' start, so every line is added.
				If (pVerificaPresenzaDuplicati) Then
					objElenco = TrovaCFOmocodici(objCFO.CodiceFiscaleCorretto)
				End If

				If (objElenco.Count > 0) Then
					strMess = "C.F.omocodici duplicati (origine: " & My.Computer.FileSystem.GetName(pPercorso) & ")"
					objMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, objCFO.GetRiferimento(), strMess)
					lstMessaggi.Add(objMessaggio)
				Else
					CFOmocodici.Add(objCFO)

				End If
			End If

			strTemp = sr.ReadLine()
		Loop
		Finally
		If (sr IsNot Nothing) Then sr.Close()

		If (frmTemp IsNot Nothing) Then
			frmTemp.Close()
		End If
		End Try

		Return lstMessaggi
	End Function

	''' <summary>
	''' Same flow as ImportaFileCFOmocodici, applied to comuni. Each line is parsed with
	''' ImportaDatiComune and appended to ElencoComuni, unless the duplicate check finds a comune
	''' with the same name, province and code, active or not.
	''' </summary>
	Private Function ImportaFileElencoComuni(ByRef pPercorso As String, pValoreAttivoDaImpostare As Boolean, pValorePersonalizzatoDaImpostare As Boolean,
											Optional pVerificaPresenzaDuplicati As Boolean = False) As List(Of CMessaggio)
		Dim sr As StreamReader = Nothing
		Dim strTemp As String
		Dim objComune As CFiscali_DatiComune
		Dim objElenco As New List(Of CFiscali_DatiComune)
		Dim lstMessaggi As New List(Of CMessaggio)
		Dim objMessaggio As CMessaggio
		Dim strMess As String
		Dim frmTemp As frmAttesa = Nothing

		If (pVerificaPresenzaDuplicati) Then
			frmTemp = New frmAttesa
			frmTemp.Mostra("Verifica elenco comuni", My.Computer.FileSystem.GetName(pPercorso))
		End If

		Try
		sr = New StreamReader(pPercorso)
		strTemp = sr.ReadLine()
		Do Until (strTemp Is Nothing)
			If (Not strTemp.StartsWith("\\")) Then
				objComune = ImportaDatiComune(strTemp, pValoreAttivoDaImpostare, pValorePersonalizzatoDaImpostare)
				If (pVerificaPresenzaDuplicati) Then
					objElenco = TrovaComuni(objComune.Nome, objComune.Provincia, objComune.CodiceCatastale, False)
				End If

				If (objElenco.Count > 0) Then
					strMess = "Comuni duplicati (origine: " & My.Computer.FileSystem.GetName(pPercorso) & ")"
					objMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, objComune.GetRiferimento(), strMess)
					lstMessaggi.Add(objMessaggio)
				Else
					ElencoComuni.Add(objComune)

				End If
			End If

			strTemp = sr.ReadLine()
		Loop
		Finally
		If (sr IsNot Nothing) Then sr.Close()

		If (frmTemp IsNot Nothing) Then
			frmTemp.Close()
		End If
		End Try

		Return lstMessaggi
	End Function

	Public Function ScaricaImporti_CU_770(pCF As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String,
									   pCodiceLicenza As String,
									   pPasswordLicenza As String) As List(Of STRUCT_VerificaImportiCU770_Condominio)

		Return New List(Of STRUCT_VerificaImportiCU770_Condominio)

	End Function

	''' <summary>
	''' Rebuilds ElencoComuni from three files in order. First the base list from the application
	''' path, marked active. Then an optional custom file in the shared folder, marked active and
	''' custom. Then the inactive-comuni list from the executable folder, marked inactive. Returns
	''' False, after a message box, when the base file or the inactive-comuni file is missing; in
	''' the second case the comuni already loaded stay in the list.
	''' </summary>
	Public Function CaricaElencoComuni(Optional pVerificaPresenzaDuplicati As Boolean = False) As Boolean
		Dim lstMessaggi As New List(Of CMessaggio)
		Dim strPercorso As String
		Dim lstMessaggiTemp As List(Of CMessaggio)

		' Assigning the list before importing is required. The ElencoComuni getter calls this
		' method whenever the list is unassigned, so without this line the Add and TrovaComuni
		' calls inside the import would re-enter the load again and again.
		ElencoComuni = New List(Of CFiscali_DatiComune)

		'Caricamento dell'elenco base
		strPercorso = FunzioniEStampeBralaTix.MainInstaller.Applicazione_GetPath & "\770_codici_comuni.txt"
		If (FunzioniEStampeBralaTix.FILE_EsisteNonVuoto(strPercorso)) Then
			lstMessaggiTemp = ImportaFileElencoComuni(strPercorso, True, False, pVerificaPresenzaDuplicati)
			FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(lstMessaggiTemp, lstMessaggi)

			'Cerco un file per eventuali personalizzazioni
			strPercorso = FunzioniEStampeBralaTix.CartellaCondivisa_GetPercorso()
			If (strPercorso <> "") Then
				strPercorso &= "\codici_comuni_personalizzati.txt"
				If (FunzioniEStampeBralaTix.FILE_EsisteNonVuoto(strPercorso)) Then
					lstMessaggiTemp = ImportaFileElencoComuni(strPercorso, True, True, pVerificaPresenzaDuplicati)
					FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(lstMessaggiTemp, lstMessaggi)
				End If
			End If

			'Disattivazione dei comuni ancora non pronti all'utilizzo
			strPercorso = My.Application.Info.DirectoryPath & "\Comuni_non_attivi.txt"
			If (FunzioniEStampeBralaTix.FILE_EsisteNonVuoto(strPercorso)) Then
				lstMessaggiTemp = ImportaFileElencoComuni(strPercorso, False, False, pVerificaPresenzaDuplicati)
				FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(lstMessaggiTemp, lstMessaggi)
				' Duplicate warnings from all three files are shown here together. This happens
				' only when the inactive-comuni file exists, because the other branch returns
				' before reaching this point.
				If (lstMessaggi.Count > 0) Then
					Dim frmTemp As New frmMessaggio
					frmTemp.Carica(eTipoFrmMessaggio.Messaggio, lstMessaggi,
								   "VERIFICA COMUNI", "Presenza di comuni duplicati", "Dettagli del messaggio", "Dettagli")


				ElseIf (pVerificaPresenzaDuplicati) Then
					FunzioniGlobali.MSMsgBox("Elenco dei comuni verificato con successo, nessuna anomalia trovata", , MsgBoxStyle.Information)

				End If
			Else
				FunzioniGlobali.MSMsgBox("Inizializzazione programma" & vbCrLf &
								vbCrLf &
								"Impossibile trovare il file con i codici dei comuni non attivi:" & vbCrLf &
								 strPercorso, , MsgBoxStyle.Exclamation)
				Return False
			End If

		Else
			FunzioniGlobali.MSMsgBox("Inizializzazione programma" & vbCrLf &
							vbCrLf &
							"Impossibile trovare il file con i codici dei comuni:" & vbCrLf &
							 strPercorso, , MsgBoxStyle.Exclamation)
			Return False

		End If

		Return True
	End Function

	''' <summary>
	''' The custom file lives in the shared folder. If no shared folder is configured, an empty path
	''' is returned, and callers check for that before using it.
	''' </summary>
	Public Function GetPercorsoFileCFOmocodici(pFileCFPersonalizzati As Boolean) As String
		Dim strRit As String

		If (pFileCFPersonalizzati) Then
			strRit = FunzioniEStampeBralaTix.CartellaCondivisa_GetPercorso()
			If (strRit <> "") Then
				strRit &= "\CF_Omocodici personalizzati.txt"
			End If
		Else
			strRit = FunzioniEStampeBralaTix.MainInstaller.Applicazione_GetPath & "\CF_Omocodici.txt"
		End If

		Return strRit
	End Function

	''' <summary>
	''' Rebuilds CFOmocodici from the base file and then from the optional custom file, which is
	''' marked as custom. The base file only needs to exist and may be empty, while the custom file
	''' is read only if it is not empty. Returns False with a message box when the base file is
	''' missing.
	''' </summary>
	Public Function CaricaElencoCFOmocodici(Optional pVerificaPresenzaDuplicati As Boolean = False) As Boolean
		Dim lstMessaggi As New List(Of CMessaggio)
		Dim strPercorso As String
		Dim lstMessaggiTemp As List(Of CMessaggio)

		CFOmocodici = New List(Of CFiscali_CFOmocode)

		'Caricamento dell'elenco base
		strPercorso = GetPercorsoFileCFOmocodici(False)
		If (My.Computer.FileSystem.FileExists(strPercorso)) Then
			lstMessaggiTemp = ImportaFileCFOmocodici(strPercorso, True, False, pVerificaPresenzaDuplicati)
			FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(lstMessaggiTemp, lstMessaggi)

			'Cerco un file per eventuali personalizzazioni
			strPercorso = GetPercorsoFileCFOmocodici(True)
			If (strPercorso <> "") AndAlso (FunzioniEStampeBralaTix.FILE_EsisteNonVuoto(strPercorso)) Then
				lstMessaggiTemp = ImportaFileCFOmocodici(strPercorso, True, True, pVerificaPresenzaDuplicati)
				FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(lstMessaggiTemp, lstMessaggi)
			End If

		Else
			FunzioniGlobali.MSMsgBox("Inizializzazione programma" & vbCrLf &
							vbCrLf &
							"Impossibile trovare il file con i codici fiscali omocodici:" & vbCrLf &
							 strPercorso, , MsgBoxStyle.Exclamation)
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Loaded on first read by CaricaElencoComuni. If that load fails partway, the list assigned at
	''' its start is kept, so the getter does not retry on later reads.
	''' </summary>
	Public Property ElencoComuni() As List(Of CFiscali_DatiComune)       'Elenco dei comuni caricati dal file presente nella cartella del programma
		Get
			If (Not FunzioniGlobali.Assigned(mElencoComuni)) Then
				CaricaElencoComuni(False)
			End If
			Return mElencoComuni
		End Get
		Set(value As List(Of CFiscali_DatiComune))
			mElencoComuni = value
		End Set
	End Property
	Private mElencoComuni As List(Of CFiscali_DatiComune)

	''' <summary>
	''' Unlike ElencoComuni, this getter does not load anything: it only creates an empty list, so
	''' CaricaElencoCFOmocodici must run before searches can find anything.
	''' </summary>
	Public Property CFOmocodici() As List(Of CFiscali_CFOmocode)       'Elenco dei C.F. Omocodici
		Get
			If (Not FunzioniGlobali.Assigned(mCFOmocodici)) Then
				mCFOmocodici = New List(Of CFiscali_CFOmocode)
			End If
			Return mCFOmocodici
		End Get
		Set(value As List(Of CFiscali_CFOmocode))
			mCFOmocodici = value
		End Set
	End Property
	Private mCFOmocodici As List(Of CFiscali_CFOmocode)

	'Modelli fiscali: tipo invio
	Public ReadOnly Property Catalogo_NuovoInvio As CCatalogo
		Get
			' The catalogue item is looked up once and cached. If the lookup returns Nothing, the
			' field stays Nothing and the lookup is repeated on the next read.
			If (mCatalogo_NuovoInvio Is Nothing) Then
				mCatalogo_NuovoInvio = FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("FiscaliTipologiaInvio").TrovaIlPrimoDalValoreDelCampo("Valore", eFiscali_TipologiaInvio.Nuova)
			End If
			Return mCatalogo_NuovoInvio
		End Get
	End Property
	Private mCatalogo_NuovoInvio As CCatalogo

	Public ReadOnly Property Catalogo_SostituzioneInvio As CCatalogo
		Get
			' Cached the same way as Catalogo_NuovoInvio, for the replacement type of submission.
			If (mCatalogo_SostituzioneInvio Is Nothing) Then
				mCatalogo_SostituzioneInvio = FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("FiscaliTipologiaInvio").TrovaIlPrimoDalValoreDelCampo("Valore", eFiscali_TipologiaInvio.Sostituzione)
			End If
			Return mCatalogo_SostituzioneInvio
		End Get
	End Property
	Private mCatalogo_SostituzioneInvio As CCatalogo

	Public ReadOnly Property Catalogo_AnnullamentoInvio As CCatalogo
		Get
			' Cached the same way as Catalogo_NuovoInvio, for the cancellation type of submission.
			If (mCatalogo_AnnullamentoInvio Is Nothing) Then
				mCatalogo_AnnullamentoInvio = FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("FiscaliTipologiaInvio").TrovaIlPrimoDalValoreDelCampo("Valore", eFiscali_TipologiaInvio.Annullamento)
			End If
			Return mCatalogo_AnnullamentoInvio
		End Get
	End Property
	Private mCatalogo_AnnullamentoInvio As CCatalogo

End Class
