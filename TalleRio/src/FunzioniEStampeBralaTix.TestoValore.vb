' Gathers report-side helpers and a small key=value text format. The TestoValore functions read
' and edit strings such as "a=1|b=2". A separator that occurs inside a value is stored as
' cTESTOVALORE_SostitutoSeparatore, so GetValore, SetValore and RimuoviNome all escape and
' unescape values the same way. TestoValore_GetIdGeCo2000 and the SysUtils search functions apply
' this format to the SysUtils text kept on persisted objects. The CR_ routines build report data
' lists, header tags and contact lines, map file extensions to export formats and write reports to
' disk. AddebitaSpesaSollecito turns CMoroso entries into accounting registrations, one per
' financial year.
Imports ADODB
Imports TalleRio.FunzioniMS
Imports TalleRio.FunzioniGlobali

Partial Public Module FunzioniEStampeBralaTix


	''' <summary>
	''' Builds the hidden tag string whose field order is given in the comment inside the body. Each
	''' field is pushed into a list, and the list is joined with "|" by Txt_CreaStringaSeparata;
	''' accents are then substituted. Without pPermettiDestinatarioNullo, a missing recipient gives
	''' "" and no tag at all.
	''' </summary>
	Public Function CR_CreaIntestazioneDocumentoMuldialogo(ByRef pAnagrafica As CAnagrafica, Optional ByRef pCondominio As CCondominio = Nothing, Optional ByRef pEsercizio As CEsercizio = Nothing, _
																   Optional ByRef pUI As CUnitàImmobiliare = Nothing, Optional ByRef pQuota As CQuotaPersona = Nothing, Optional pPermettiDestinatarioNullo As Boolean = False, Optional pPadre As CPerElement = Nothing) As String
		Dim lista As New List(Of String)

		If Not pPermettiDestinatarioNullo AndAlso Not AssignedAndSet(pAnagrafica) Then Return ""
		' pAnagrafica is ByRef, so when a null recipient is allowed the caller's variable is
		' replaced by this new empty CAnagrafica.
		If Not Assigned(pAnagrafica) Then pAnagrafica = New CAnagrafica

		'<@@@ cliente|id_anagrafica|id_condominio|id_esercizio|titolo destinatario|recapito etichetta|padre classe|padre id @@@>
		With lista
			.Add("<@@@ ")
			.Add(MainInstaller.AnagraficaStudio.CodiceCliente)
			.Add(CStr(pAnagrafica.Id))
			If AssignedAndSet(pCondominio) Then .Add(CStr(pCondominio.Id)) Else .Add("")
			If AssignedAndSet(pEsercizio) Then .Add(CStr(pEsercizio.Id)) Else .Add("")
			Dim titoloDestinatario As String
			If AssignedAndSet(pAnagrafica.LinkTitolo) Then titoloDestinatario = pAnagrafica.LinkTitolo.Descrizione Else titoloDestinatario = ""
			.Add(titoloDestinatario)
			Dim recapiteEtichetta As String
			If AssignedAndSet(pAnagrafica) Then recapiteEtichetta = pAnagrafica.RagioneSociale Else recapiteEtichetta = ""
			.Add(recapiteEtichetta)
			' With no parent, the two parent slots still get written as "" and "0", so the field
			' count stays fixed for whoever parses the tag.
			If AssignedAndSet(pPadre) Then .Add(pPadre.GetType.Name) : .Add(CStr(pPadre.Id)) Else .Add("") : .Add(CStr(0))
			If AssignedAndSet(pUI) Then Debugger.Break()
			If AssignedAndSet(pQuota) Then Debugger.Break()
			.Add(" @@@>")
		End With
		Return Txt_SostituisciAccenti(Txt_CreaStringaSeparata("|", lista, " ", "", " "), True)
	End Function

	Public Sub SvuotaSequenceNonMappate()
	End Sub

	''' <summary>
	''' Fills the caller's lists with one header item per F24 and one detail item per Erario line.
	''' The caller must pass lists that already exist, because the method only calls Add on them.
	''' Each detail's Id2 equals its header's Id1, which is the key that links the two lists.
	''' </summary>
	Public Sub CR_CreaCollectionDettagliF24(pCollF24 As CPerCollection, ByRef pCRF24 As List(Of CCR_Item1), ByRef pCRDettagli As List(Of CCR_Item2))
		Dim l1 As New List(Of CCR_Item1)
		Dim l2 As New List(Of CCR_Item2)
		Dim f24 As CF24
		Dim Erario_Dettaglio As CF24_Erario_Dettaglio
		Dim fatt As CFattura
		Dim i1 As CCR_Item1
		Dim i2 As CCR_Item2
		Dim cond As CCondominio
		Dim cc As CContoCorrente
		Dim r As String

		For Each f24 In pCollF24
			' An F24 with Id 0 is skipped entirely, so it produces neither a header nor any
			' details.
			If f24.Id <> 0 Then
				cond = f24.LinkCondominio
				i1 = New CCR_Item1
				i1.Id1 = f24.Id
				' The sort key is the zero-padded condominium position, an optional compact date,
				' and then the F24 Id. For example, position 42 with no payment date and Id 15
				' gives "000042-15".
				r = Format(cond.getCampo("Posizione").AsInteger, "000000")
				If f24.DataVersamento <> Date.MinValue Then r = r & "-" & FormattaData(f24.DataVersamento, eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli)
				i1.PosizioneC1 = r & "-" & f24.Id
				i1.PosizioneC2 = cond.Nome & "-" & cond.CodiceFiscale
				i1.Testo1 = cond.SysDescrizioneBreve & " C.F. " & f24.LinkCondominio.CodiceFiscale
				r = ""
				If f24.DataVersamento <> Date.MinValue Then r = FormattaData(f24.DataVersamento, eTipoFormatoData.eTFD_Italiano)
				r = Txt_ConcatenaStringa(r, FormattaValuta(f24.GetImportoVersato, True, 0, " "), "  ", False)
				cc = f24.LinkPonteCC.LinkConto
				r = Txt_ConcatenaStringa(r, " su " & cc.LinkFiliale.LinkBanca.Codice & " - " & cc.LinkFiliale.Nome, "  ", False)
				' The IBAN is preferred over the account number; when both are empty, nothing
				' follows the bank and branch text.
				If cc.IBAN <> "" Then
					r = r & "  IBAN " & cc.IBAN
				ElseIf cc.Numero <> "" Then
					r = r & "  n. " & cc.Numero
				End If
				i1.Testo2 = r
				For Each Erario_Dettaglio In f24.Erario()
					i2 = New CCR_Item2
					fatt = Erario_Dettaglio.LinkRegistrazioneContabile.LinkFatturaRitenutaAcconto
					i2.Id2 = i1.Id1
					i2.Tipo1 = Erario_Dettaglio.LinkCodiceTributo.Valore
					' The month is padded to four digits, so month 3 shows as "0003" in this key.
					i2.PosizioneC1 = Erario_Dettaglio.LinkCodiceTributo.Valore & " - " & Erario_Dettaglio.AnnoRiferimento & " - " & Format(Erario_Dettaglio.MeseRiferimento, "0000")
					If Erario_Dettaglio.GetGruppoST(False) <> "" Then i2.PosizioneC1 &= " (" & Erario_Dettaglio.GetGruppoST(False) & ")"
					i2.Intero1 = Erario_Dettaglio.AnnoRiferimento
					i2.Intero2 = Erario_Dettaglio.MeseRiferimento
					i2.Testo1 = fatt.LinkAnagrafica.RagioneSociale
					i2.Testo2 = Erario_Dettaglio.LinkRegistrazioneContabile.LinkEsercizio.Nome
					i2.Testo3 = "Rif. " & Erario_Dettaglio.LinkRegistrazioneContabile.Numero & " - " & Erario_Dettaglio.LinkRegistrazioneContabile.Descrizione
					i2.Testo4 = IIf(Erario_Dettaglio.Gruppo <> "", "(" & Erario_Dettaglio.Gruppo & ")", "")
					i2.Testo5 = ""
					If AssignedAndSet(Erario_Dettaglio.LinkTipoVersamentoCumulativo) Then i2.Testo5 = "(" & Erario_Dettaglio.LinkTipoVersamentoCumulativo.DescrizioneBreve & ") "
					i2.Importo1 = CDec(Erario_Dettaglio.ImportoVersato)
					i2.Importo2 = CDec(Erario_Dettaglio.ImportoCompensato)
					' Details are appended during the inner loop, before their header, so in
					' pCRDettagli they appear ahead of the matching entry in pCRF24.
					pCRDettagli.Add(i2)
				Next
				pCRF24.Add(i1)
			End If
		Next
	End Sub

	''' <summary>
	''' Reads the value stored under CODICE_ImportaGeCo2000 in the object's SysUtils text, always
	''' using "|" as the separator. It then drops the last pCaratteriFinaliDaIgnorare characters;
	''' for example, a value "ABC12" with 2 gives "ABC". The count must not exceed the value's
	''' length, or Substring throws.
	''' </summary>
	Public Function TestoValore_GetIdGeCo2000(pOggetto As CPerElement, Optional pSeparatore As String = "|", Optional pCaratteriFinaliDaIgnorare As Integer = 0) As String
		Dim r As String
		r = TestoValore_GetValore(pOggetto.SysUtils, CODICE_ImportaGeCo2000, "|", "", "")
		If r <> "" Then
			r = r.Substring(0, r.Length - pCaratteriFinaliDaIgnorare)
		End If
		Return r
	End Function

	''' <summary>
	''' Exports the report held in pOpzioniStampa to a file and returns True on success. A failure
	''' is shown to the user and logged, and the method returns False. Formats outside the three
	''' handled ones fall back to the "pdf" extension.
	''' </summary>
	Public Function CR_EsportaReportSuDisco(pNomeFileBase As String, pAggiungiRiferimentiNelNome As Boolean, pTipo As CrystalDecisions.Shared.ExportFormatType, ByRef pOpzioniStampa As COpzioniStampa) As Boolean
		Dim n As String
		Dim ext As String
		Dim errore As String

		Select Case pTipo
			Case CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
				ext = "pdf"
			Case CrystalDecisions.Shared.ExportFormatType.WordForWindows
				ext = "doc"
			Case CrystalDecisions.Shared.ExportFormatType.Excel
				ext = "xls"
			Case Else
				ext = "pdf"
		End Select

		' The extension is appended only when the name is rebuilt from
		' SuggerisciNomeFileDaEsportare in the same folder. Otherwise pNomeFileBase is used
		' exactly as given.
		If pAggiungiRiferimentiNelNome Then
			n = My.Computer.FileSystem.GetParentPath(pNomeFileBase) & "\" & pOpzioniStampa.SuggerisciNomeFileDaEsportare(pNomeFileBase, 0) & "." & ext
		Else
			n = pNomeFileBase
		End If

		Try

			' An existing file is deleted first so the export writes a fresh file. A file that is
			' locked makes this step throw, which sends control into the Catch block below.
			If My.Computer.FileSystem.FileExists(n) Then My.Computer.FileSystem.DeleteFile(n)

			pOpzioniStampa.Report.ExportToDisk(pTipo, n)
			' Only files that exported successfully are recorded in FileEsportati.
			pOpzioniStampa.FileEsportati.Add(n)

			Return True

		Catch ex As Exception
			errore = ex.Message
			' The hint about a previous export or a file open elsewhere is added only when the
			' message text contains "accedere".
			If ex.Message.Contains("accedere") Then errore = Txt_ConcatenaStringa(errore, "Verificare che il file non sia stato esportato in precedenza e non sia già aperto in un altro programma", vbCrLf & vbCrLf, False)
			MSMsgBox("Errore nell'esportazione del report" & vbCrLf & vbCrLf & errore & vbCrLf & n, , MsgBoxStyle.Exclamation)
			MainController.ScriviLog(TipoLog.Errore, "Esportazione report", n, "", ex)
		End Try
		Return False
	End Function

	''' <summary>
	''' Maps a file extension to the Crystal export format, including the leading dot. The
	''' comparison is case-sensitive, so ".PDF" or any unlisted extension returns 0.
	''' </summary>
	Public Function CR_GetExportFormatType(pNomeFile As String) As CrystalDecisions.Shared.ExportFormatType
		Dim r As CrystalDecisions.Shared.ExportFormatType = 0
		Select Case My.Computer.FileSystem.GetFileInfo(pNomeFile).Extension
			Case ".pdf", ".tmp"	'file temporanei fuzionanti come il pdf
				r = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
			Case ".doc"
				r = CrystalDecisions.Shared.ExportFormatType.WordForWindows
			Case ".xls"
				r = CrystalDecisions.Shared.ExportFormatType.Excel
		End Select
		Return r
	End Function

	''' <summary>
	''' Builds the administrator's contact line for report headers. The parts come in this order:
	''' telephone, fax, mobile, condominium PEC, administrator PEC, e-mail and web site. Each part
	''' is joined with two spaces, and a missing contact simply leaves its part out.
	''' </summary>
	Public Function CR_StringaRecapitiAmministratorePerIntestazione(pAmministratore As CAmministratore, Optional pCondominio As CCondominio = Nothing)
		Dim r As CRecapito
		Dim stringa As String = ""
		Dim param As CParametroSistema
		Dim pecCondominiale As String

		r = Recapiti_GetPredefinito(pAmministratore.LinkAnagrafica.Recapiti, "tel", False, True, False, False)
		If AssignedAndSet(r) Then stringa = Txt_ConcatenaStringa(stringa, r.LinkTipoRecapito.DescrizioneBreve & " " & r.ValoreVoce, "  ")
		r = Recapiti_GetPredefinito(pAmministratore.LinkAnagrafica.Recapiti, "fax", False, True, False, False)
		If AssignedAndSet(r) Then stringa = Txt_ConcatenaStringa(stringa, r.LinkTipoRecapito.DescrizioneBreve & " " & r.ValoreVoce, "  ")
		r = Recapiti_GetPredefinito(pAmministratore.LinkAnagrafica.Recapiti, "cell", False, True, False, False)
		If AssignedAndSet(r) Then stringa = Txt_ConcatenaStringa(stringa, r.LinkTipoRecapito.DescrizioneBreve & " " & r.ValoreVoce, "  ")
		pecCondominiale = ""
		If AssignedAndSet(pCondominio) Then
			pecCondominiale = pCondominio.GetPEC()
			If pecCondominiale <> "" Then stringa = Txt_ConcatenaStringa(stringa, "PEC " & pecCondominiale, "  ")
		End If
		'INSERISCO CAMPO PER DEFINIRE DI INSERIRE IL RECAPITO IN STAMPA
		param = GetParametroProgramma("Stampe", "IncludiPECInIntestazioniStampe")
		Dim emailPEC As CRecapito = Nothing
		If param.ValoreBooleano Then
			param = GetParametroProgramma("Stampe", "IncludiPECCondominialeAlPostoDiQuellaAmministratore")
			' The administrator's PEC is used when the condominium has none, or when the program
			' parameter does not ask for the condominium PEC to replace it.
			If pecCondominiale = "" OrElse Not param.ValoreBooleano Then
				emailPEC = Recapiti_GetPredefinito(pAmministratore.LinkAnagrafica.Recapiti, "email", False, True, True, True)
				If AssignedAndSet(emailPEC) Then stringa = Txt_ConcatenaStringa(stringa, "PEC " & emailPEC.ValoreVoce, "  ")
			End If
		End If
		param = GetParametroProgramma("Stampe", "IncludiEMAILInIntestazioniStampe")
		If param.ValoreBooleano Then
			r = Recapiti_GetPredefinito(pAmministratore.LinkAnagrafica.Recapiti, "email", False, True, False, True)
			If AssignedAndSet(r) Then
				' The plain e-mail is skipped when it matches the PEC already printed, compared
				' without regard to case, so the same address never appears twice.
				If Not AssignedAndSet(emailPEC) OrElse emailPEC.ValoreVoce.ToLower <> r.ValoreVoce.ToLower Then
					stringa = Txt_ConcatenaStringa(stringa, "E-mail " & r.ValoreVoce, "  ")
				End If
			End If
		End If
		r = Recapiti_GetPredefinito(pAmministratore.LinkAnagrafica.Recapiti, "www", False, True, False, False)
		If AssignedAndSet(r) Then stringa = Txt_ConcatenaStringa(stringa, r.ValoreVoce, "  ")
		Return stringa
	End Function


	''' <summary>
	''' Splits the text on the separator and compares each name with pNome, ignoring case. The name
	''' is the part before the first "=", or the whole piece when there is no "=". For example,
	''' "a=1|B" contains the name "b".
	''' </summary>
	Public Function TestoValore_EsisteNome(ByRef pTesto As String, pNome As String, Optional pSeparatore As String = "|") As Boolean
		Dim stringa As String
		Dim parziale As String
		Dim indice As Integer
		Dim n As String
		Dim v() As String

		v = pTesto.Split(pSeparatore)

		For Each parziale In v
			indice = parziale.IndexOf("=")
			If indice <> -1 Then
				n = parziale.Substring(0, indice)
			Else
				n = parziale
			End If
			If n.ToLower = pNome.ToLower Then Return True
		Next

		Return False

	End Function

	''' <summary>
	''' This is a plain substring test that is case-sensitive; it does not split the text into
	''' name=value pieces.
	''' </summary>
	Public Function TestoValore_EsisteStringa(ByRef pTesto As String, pStringaDaCercare As String, Optional pSeparatore As String = "|") As Boolean
		Dim stringa As String = pStringaDaCercare
		Return pTesto.Contains(stringa)

	End Function


	''' <summary>
	''' Returns the value of the first piece whose name matches pNome, ignoring case, with escaped
	''' separators turned back into pSeparatore. Empty text, or text with no match, returns
	''' pValoreDaRestituireSeNonEsiste.
	''' </summary>
	Public Function TestoValore_GetValore(ByRef pTesto As String, pNome As String, Optional pSeparatore As String = "|", _
										  Optional pValoreDaRestituireSeNonEsiste As String = "", Optional pIncludiPrefissoSuffisso As String = "") As String
		Dim stringa As String
		Dim parziale As String
		Dim indice As Integer
		Dim n As String
		Dim v() As String

		v = pTesto.Split(pSeparatore)

		If pTesto <> "" Then
			For Each parziale In v
				indice = parziale.IndexOf("=")
				If indice <> -1 Then
					n = parziale.Substring(0, indice)
				Else
					n = parziale
				End If
				If n.ToLower = pNome.ToLower Then
					' For a bare name with no "=", indice is -1, so Substring(0) returns the whole
					' piece. For example, looking up "flag" in "a=1|flag" returns "flag".
					Return parziale.Substring(indice + 1).Replace(cTESTOVALORE_SostitutoSeparatore, pSeparatore)
				End If
			Next
		End If

		Return pValoreDaRestituireSeNonEsiste

	End Function

	''' <summary>
	''' The value is re-escaped so that the "nome=valore" text matches how it is stored. After the
	''' pair is removed, the doubled or edge separator it leaves behind is cleaned up. For example,
	''' removing b from "a=1|b=2|c=3" first gives "a=1||c=3" and then "a=1|c=3".
	''' </summary>
	Public Function TestoValore_RimuoviNome(ByVal pTestoAttuale As String, pNome As String, Optional pSeparatore As String = "|") As String
		Dim r As String = pTestoAttuale
		Dim v As String

		If TestoValore_EsisteNome(pTestoAttuale, pNome, pSeparatore) Then
			v = TestoValore_GetValore(pTestoAttuale, pNome, pSeparatore).Replace(pSeparatore, cTESTOVALORE_SostitutoSeparatore)
			r = r.Replace(pNome & "=" & v, "")
			r = r.Replace(pSeparatore & pSeparatore, pSeparatore)
			If r.StartsWith(pSeparatore) Then r = r.Substring(1)
			If r.EndsWith(pSeparatore) Then r = r.Substring(0, r.Length - 1)
		End If

		Return r
	End Function

	''' <summary>
	''' Writes a name=value pair, with separators in the value stored escaped. If the name already
	''' exists, its old pair text is replaced in place; otherwise the pair is appended through
	''' TestoValore_SetStringa. For example, setting b=2 on "a=1" gives "a=1|b=2", and setting a=5
	''' on "a=1" gives "a=5".
	''' </summary>
	Public Function TestoValore_SetValore(pTestoAttuale As String, pNome As String, pValore As String, Optional pSeparatore As String = "|") As String
		Dim stringa As String
		Dim v As String
		Dim nome As String

		v = pValore.Replace(pSeparatore, cTESTOVALORE_SostitutoSeparatore)
		nome = pNome & "="
		' This accepts a pValore that already carries the "nome=" prefix, so the name is not
		' written twice.
		If v.ToLower.StartsWith(nome.ToLower) Then
			v = pValore.Substring(nome.Length)
		End If
		If TestoValore_EsisteNome(pTestoAttuale, pNome, pSeparatore) Then
			nome = TestoValore_GetValore(pTestoAttuale, pNome, pSeparatore).Replace(pSeparatore, cTESTOVALORE_SostitutoSeparatore)
			stringa = pTestoAttuale.Replace(pNome & "=" & nome, pNome & "=" & v)
		Else
			stringa = TestoValore_SetStringa(pTestoAttuale, pNome & "=" & v, pSeparatore)
		End If
		Return stringa
	End Function

	''' <summary>
	''' Appends the escaped string only when it is not already present as a substring. Adding the
	''' same pair twice therefore leaves the text unchanged.
	''' </summary>
	Public Function TestoValore_SetStringa(pTestoAttuale As String, pStringaDaAggiungere As String, Optional pSeparatore As String = "|") As String
		Dim stringa As String
		Dim indice As Integer

		indice = pStringaDaAggiungere.IndexOf(pSeparatore)

		stringa = pStringaDaAggiungere.Replace(pSeparatore, cTESTOVALORE_SostitutoSeparatore)
		If Not TestoValore_EsisteStringa(pTestoAttuale, stringa) Then
			stringa = Txt_ConcatenaStringa(pTestoAttuale, stringa, pSeparatore)
		Else
			stringa = pTestoAttuale
		End If

		Return stringa
	End Function

	''' <summary>
	''' Sets up a save dialog that offers PDF only.
	''' </summary>
	Public Sub CR_SetDlgFileType_EsportaPersonale(ByRef pDlg As SaveFileDialog, _
													   Optional pNomeFile As String = "", Optional pCartella As String = "")
		pDlg.Filter = "File PDF|*.pdf"
		pDlg.DefaultExt = "pdf"
		pDlg.FileName = FILE_FixName(pNomeFile)
		' The initial folder is set only when it exists; otherwise the dialog keeps its own
		' default.
		If My.Computer.FileSystem.DirectoryExists(pCartella) Then pDlg.InitialDirectory = pCartella
	End Sub

	Public Sub CR_SetDlgFileType_EsportaUnico(ByRef pDlg As SaveFileDialog, _
													   Optional pNomeFile As String = "", Optional pCartella As String = "")
		' The three filters use the extensions that CR_GetExportFormatType maps back to PDF, Excel
		' and Word.
		pDlg.Filter = "File PDF|*.pdf|Foglio lavoro Excel|*.xls|Documento Word|*.doc"
		pDlg.DefaultExt = "pdf"
		pDlg.FileName = FILE_FixName(pNomeFile)
		If My.Computer.FileSystem.DirectoryExists(pCartella) Then pDlg.InitialDirectory = pCartella
	End Sub

	''' <summary>
	''' Loads every object of pTipo whose SysUtils text contains the search string. Both the column
	''' and the pattern are lowercased, so the match ignores case. The filter has to be added after
	''' CaricaElementi and before Carica, or it would not restrict the query. An empty search
	''' returns Nothing rather than an empty collection.
	''' </summary>
	Public Function SysUtils_GetOggetti(pTipo As System.Type, pStringaDaCercare As String) As CPerCollection
		Dim r As CPerCollection
		Dim f As CPerFiltro
		Dim c As CPerFiltro

		If pStringaDaCercare <> "" Then
			r = New CPerCollection(True, Nothing, MainDB)
			r.CaricaElementi(pTipo, "", False)
			f = r.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower() & "(SysUtils)", "Like", LCase(MainDB.SqlString("%" & pStringaDaCercare & "%")), "", False, " AND ")
			r.Carica()
			Return r
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns the first object found, or Nothing. When debugging, execution stops if more than one
	''' object matches, because only the first one is returned.
	''' </summary>
	Public Function SysUtils_GetOggetto(pTipo As System.Type, pStringaDaCercare As String) As CPerElement
		Dim l As CPerCollection
		If pStringaDaCercare <> "" Then
			l = SysUtils_GetOggetti(pTipo, pStringaDaCercare)
			If COLL_IsNotEmpty(l) Then
				If MainController.IsDebugging AndAlso l.Count > 1 Then Debugger.Break()
				Return l(0)
			End If
		Else
			Return Nothing
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Charges pImporto to each CMoroso entry. A single registration per financial year is reused
	''' for all entries of that year, and each entry gets its own detail line. When
	''' pSingoloEsercizio is False, everything is saved inside one transaction and the user can view
	''' a summary. When it is True, nothing is saved here; instead the last registration touched is
	''' opened in its modal editor.
	''' </summary>
	Public Function AddebitaSpesaSollecito(pSender As Object, pMorosi As CPerCollection, pSingoloEsercizio As Boolean, pTipoLettera As CCatalogo, pImporto As Double, pAddebitaAFineEsercizio As Boolean) As SqlRisultato
		Dim reg As CRegistrazioneContabile = Nothing
		Dim regDett As CRegistrazioneContabile_Dettaglio
		Dim r As SqlRisultato
		Dim moroso As CMoroso
		Dim trovato As Boolean
		Dim spese As CPerCollection
		Dim descrizione As String
		Dim idt As Integer

		r = SqlRisultato.srOk

		spese = New CPerCollection(True, pSender, MainDB)
		If Not pSingoloEsercizio Then idt = MainDB.IniziaTransazione("AddebitaSpesaSollecito")
		For Each moroso In pMorosi
			trovato = False
			' This searches the registrations already created in this call for one on the moroso's
			' year, so that year's entries share a registration.
			For Each reg In spese
				If reg.LinkEsercizio.Id = moroso.LinkEsercizio.Id Then
					trovato = True
					Exit For
				End If
			Next

			If Not trovato Then
				reg = New CRegistrazioneContabile
				spese.AggiungiNuovo(reg, , , True)
				reg.LinkEsercizio = moroso.LinkEsercizio
				' Each new registration gets the consuntivo type, today's date, the next free
				' number and a description taken from the letter type.
				reg.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Consuntivo, "", False)(0)
				reg.Data = Now.Date
				reg.Numero = reg.GetNuovoNumeroRegistrazione
				descrizione = ""
				If AssignedAndSet(pTipoLettera) Then descrizione = "Invio lettera " & pTipoLettera.Descrizione Else descrizione = "Invio comunicazione"
				reg.Descrizione = descrizione
				reg.IgnoraNeiSolleciti = pAddebitaAFineEsercizio
			End If

			regDett = reg.Dettagli.AggiungiNuovo()
			If moroso.LinkQuotaPersona.Id <> 0 Then
				regDett.LinkQuota = moroso.LinkQuotaPersona
			Else
				' Without a linked quota, the first quota of that person and unit in the year is
				' used.
				regDett.LinkQuota = moroso.LinkEsercizio.GetQuoteDellaPersona(moroso.LinkAnagrafica, , moroso.LinkUI, False)(0)
			End If
			descrizione = ""
			If AssignedAndSet(moroso.LinkTipoRuolo) Then descrizione = "ruolo: " & moroso.LinkTipoRuolo.Descrizione
			regDett.Descrizione = descrizione
			regDett.Importo = pImporto
		Next

		' Either every registration is saved and committed, or the transaction is rolled back and
		' the message below is shown.
		If Not pSingoloEsercizio Then
			r = spese.Persisti()
			If r = SqlRisultato.srOk Then
				r = MainDB.ConfermaTransazione(idt)
			Else
				MainDB.AnnullaTransazione()
			End If
			If r = SqlRisultato.srOk Then
				If MSMsgBox("Visualizzo la lista delle spese personali appena create?", , MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
					Dim messaggi As New List(Of CMessaggio)
					Dim msg As CMessaggio
					For Each reg In spese
						For Each regDett In reg.Dettagli
							msg = New CMessaggio(, , , , False)
							With msg
								.Gruppo = reg.LinkEsercizio.LinkCondominio.SysDescrizioneBreve & " - " & reg.LinkEsercizio.NomeEsteso
								' Tipo carries the year Id and Gruppo the condominium and year, so
								' the summary groups its lines by year.
								.Tipo = reg.LinkEsercizio.Id
								regDett.CalcolaRiferimento(descrizione)
								descrizione = "N. rif. " & reg.Numero & " - " & descrizione
								.Testo = descrizione
								.Oggetto = reg
							End With
							messaggi.Add(msg)
						Next
					Next
					If messaggi.Count > 0 Then
						frmMessaggio.Carica(0, messaggi, "RIEPILOGO", "SPESE PERSONALI", _
							"Conteggi del " & Format(Now.Date, "dd/MM/yyyy") & "  " & FormattaValuta(CDec(pImporto), True), "Dettagli")
					End If
				End If
			Else
				MSMsgBox("Errore nella conferma delle spese personali, operazione annullata!", , MsgBoxStyle.Exclamation)
			End If
		ElseIf reg IsNot Nothing AndAlso reg.RichiamaModificaModale(pSender, pSender) Then
			r = SqlRisultato.srOk
		End If
		Return r

	End Function

	''' <summary>
	''' Skips leading occurrences of the character, ignoring case, and returns the rest in
	''' lowercase. For example, "00AB" with '0' gives "ab". An empty text, or one made only of that
	''' character, returns "".
	''' </summary>
	Public Function Txt_RimuoviCaratteriIniziali(pTesto As String, pCarattereDaRimuovere As Char) As String
		Dim n As String
		Dim i As Integer
		Dim max As Integer
		Dim caratt As Char
		Dim stringa As String

		n = pTesto.ToLower
		max = n.Length - 1
		caratt = LCase(pCarattereDaRimuovere)
		stringa = ""
		For i = 0 To max
			If n(i) <> caratt Then
				stringa = n.Substring(i)
				Exit For
			End If
		Next

		Return stringa
	End Function

	''' <summary>
	''' Removes occurrences of pStringaDaRimuovere, ignoring case, searching from pIndicePartenza
	''' each time. Every removal shortens the text, and the next search starts again at the same
	''' index. For example, "xaXbx" with "x", start 0 and count 2 gives "abx".
	''' </summary>
	Public Function Txt_RimuoviStringa(pTesto As String, pStringaDaRimuovere As String, pIndicePartenza As Integer, pNumeroOccorrenzeDaRimuovere As Integer) As String
		Dim n As String
		Dim i As Integer
		Dim occorrenzeRimosse As Integer
		Dim stringa As String
		Debugger.Break()

		occorrenzeRimosse = 0
		stringa = pTesto
		Do
			n = stringa.ToLower
			If pIndicePartenza > n.Length - 1 Then Exit Do
			i = n.IndexOf(pStringaDaRimuovere.ToLower, pIndicePartenza)
			If i = -1 Then Exit Do

			stringa = stringa.Substring(0, i) & stringa.Substring(i + pStringaDaRimuovere.Length)
			occorrenzeRimosse += 1
		Loop Until occorrenzeRimosse >= pNumeroOccorrenzeDaRimuovere

		Return stringa
	End Function

	''' <summary>
	''' The prefix test ignores case, but the rest keeps its original casing. For example, "ABCdef"
	''' with "abc" gives "def".
	''' </summary>
	Public Function Txt_RimuoviStringaIniziale(pTesto As String, pStringaDaRimuovere As String) As String
		Dim stringa As String
		If pTesto.ToLower.StartsWith(pStringaDaRimuovere.ToLower) Then
			stringa = pTesto.Substring(pStringaDaRimuovere.Length)
		Else
			stringa = pTesto
		End If
		Return stringa
	End Function

End Module
