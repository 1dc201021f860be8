' Builds F24 payment flows from chosen F24 models and writes them either as bank text files or as
' Entratel files. The chosen F24 are held in fCollF24Scelti, which SelezionaF24 fills or which is
' rebuilt from saved 10 records. OrdinaF24PerId reloads them sorted by Id, and PreparaIDati groups
' them into payment dispositions, one per bank ABI or one per account IBAN. CreaTesto concatenates
' the dispositions' own text for CreaFile, while CreaTestoEntratel regroups their 10 records into
' files and M groups and emits A, M, V and Z records, each checked at 1900 characters.
' Non-persistent fields keep the bank choice and the split flag that CreaTesto reads, and
' LeggiDati parses acceptance results into detail records.
Imports System.Text
Public Class CFlussoF24
	Inherits CFlussoBase

	''' <summary>
	''' Sets the table, its display names and the sequence name derived from the table
	''' (SeqFlussiPagamentiF24). It also registers Calc_NumeroDisposizioni as a non-persistent
	''' field, whose calculation DoAssegnaEventiACampi hooks later.
	''' </summary>
	Public Sub New()
		MyBase.New()
		DescrizioneTabella = "Flusso pagamenti F24"
		NomeSingolo = "Flusso pagamenti F24"
		NomeTabella = "FlussiPagamentiF24"
		NomeSequence = "Seq" & NomeTabella
		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NumeroDisposizioni")
	End Sub

	''' <summary>
	''' Applied as the last step to every A, M and Z record. The Entratel files are written in ASCII
	''' encoding, so accented letters are replaced before the text is upper-cased.
	''' </summary>
	Public Function FixTestoPerFile(pTesto As String) As String
		Return Txt_SostituisciAccenti(pTesto).ToUpper
	End Function
	Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
		MyBase.DoAssegnaEventiACampi(vSender)
		' Connects the calculated field to CalcolaNumeroDisposizioni, so reading
		' Calc_NumeroDisposizioni counts the collection that matches the flow type.
		DirectCast(ElencoCampiNonPersistenti.getCampo("Calc_NumeroDisposizioni"), CPerField).EventManager.OnCalcolaCampo = AddressOf CalcolaNumeroDisposizioni

	End Sub

	''' <summary>
	''' Returns the count through the ByRef Sender: IN counts payment dispositions, EA acceptance
	''' results, EP payment results and RP revocations. For any other type, Sender is left as
	''' received.
	''' </summary>
	Public Sub CalcolaNumeroDisposizioni(ByRef Sender As Object)
		If LinkTipo.Valore = "IN" Then
			Sender = Disposizioni.Count
		ElseIf LinkTipo.Valore = "EA" Then
			Sender = EsitiAccettazione.Count
		ElseIf LinkTipo.Valore = "EP" Then
			Sender = EsitiPagamento.Count
		ElseIf LinkTipo.Valore = "RP" Then
			Sender = Revoche.Count
		End If
	End Sub
	''' <summary>
	''' The two non-persistent fields are refreshed first, and the base refresh runs only if both
	''' succeed. Because of the nesting, Splitta_Conto is not refreshed when Chiedi_Banca fails, and
	''' False is returned in either failure.
	''' </summary>
	Friend Overrides Function RefreshDati(vSender As Object) As Boolean
		If getCampo("Chiedi_Banca").RefreshDato Then
			If getCampo("Splitta_Conto").RefreshDato Then
				Return MyBase.RefreshDati(vSender)
			End If
		End If
		Return False
	End Function

	Public Overloads Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
		MyBase.DoCreaCampiNonPersistenti(vSender)
		' Every field created here has IgnoraEventi set. Chiedi_Banca and Splitta_Conto are
		' one-character boolean strings defaulting to N. CreaTesto reads them to decide whether to
		' ask for a bank account and whether to group by account instead of by bank.
		ElencoCampiNonPersistenti.CreaEAggiungiCampo("Chiedi_Banca", PerFieldType.ftStrBool, 1, False, True, "N").IgnoraEventi = True
		' Linker fields: Id_Banca_Appoggio points to a CFiliale and Id_CC_Appoggio to a
		' CContoCorrente. LinkFilialeAppoggio and LinkTempConto read and write their linked
		' elements.
		With ElencoCampiNonPersistenti.CreaEAggiungiCampoLinker("Id_Banca_Appoggio", PerFieldType.ftInteger, GetType(CFiliale))
			.IgnoraEventi = True
		End With
		With ElencoCampiNonPersistenti.CreaEAggiungiCampoLinker("Id_CC_Appoggio", PerFieldType.ftInteger, GetType(CContoCorrente))
			.IgnoraEventi = True
		End With
		ElencoCampiNonPersistenti.CreaEAggiungiCampo("Splitta_Conto", PerFieldType.ftStrBool, 1, False, True, "N").IgnoraEventi = True
		ElencoCampiNonPersistenti.CreaEAggiungiCampo("Nuovo_Uso_Banca_Appoggio", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "").IgnoraEventi = True
	End Sub
	''' <summary>
	''' Typed access to the linked element of Id_Banca_Appoggio. CreaTesto sets it from the chosen
	''' account's branch, and CreaFile puts its bank ABI into the suggested file name.
	''' </summary>
	Public Property LinkFilialeAppoggio() As CFiliale
		Get
			Return DirectCast(DirectCast(getCampo("Id_Banca_Appoggio"), CPerLinkField).LinkedElement, CFiliale)
		End Get
		Set(value As CFiliale)
			DirectCast(getCampo("Id_Banca_Appoggio"), CPerLinkField).LinkedElement = value
		End Set
	End Property

	Public Property NuovoUsoBancaAppoggio As Boolean
		Get
			Return getCampo("Nuovo_Uso_Banca_Appoggio").GetControlValueBooleanoValido
		End Get
		Set(value As Boolean)
			getCampo("Nuovo_Uso_Banca_Appoggio").AsBoolean = value
		End Set
	End Property

	''' <summary>
	''' Typed access to Id_CC_Appoggio: the account picked in CreaTesto, or Nothing when no bank is
	''' asked for.
	''' </summary>
	Public Property LinkTempConto() As CContoCorrente
		Get
			Return DirectCast(DirectCast(getCampo("Id_CC_Appoggio"), CPerLinkField).LinkedElement, CContoCorrente)
		End Get
		Set(value As CContoCorrente)
			DirectCast(getCampo("Id_CC_Appoggio"), CPerLinkField).LinkedElement = value
		End Set
	End Property

	''' <summary>
	''' Produces the bank flow text used by CreaFile. When Chiedi_Banca is set, the user picks an
	''' account that has a SIA code; cancelling returns an empty string before any data is rebuilt.
	''' Without that flag, both appoggio links are cleared.
	''' </summary>
	Public Overrides Function CreaTesto() As String
		Dim SplittaConto As Boolean, xTesto As String, ChiediBanca As Boolean
		ChiediBanca = GetControlValue("Chiedi_Banca", True)
		SplittaConto = GetControlValue("Splitta_Conto", True)
		If ChiediBanca Then
			Dim xColl As CPerCollection
			xColl = New CPerCollection(True, Me, GestoreDb)
			' Only accounts whose Codice_SIA is not null are offered.
			xColl.ListaCondizioni.AggiungiFiltro("", "Codice_SIA", " is not ", " null ", "", True)
			xColl.CaricaElementi(GetType(CContoCorrente), "Elenco Conti Correnti Abilitati")
			xColl.StatoDiRicerca = True
			' CreaForm shows the collection as a search list and returns the picked element, cast
			' to CContoCorrente. StatoDiRicerca is on only while the form is open.
			LinkTempConto = DirectCast(MainController.CreaForm(xColl, Me, Nothing, Nothing, Nothing, Nothing, Me), CContoCorrente)
			xColl.StatoDiRicerca = False
			If AssignedAndSet(LinkTempConto) Then
				LinkFilialeAppoggio = LinkTempConto.LinkFiliale
				' The account's SIA code becomes the Mittente of each current disposition and is
				' saved field by field. This happens before PreparaIDati below deletes and
				' rebuilds the dispositions.
				For Each xProc50 As CDisposizionePagamentoF24 In Disposizioni
					Dim xCampo As CPerField
					xCampo = DirectCast(xProc50.getCampo("Mittente"), CPerField)
					DefaultToField(LinkTempConto.CodiceSIA, xCampo)
					xCampo.SelfUpdate()
				Next
			Else
				Return ""
			End If
		Else
			LinkFilialeAppoggio = Nothing
			LinkTempConto = Nothing
		End If
		xTesto = ""
		' PreparaIDati with True rebuilds the dispositions from the F24 of the existing 10
		' records, grouping by account when Splitta_Conto is set. The text is the concatenation of
		' each rebuilt disposition's own text. If preparation fails, the result is empty, which
		' CreaFile reports as an empty file.
		If PreparaIDati(True, SplittaConto) Then
			For Each xDisp As CDisposizionePagamentoF24 In Disposizioni
				xTesto &= xDisp.CreaTesto()
			Next
			Return xTesto
		End If
		Return ""
	End Function

	''' <summary>
	''' Builds Entratel files in two passes. The first pass assigns every 10 record to a file
	''' identity and, inside that file, to an M group. The file identity is the intermediary's tax
	''' code, or the condominium's tax code for the taxpayer type. The second pass writes, for each
	''' file, an A record, then for each M group an M record followed by one V record per 10 record,
	''' then a Z record. Any blocking error empties the returned list, and any messages collected in
	''' LOG are shown in a form.
	''' </summary>
	Public Overloads Function CreaTestoEntratel(ByVal pTipo As eTipoF24Entratel, ByRef pIntermediario As CAnagrafica) As List(Of CFileF24Entratel)

		Dim xContatoreProgressivoN As Integer = 1, xErrore As String = ""
		Dim xRitorno As New List(Of CFileF24Entratel)
		Dim xRecordM As CFileF24Entratel_M = Nothing
		LOG.Clear()
		' PreparaIDati(True, False) rebuilds the dispositions grouped by bank ABI. If that fails,
		' an empty list is returned without showing LOG.
		If Not PreparaIDati(True, False) Then
			Return xRitorno
		End If
		Dim IdMemo As String
		Dim RagioneSociale As String
		Dim xRefECoda As CFileF24Entratel
		Dim xChiaveRecordM As String
		Dim xTrovato As Boolean, xSalvato As Boolean
		Dim xMienteMandato As CAnagrafica
		Dim xErroreAnagrafica As Boolean = False
		For Each xDisp As CDisposizionePagamentoF24 In Disposizioni
			For Each xDisp10 As CDisposizione10_F24 In xDisp.Disposizioni10
				' The M key joins the condominium tax code, the account Id, the payment date and
				' the administrator Id. For tax code X, account 7 and no administrator, it reads
				' X_cc_7_data_ followed by the short date, then _amm_0. 10 records with the same
				' key share one M record.
				xChiaveRecordM = xDisp10.LinkF24.LinkCondominio.CodiceFiscale &
					"_cc_" & xDisp10.LinkF24.LinkPonteCC.LinkConto.Id
				xChiaveRecordM &= "_data_" & FormattaData(xDisp10.LinkF24.DataVersamento, eTipoFormatoData.eFTD_CortaNoSimboli)
				If AssignedAndSet(xDisp10.LinkF24.LinkAmministratore) Then
					xChiaveRecordM &= "_amm_" & xDisp10.LinkF24.LinkAmministratore.Id
				Else
					xChiaveRecordM &= "_amm_0"
				End If
				Select Case pTipo
					Case eTipoF24Entratel.Intermediario
						IdMemo = pIntermediario.CodiceFiscale
						RagioneSociale = pIntermediario.RagioneSociale
						xMienteMandato = pIntermediario
					Case eTipoF24Entratel.Contribuente
						IdMemo = xDisp10.LinkF24.LinkCondominio.CodiceFiscale
						RagioneSociale = xDisp10.LinkF24.LinkCondominio.SysDescrizioneBreve
						xMienteMandato = xDisp10.LinkF24.LinkCondominio.GetSchedaAnagrafica
					' Any other type returns an empty list, pausing first when MainController
					' reports that it is debugging.
					Case Else
						If MainController.IsDebugging() Then
							Stop
						End If
						Return New List(Of CFileF24Entratel)
				End Select
				xSalvato = False
				' Reuses the file already created for this identity. In the intermediary type
				' every 10 record has the intermediary's tax code as identity, so a single file
				' results.
				For Each xRefECoda In xRitorno
					If xRefECoda.Identificativo = IdMemo Then
						xSalvato = True
						Exit For
					End If
				Next
				If Not xSalvato Then
					' Fornitore is the intermediary, or the condominium's own registry sheet for
					' the taxpayer type. It can be Nothing, which the second pass checks.
					xRefECoda = New CFileF24Entratel
					xRefECoda.Identificativo = IdMemo
					xRefECoda.Riferimento = RagioneSociale
					xRefECoda.Fornitore = xMienteMandato
					xRitorno.Add(xRefECoda)
				End If
				xSalvato = False
				' After this loop, xRecordM holds the matching M group when one exists. Otherwise
				' it holds the last one scanned, and the new-group branch below replaces it.
				For Each xRecordM In xRefECoda.ListaRecordM
					If xRecordM.Identificativo = xChiaveRecordM Then
						xSalvato = True
						Exit For
					End If
				Next
				If Not xSalvato Then
					xRecordM = New CFileF24Entratel_M
					xRecordM.FileEntratel = xRefECoda
					xRecordM.Identificativo = xChiaveRecordM
					xRecordM.DataVersamento = xDisp10.LinkF24.DataVersamento
					xRecordM.Condominio = xDisp10.LinkF24.LinkCondominio
					xRecordM.ContoCorrente = xDisp10.LinkF24.LinkPonteCC.LinkConto
					xRefECoda.ListaRecordM.Add(xRecordM)
					Dim xErroreDatiAnagrafici As String = ""
					' A new M group requires the fiscal representative's registry data to be
					' correct, with warnings allowed. On a worse result the error is logged and
					' xErroreAnagrafica is set. Exit For leaves only the loop over this
					' disposition's 10 records, so the scan goes on, but the second pass is
					' skipped and the list ends up emptied.
					If xRecordM.Condominio.LinkRappresentanteFiscale.LinkAnagrafica.IsAnagraficaFiscaleCorretta(xErroreDatiAnagrafici) > eControlloErrore.CorrettoConWarning Then
						LOG.Add(New CMessaggio(My.Resources.Resources.Lvw_Errore16, xRecordM.Condominio.LinkRappresentanteFiscale.LinkAnagrafica.RagioneSociale, xErrore))
						LOG_AggiungiMessaggio(LOG, New CMessaggio(Nothing, xErroreDatiAnagrafici, xErrore))
						xErroreAnagrafica = True
						Exit For
					End If
				End If
				' Attaches the 10 record to its M group. V records inside a group follow the order
				' of the dispositions and of their 10 records.
				xRecordM.Disposizioni10.Add(xDisp10)
			Next
		Next
		Dim xTestoTesta As String
		If Not xErroreAnagrafica Then
			For Each xRefECoda In xRitorno
				' xErrore is reused as the log group for this file, naming the type and the file's
				' reference in upper case.
				xErrore = "Creazione F24 Entratel - " & Enum_GetNomeItem(GetType(eTipoF24Entratel), pTipo) & " (" & xRefECoda.Riferimento.ToUpper & ")"
				xTestoTesta = ""
				' A file without a supplier stops the whole second pass. xTrovato flags the
				' failure so the list is emptied at the end.
				If Not AssignedAndSet(xRefECoda.Fornitore) Then
					LOG.Add(New CMessaggio(My.Resources.Resources.Lvw_Errore16, "E' necessario associare una scheda anagrafica a questo condominio", xErrore))
					xTrovato = True
					Exit For
				End If
				Dim xMieTesta As String = CreaTestaEntratel(pTipo, xRefECoda, xErrore)
				' On an A record failure the file is skipped with Continue For and its Testo is
				' not set, while the other files go on.
				If xMieTesta = "" Then
					LOG.Add(New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Errore creazione record A", xErrore))
					Continue For
				End If
				xTestoTesta = xTestoTesta & xMieTesta
				' The progressive restarts at 1 for each file. An M record and all its V records
				' share it, and it advances only after the whole group is written, so the groups
				' get 1, 2, 3 in order.
				xContatoreProgressivoN = 1
				xTrovato = False
				For Each xRecordM In xRefECoda.ListaRecordM
					IdMemo = xRecordM.Condominio.CodiceFiscale & " - versamento " & FormattaData(xRecordM.DataVersamento, eTipoFormatoData.eFTD_ItalianoCorto)
					' xMieTesta is reused here to receive the account's descriptive reference,
					' which only goes into the label IdMemo used in log messages.
					xRecordM.ContoCorrente.CalcolaRiferimentoDescrittivo(xMieTesta)
					IdMemo = IdMemo & " - c/c " & xMieTesta
					' Except for intermediary files, an account with an empty IBAN stops the
					' second pass.
					If pTipo <> eTipoF24Entratel.Intermediario Then
						If xRecordM.ContoCorrente.IBAN = "" Then
							LOG.Add(New CMessaggio(My.Resources.Resources.Lvw_Errore16, "E' necessario indicare l'IBAN", xErrore))
							xTrovato = True
							Exit For
						End If
					End If
					xMieTesta = CreaTestoM(pTipo, xContatoreProgressivoN, xRecordM, xErrore)
					If xMieTesta = "" Then
						LOG.Add(New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Creazione record M - " & IdMemo, xErrore))
						xTrovato = True
						Exit For
					End If
					xTestoTesta = xTestoTesta & xMieTesta
					' From here on, xErroreAnagrafica flags a failed V record and is reset for
					' each M group. It was False on entry to this pass, since the pass runs only
					' in that case.
					xErroreAnagrafica = False
					For Each xRecordV As CDisposizione10_F24 In xRecordM.Disposizioni10
						IdMemo = "Modello F4 n. " & xRecordV.LinkF24.Id & " - " & xRecordV.LinkF24.CreaDescrizioneBreve
						xMieTesta = xRecordV.CreaTestoV(pTipo, xContatoreProgressivoN, xErrore)
						If xMieTesta = "" Then
							LOG.Add(New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Creazione record V - " & IdMemo, xErrore))
							xErroreAnagrafica = True
							Exit For
						End If
						xTestoTesta = xTestoTesta & xMieTesta
					Next
					' A V failure stops this file's M loop, and the check after the loop then
					' stops all files.
					If Not xErroreAnagrafica Then
						xContatoreProgressivoN += 1
					Else
						Exit For
					End If
				Next
				If xTrovato Or xErroreAnagrafica Then
					Exit For
				End If
				' The Z record counts the file's V and M records. A failure there also skips the
				' file with Continue For, leaving its Testo unset.
				xMieTesta = CreaCodaEntratel(pTipo, xRefECoda, xErrore)
				If xMieTesta = "" Then
					LOG.Add(New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Errore creazione record Z", xErrore))
					Continue For
				End If
				xTestoTesta = xTestoTesta & xMieTesta
				xRefECoda.Testo = xTestoTesta
			Next
		End If
		' The log form opens whenever any message was collected, whether or not the run failed.
		If LOG.Count > 0 Then
			Dim FrmLogF As New frmMessaggio
			FrmLogF.Carica(eTipoFrmMessaggio.TreeSenzaAnteprima, LOG, "CREAZIONE FILE F24 ENTRATEL", "", "Dettagli del messaggio", "Dettagli")
		End If
		' On any blocking error no file is returned, so CreaFileEntratel writes nothing.
		If xTrovato = True Or xErroreAnagrafica = True Then
			xRitorno.Clear
		End If
		Return xRitorno
	End Function
	''' <summary>
	''' The gross debit of an M group is the sum of ImportoDebito over the 40/1 records of each of
	''' its 10 records. CreaTestoM subtracts GetSaldoTotaleCompensato from it to get the net amount.
	''' </summary>
	Public Function GetSaldoTotaleADebito(ByRef pRecordM As CFileF24Entratel_M) As Decimal
		Dim xTot As Decimal = 0
		For Each xRecordV As CDisposizione10_F24 In pRecordM.Disposizioni10
			xTot += GetSaldoTotaleADebito(xRecordV)
		Next
		Return xTot
	End Function

	Public Function GetSaldoTotaleADebito(ByRef pDisposizione10 As CDisposizione10_F24) As Decimal
		Dim xTot As Decimal = 0
		For Each xDisp401 As CDisposizione401_F24 In pDisposizione10.GetRecord40_1()
			xTot += xDisp401.ImportoDebito
		Next
		Return xTot
	End Function

	''' <summary>
	''' Same walk as GetSaldoTotaleADebito, but it sums ImportoCreditoCompensato. With debits of 500
	''' and compensated credits of 120, the net written in the M record is 380.
	''' </summary>
	Function GetSaldoTotaleCompensato(ByRef pRecordM As CFileF24Entratel_M) As Decimal
		Dim xTot As Decimal = 0
		For Each xRecordV As CDisposizione10_F24 In pRecordM.Disposizioni10
			xTot += GetSaldoTotaleCompensato(xRecordV)
		Next
		Return xTot
	End Function
	Function GetSaldoTotaleCompensato(ByRef pDisposizione10 As CDisposizione10_F24) As Decimal
		Dim xTot As Decimal = 0
		For Each xDisp401 As CDisposizione401_F24 In pDisposizione10.GetRecord40_1()
			xTot += xDisp401.ImportoCreditoCompensato
		Next
		Return xTot
	End Function

	''' <summary>
	''' Builds one M record. The first ten fields take 92 characters, the reference-person block 195
	''' in both branches, the address and padding block 1453, the payment block 68 in every branch
	''' and the tail 90: 1898 in all before joining. A result other than 1900 long is logged and an
	''' empty string is returned, which CreaTestoEntratel treats as a failure.
	''' </summary>
	Public Overloads Function CreaTestoM(ByVal pTipo As eTipoF24Entratel, ByVal pProgressivo As Integer, ByRef pRecordM As CFileF24Entratel_M, pGruppoLog As String) As String
		Dim xListaCampi As New List(Of String)
		Dim xFinale As String
		Dim xRiferimento As CAnagrafica
		Dim xIndirizzo As CIndirizzo
		' For intermediary files, the reference person is the condominium's fiscal representative.
		' Otherwise it is the file's supplier, but only when its tax code differs from the
		' condominium's, ignoring case. In every other case xRiferimento stays Nothing and the
		' blank branch is written.
		If pTipo = eTipoF24Entratel.Intermediario Then
			xRiferimento = pRecordM.Condominio.LinkRappresentanteFiscale.LinkAnagrafica
		Else
			'ANAGRAFICA PER EVENTUALI DEBITI DI TERZI
			If AssignedAndSet(pRecordM.FileEntratel.Fornitore) Then
				If pRecordM.FileEntratel.Fornitore.CodiceFiscale.ToLower <> pRecordM.Condominio.CodiceFiscale.ToLower Then
					xRiferimento = pRecordM.FileEntratel.Fornitore
				End If
			End If
		End If
		With xListaCampi
			.Add("M")
			.Add(Txt_Fill(pRecordM.Condominio.CodiceFiscale, , 16))
			.Add(Txt_Fill(pProgressivo, "0", 8, True))
			.Add(New String(" "c, 3))
			.Add(New String(" "c, 25))
			.Add(New String(" "c, 20))
			.Add(New String(" "c, 16))
			.Add(" ")
			.Add("E")
			.Add("0")

			' Both branches add 195 characters. Filled: 1 + 16 + 1 + 24 + 20 + 1 + 8 + 40 + 2 + 40
			' + 2 + 5 + 35. Blank: 1 + 16 + 1 + 45 + 8 + 84 + 5 + 35.
			If AssignedAndSet(xRiferimento) Then
				.Add("1")
				.Add(Txt_Fill(xRiferimento.CodiceFiscale, , 16))
				.Add("1")
				.Add(Txt_Fill(xRiferimento.Cognome, , 24))
				.Add(Txt_Fill(xRiferimento.Nome, , 20))
				.Add(GetGenere(xRiferimento))
				' The birth date is formatted without separators and padded with zeros to 8.
				.Add(Txt_Fill(FormattaData(xRiferimento.DataNascita, eTipoFormatoData.eFTD_LungaNoSimboli), "0", 8))
				.Add(Txt_Fill(xRiferimento.LuogoNascita.Trim, , 40))
				.Add(Txt_Fill(xRiferimento.ProvinciaNascita.Trim, , 2))
				.Add(New String(" "c, 40))
				.Add(New String(" "c, 2))
				.Add(New String("0"c, 5))
				.Add(New String(" "c, 35))
			Else
				.Add("0")
				.Add(New String(" "c, 16))
				.Add("0")
				.Add(New String(" "c, 45))
				.Add(New String("0"c, 8))
				.Add(New String(" "c, 84))
				.Add(New String("0"c, 5))
				.Add(New String(" "c, 35))
			End If

			' Only the condominium's first address is used, and its CAP is zero-padded to 5.
			xIndirizzo = DirectCast(pRecordM.Condominio.Indirizzi(0), CIndirizzo)
			.Add(Txt_Fill(xIndirizzo.Comune, , 40))
			.Add(Txt_Fill(xIndirizzo.Provincia, , 2))
			.Add(Txt_Fill(xIndirizzo.CAP, "0", 5, True))
			.Add(Txt_Fill(xIndirizzo.Indirizzo & " " & xIndirizzo.NumeroCivico, , 35))
			.Add(New String(" "c, 12))
			.Add(New String(" "c, 56))
			.Add(New String(" "c, 44))
			.Add(New String("0"c, 8))
			.Add(" ")
			.Add(New String(" "c, 27))
			.Add(Txt_Fill(pRecordM.Condominio.SysDescrizioneBreve, , 55))
			.Add(New String(" "c, 18))
			.Add(New String(" "c, 1150))
		End With
		' Net amount = debits − compensated credits. Only a non-zero net writes the IBAN; at zero,
		' both the 27-character IBAN slot and the 41-character block are blank.
		Dim xNettoDaPagare As Decimal = GetSaldoTotaleADebito(pRecordM) - GetSaldoTotaleCompensato(pRecordM)
		Dim xIBANPulitoNettoDaVersare As String
		If xNettoDaPagare <> 0 Then
			If pRecordM.ContoCorrente.IBAN <> "" Then
				pRecordM.ContoCorrente.CalcolaIBANRipulito(xIBANPulitoNettoDaVersare)
				xListaCampi.Add(Txt_Fill(xIBANPulitoNettoDaVersare, , 27))
			Else
				xListaCampi.Add(New String(" "c, 27))
			End If
			' For intermediary files, the 41 characters hold the code 14 and the condominium's tax
			' code. They then hold either ABI, CAB, account number and CIN (5 + 5 + 12 + 1) when
			' the account has no IBAN, or 23 blanks when it has one. For taxpayer files all 41 are
			' blank.
			If pTipo = eTipoF24Entratel.Intermediario Then
				xListaCampi.Add("14")
				xListaCampi.Add(Txt_Fill(pRecordM.Condominio.CodiceFiscale, , 16))
				If pRecordM.ContoCorrente.IBAN = "" Then
					xListaCampi.Add(Txt_Fill(pRecordM.ContoCorrente.LinkFiliale.LinkBanca.ABI, "0"c, 5, True))
					xListaCampi.Add(Txt_Fill(pRecordM.ContoCorrente.LinkFiliale.CAB, "0"c, 5, True))
					xListaCampi.Add(Txt_Fill(pRecordM.ContoCorrente.Numero, "0"c, 12, True))
					xListaCampi.Add(Txt_Fill(pRecordM.ContoCorrente.CIN, , 1))
				Else
					xListaCampi.Add(New String(" "c, 23))
				End If
			Else
				xListaCampi.Add(New String(" "c, 41))
			End If

		Else
			xListaCampi.Add(New String(" "c, 27))
			xListaCampi.Add(New String(" "c, 41))
		End If
		' The tail is 60 + 4 + 15 + 10 + 1 = 90 characters: the net amount has two decimals and is
		' space-padded to 15, and the date is written as dd-MM-yyyy.
		xListaCampi.Add(New String(" "c, 60))
		xListaCampi.Add("EURO")
		xListaCampi.Add(Txt_Fill(FormattaNumero(xNettoDaPagare, 2, True), " ", 15))
		xListaCampi.Add(Txt_Fill(Format(pRecordM.DataVersamento, "dd-MM-yyyy"), , 10))
		xListaCampi.Add("A")

		' The joined fields must total 1900 characters. Since they sum to 1898, the check holds
		' only when Txt_CreaStringaSeparata adds exactly two characters and every Txt_Fill keeps
		' its stated width.
		xFinale = Txt_CreaStringaSeparata("", xListaCampi, " ", vbCrLf, "  ")
		If xFinale.Length <> 1900 Then
			LOG_AggiungiMessaggio(LOG, New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Record A lungo " & xFinale.Length & "!", pGruppoLog))
			Return ""
		End If
		Return FixTestoPerFile(xFinale)
	End Function
	''' <summary>
	''' Counts the 10 records of all M groups of a file. This equals the number of V records
	''' written, since CreaTestoEntratel writes one V per 10 record, and the Z record uses it.
	''' </summary>
	Public Function GetNumeroRecordV(ByRef pFileEntratel As CFileF24Entratel) As Integer
		Dim xTotRecordV% = 0
		For Each xRecM As CFileF24Entratel_M In pFileEntratel.ListaRecordM
			xTotRecordV += xRecM.Disposizioni10.Count
		Next
		Return xTotRecordV
	End Function

	''' <summary>
	''' Always adds 177 characters. The filled branch is 24 + 20 + 1 + 8 + 40 + 2 + 77 + 5; the
	''' empty branch is 45 + 8 + 119 + 5.
	''' </summary>
	''' <summary>
	''' The gender field of the F24 file's records: blank unless LinkSesso is 1 (M) or 2 (F).
	''' </summary>
	Private Function GetGenere(pAnagrafica As CAnagrafica) As String
		If AssignedAndSet(pAnagrafica.LinkSesso) Then
			If pAnagrafica.LinkSesso.Valore = 2 Then
				Return "F"
			ElseIf pAnagrafica.LinkSesso.Valore = 1 Then
				Return "M"
			End If
		End If
		Return " "
	End Function

	''' <summary>
	''' Appends the natural-person block of the A record. It is called with Nothing when the
	''' supplier is not a natural person, so the block is blank but keeps its width. Always returns
	''' True.
	''' </summary>
	Private Function CreaTestaEntratel_FornitorePersonaFisica(ByRef pAnagrafica As CAnagrafica, ByRef pCampi As List(Of String)) As Boolean
		With pCampi
			If AssignedAndSet(pAnagrafica) Then
				.Add(Txt_Fill(pAnagrafica.Cognome, , 24))
				.Add(Txt_Fill(pAnagrafica.Nome, , 20))
				.Add(GetGenere(pAnagrafica))
				.Add(Txt_Fill(FormattaData(pAnagrafica.DataNascita, eTipoFormatoData.eFTD_LungaNoSimboli), "0", 8))
				.Add(Txt_Fill(pAnagrafica.LuogoNascita.Trim, , 40))
				.Add(Txt_Fill(pAnagrafica.ProvinciaNascita.Trim, , 2))
				.Add(New String(" "c, 77))
				.Add(New String("0"c, 5))
			Else
				.Add(New String(" "c, 45))
				.Add(New String("0"c, 8))
				.Add(New String(" "c, 119))
				.Add(New String("0"c, 5))
			End If
		End With
		Return True
	End Function
	''' <summary>
	''' Legal-person counterpart: 60 + 77 + 5 + 77 + 5 = 224 characters when filled and 137 + 5 + 77
	''' + 5 = 224 when blank. The A record therefore has the same length whichever block is filled.
	''' Always returns True.
	''' </summary>
	Private Function CreaTestaEntratel_FornitorePersonaGiuridica(ByRef pAnagrafica As CAnagrafica, ByRef pCampi As List(Of String)) As Boolean
		With pCampi
			If AssignedAndSet(pAnagrafica) Then
				.Add(Txt_Fill(pAnagrafica.RagioneSociale, , 60))
				.Add(New String(" "c, 77))
				.Add(New String("0"c, 5))
				.Add(New String(" "c, 77))
				.Add(New String("0"c, 5))
			Else
				.Add(New String(" "c, 137))
				.Add(New String("0"c, 5))
				.Add(New String(" "c, 77))
				.Add(New String("0"c, 5))
			End If
		End With
		Return True
	End Function
	''' <summary>
	''' Builds a file's A record. IsPersonaFisicaFiscale chooses the code written before the
	''' supplier's tax code and which of the two person blocks is filled; the other is written
	''' blank. The fields sum to 1898, and the same 1900-length check as in CreaTestoM applies.
	''' Fornitore is dereferenced here, and CreaTestoEntratel checks it is set before calling.
	''' </summary>
	Public Overloads Function CreaTestaEntratel(ByVal pTipo As eTipoF24Entratel, ByVal pFileEntratel As CFileF24Entratel, pGruppoLog As String) As String
		Dim xCampi As New List(Of String)
		Dim xFinale As String

		With xCampi
			.Add("A")
			.Add(New String(" "c, 14))
			.Add("F24A0")
			If pFileEntratel.Fornitore.IsPersonaFisicaFiscale() Then
				.Add("04")
				.Add(Txt_Fill(pFileEntratel.Fornitore.CodiceFiscale, , 16))
				CreaTestaEntratel_FornitorePersonaFisica(pFileEntratel.Fornitore, xCampi)
				CreaTestaEntratel_FornitorePersonaGiuridica(Nothing, xCampi)
			Else
				.Add("14")
				.Add(Txt_Fill(pFileEntratel.Fornitore.CodiceFiscale, , 16))
				CreaTestaEntratel_FornitorePersonaFisica(Nothing, xCampi)
				CreaTestaEntratel_FornitorePersonaGiuridica(pFileEntratel.Fornitore, xCampi)
			End If
			If pTipo = eTipoF24Entratel.Intermediario Then
				.Add("E")
			Else
				.Add(" ")
			End If
			.Add(New String(" "c, 81))
			.Add("001")
			' The number of M records in this file, zero-padded to 3.
			.Add(Txt_Fill(pFileEntratel.ListaRecordM.Count, "0", 3, True))
			.Add(New String(" "c, 100))
			.Add(New String(" "c, 1270))
			.Add("A")
		End With
		xFinale = Txt_CreaStringaSeparata("", xCampi, " ", vbCrLf, "  ")
		If xFinale.Length <> 1900 Then
			LOG_AggiungiMessaggio(LOG, New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Record A lungo " & xFinale.Length & "!", pGruppoLog))
			Return ""
		End If
		Return FixTestoPerFile(xFinale)
	End Function
	''' <summary>
	''' Builds the Z record: 1 + 14 + 9 + 9 + 1864 + 1 = 1898 field characters, with the V and M
	''' counts zero-padded to 9. A result not 1900 long is logged and an empty string is returned.
	''' </summary>
	Public Overloads Function CreaCodaEntratel(ByVal pTipo As eTipoF24Entratel, ByRef pFileEntratel As CFileF24Entratel, pGruppoLog As String) As String
		Dim xCampi As New List(Of String)
		Dim xFinale As String
		With xCampi
			.Add("Z")
			.Add(New String(" "c, 14))
			.Add(Txt_Fill(GetNumeroRecordV(pFileEntratel), "0"c, 9, True))
			.Add(Txt_Fill(pFileEntratel.ListaRecordM.Count, "0"c, 9, True))
			.Add(New String(" "c, 1864))
			.Add("A")
		End With
		xFinale = Txt_CreaStringaSeparata("", xCampi, " ", vbCrLf, "  ")
		If xFinale.Length <> 1900 Then
			LOG_AggiungiMessaggio(LOG, New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Record Z lungo " & xFinale.Length & "!", pGruppoLog))
			Return ""
		End If
		Return FixTestoPerFile(xFinale)
	End Function
	Friend Overrides Sub SetState(vValue As PerState)
		MyBase.SetState(vValue)

	End Sub

	''' <summary>
	''' The chosen F24. SelezionaF24 fills it, OrdinaF24PerId reloads it sorted, and PreparaIDati,
	''' RecuperaDati and GetF24Scelti read or rebuild it.
	''' </summary>
	Private fCollF24Scelti As CPerCollection
	''' <summary>
	''' Reads go through GetF24Scelti, which may rebuild the collection from saved 10 records;
	''' writes set the field directly.
	''' </summary>
	Public Property F24Scelti() As CPerCollection
		Get
			Return GetF24Scelti()
		End Get
		Set(value As CPerCollection)
			fCollF24Scelti = value
		End Set
	End Property
	''' <summary>
	''' Uses Descrizione when set. Otherwise it joins F24, the content description and the base name
	''' with " - ". A positive maximum truncates the result; zero or less leaves it whole.
	''' </summary>
	Public Overrides Function SuggerisciNomeFile(Sender As Object, Optional pLunghezzaMassimaNome As Integer = 0) As String
		Dim xMemo As String = ""
		If Descrizione <> "" Then
			xMemo = Txt_ConcatenaStringa(xMemo, Descrizione, " - ")
		Else
			xMemo = "F24"
			xMemo = Txt_ConcatenaStringa(xMemo, SuggerisciDescrizioneContenuto, " - ")
			xMemo = Txt_ConcatenaStringa(xMemo, MyBase.SuggerisciNomeFile(Sender), " - ")
		End If
		If pLunghezzaMassimaNome > 0 Then
			xMemo = Txt_Tronca(xMemo, pLunghezzaMassimaNome)
		End If
		Return xMemo
	End Function

	''' <summary>
	''' Sum of GetTotaleVersato over all payment dispositions.
	''' </summary>
	Public Function GetTotaleVersato() As Decimal
		Dim xTot As Decimal = 0
		For Each xDisp As CDisposizionePagamentoF24 In Disposizioni
			xTot += xDisp.GetTotaleVersato
		Next
		Return xTot
	End Function

	''' <summary>
	''' Distinct condominiums across every 10 record of every disposition; Contains keeps each one
	''' from being added twice.
	''' </summary>
	Public Function GetCondomini() As CPerCollection
		Dim xRit As New CPerCollection(GetType(CCondominio), Nothing, Nothing)
		For Each xDisp10 As CDisposizionePagamentoF24 In Disposizioni
			For Each xDisp401 As CDisposizione10_F24 In xDisp10.Disposizioni10
				If Not xRit.Contains(xDisp401.LinkF24.LinkCondominio) Then
					xRit.AggiungiNuovo(xDisp401.LinkF24.LinkCondominio)
				End If
			Next
		Next
		Return xRit
	End Function

	''' <summary>
	''' Holds the total and, only when exactly one condominium is involved, its code. The order of
	''' the two depends on IsQuatenex.
	''' </summary>
	Private Function SuggerisciDescrizioneContenuto() As String
		Dim xTot As Decimal
		xTot = GetTotaleVersato()
		Dim xCondomini As CPerCollection = GetCondomini()
		Dim xRit As String = ""
		' In both branches a zero total is left out, and the code is added only for a single
		' condominium. With IsQuatenex the total is joined with a space; otherwise it is joined
		' with ", ".
		If MainInstaller.AnagraficaStudio.IsQuatenex Then
			If xCondomini.Count = 1 Then
				Dim xCondo As CCondominio
				xCondo = DirectCast(xCondomini(0), CCondominio)
				xRit = Txt_ConcatenaStringa(xRit, xCondo.Codice, " - ")
			End If
			If xTot <> 0 Then
				xRit = Txt_ConcatenaStringa(xRit, GlobParametriInternazionali.SimboloValuta & " " &
										FixValutaTestuale(FormattaNumero(xTot, 2, False), ",", "."), " ")
			End If
		Else
			If xTot <> 0 Then
				xRit = Txt_ConcatenaStringa(xRit, GlobParametriInternazionali.SimboloValuta & " " &
										FixValutaTestuale(FormattaNumero(xTot, 2, False), ",", "."), ", ")
			End If
			If xCondomini.Count = 1 Then
				Dim xCondo As CCondominio
				xCondo = DirectCast(xCondomini(0), CCondominio)
				xRit = Txt_ConcatenaStringa(xRit, xCondo.Codice, " - ")
			End If
		End If
		Return xRit
	End Function

	''' <summary>
	''' Only IN flows get a short description, their suggested file name. For other types the
	''' function ends without Return, so it yields Nothing.
	''' </summary>
	Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
		If LinkTipo.Valore = "IN" Then
			Return SuggerisciNomeFile(Me)
		End If
	End Function

	''' <summary>
	''' After the base read, at least one acceptance result is made to exist before parsing.
	''' </summary>
	Public Overrides Function LeggiDati(vString As String) As Boolean
		If MyBase.LeggiDati(vString) Then
			If EsitiAccettazione.Count = 0 Then
				EsitiAccettazione.AggiungiNuovo()
			End If
			Dim xEsito As CEsitoAccettazioneF24
			xEsito = DirectCast(EsitiAccettazione(0), CEsitoAccettazioneF24)
			Dim xPos As Integer
			xPos = vString.IndexOf(" A4")

			' When " A4" occurs after the start, the text is cut to begin one character before
			' that marker: for a match at index 10, the first 9 characters are removed. Each piece
			' split on " A4" goes to the result at the same index, which is created when missing.
			If xPos > 0 Then vString = vString.Remove(0, xPos - 1)
			Dim xElencoEsiti As List(Of String)
			xElencoEsiti = SplitInList(vString, " A4")
			For I = 0 To xElencoEsiti.Count - 1
				If EsitiAccettazione.Count = I Then
					xEsito = DirectCast(EsitiAccettazione.AggiungiNuovo, CEsitoAccettazioneF24)
				Else
					xEsito = DirectCast(EsitiAccettazione(I), CEsitoAccettazioneF24)
				End If
				xEsito.LeggiDati(xElencoEsiti.GetRange(I, 1))
			Next
			Return True
		End If
		Return False
	End Function
	Public Function GetF24Scelti() As CPerCollection
		' A flow read again from the archive: its F24 are those of its 10 records, as PreparaIDati collects them.
		If Not Assigned(fCollF24Scelti) AndAlso Id <> 0 AndAlso Disposizioni.Count > 0 Then
			fCollF24Scelti = New CPerCollection(True, Me)
			fCollF24Scelti.ClasseElementi = GetType(CF24)
			For Each xDisp10 As CDisposizionePagamentoF24 In Disposizioni
				For Each xRecDisp10 As CDisposizione10_F24 In xDisp10.Disposizioni10
					fCollF24Scelti.AggiungiNuovo(xRecDisp10.LinkF24)
				Next
			Next
		End If
		' Returns Nothing when nothing was chosen and the flow is new or has no dispositions.
		Return fCollF24Scelti
	End Function

	''' <summary>
	''' Adds the two file procedures, which share CreaFilePossibile as their enabled check.
	''' </summary>
	Friend Overrides Sub DoLoadProcedure(Sender As Object)
		MyBase.DoLoadProcedure(Sender)
		Dim xColl As CPerProcedureList
		xColl = DirectCast(Sender, CPerProcedureList)
		If Assigned(xColl) Then
			Dim xProc As New CPerProcedura(Me)
			xProc.Nome = "Crea file CBI"
			xProc.EventManager.OnEvent = AddressOf CreaFile
			xProc.EventManager.OnEnabled = AddressOf CreaFilePossibile
			xColl.Add(xProc)
			xProc = New CPerProcedura(Me)
			xProc.Nome = "Crea file Entratel"
			xProc.EventManager.OnEvent = AddressOf ChiediTipoECreaFileEntratel
			xProc.EventManager.OnEnabled = AddressOf CreaFilePossibile
			xColl.Add(xProc)
		End If
	End Sub
	''' <summary>
	''' Reloads the chosen F24 from the database sorted by Id, so PreparaIDati groups them in a
	''' stable order. For chosen Ids 12, 5 and 9, an IN filter over those Ids reloads them as 5, 9,
	''' 12. A single F24 is not reloaded. Returns False only when nothing was ever chosen, which
	''' stops PreparaIDati.
	''' </summary>
	Private Function OrdinaF24PerId() As Boolean
		If Assigned(fCollF24Scelti) Then
			If fCollF24Scelti.Count > 1 Then
				Dim xIdS As String
				fCollF24Scelti.ClasseElementi = GetType(CF24)
				xIdS = fCollF24Scelti.ListaValoriSeparati("Id", False, "", "", False, ", ")
				xIdS = "(" & xIdS & ")"

				Dim xFiltro As CPerFiltro
				' An existing filter named IdS gets the new list as its value; otherwise a new one
				' is added. ID ordering is added only when no ordering exists.
				xFiltro = fCollF24Scelti.ListaCondizioni.TrovaPerNome("IdS")
				If Not Assigned(xFiltro) Then
					xFiltro = fCollF24Scelti.ListaCondizioni.AggiungiFiltro("", "id", " IN ", xIdS)
				Else
					xFiltro.Valore = xIdS
				End If
				If fCollF24Scelti.ListaOrdinamenti.Count = 0 Then
					fCollF24Scelti.ListaOrdinamenti.Add("ID")
				End If

				fCollF24Scelti.Carica()
			End If
			Return True
		Else
			Return False
		End If

	End Function

	''' <summary>
	''' Writes the bank flow; ES flows are skipped. The ABIs of the appoggio account, the appoggio
	''' branch and each disposition's branch are lower-cased, zero-padded to 5, deduplicated and
	''' passed for the suggested file name. These links are read as they stand before CreaTesto runs
	''' below.
	''' </summary>
	Public Sub CreaFile(Sender As Object)
		If LinkTipo.Valore = "ES" Then Exit Sub
		Dim xFolder As String = SuggerisciCartella()
		Dim xListaABI As New List(Of String)
		Dim xABIIterazione As String
		If AssignedAndSet(LinkTempConto) Then
			xABIIterazione = Txt_Fill(LinkTempConto.LinkFiliale.LinkBanca.ABI.ToLower, "0", 5, True)
			If Not xListaABI.Contains(xABIIterazione) Then
				xListaABI.Add(xABIIterazione)
			End If
		End If
		If AssignedAndSet(LinkFilialeAppoggio) Then
			xABIIterazione = Txt_Fill(LinkFilialeAppoggio.LinkBanca.ABI.ToLower, "0", 5, True)
			If Not xListaABI.Contains(xABIIterazione) Then
				xListaABI.Add(xABIIterazione)
			End If
		End If
		Dim xProc As CDisposizionePagamentoF24
		For Each xProc In Disposizioni
			If AssignedAndSet(xProc.LinkFiliale) Then
				xABIIterazione = Txt_Fill(xProc.LinkFiliale.LinkBanca.ABI.ToLower, "0", 5, True)
				If Not xListaABI.Contains(xABIIterazione) Then
					xListaABI.Add(xABIIterazione)
				End If
			End If
		Next
		Dim xDialog As New SaveFileDialog
		xDialog.InitialDirectory = xFolder
		xDialog.Filter = "Flussi F24 telematici|*.txt|Tutti i file|*.*"
		xDialog.DefaultExt = "txt"
		xDialog.FileName = FILE_FixNamePerBanca(SuggerisciNomeFile(Nothing), xListaABI)
		If xDialog.ShowDialog() = DialogResult.OK Then
			Dim xNomeFile As String = xDialog.FileName
			Dim xMemo As String
			Try
				' The existing file is deleted first. Then the text is built, the flow is saved if
				' it changed, and only a non-empty text is written in ASCII. Any exception is
				' shown, logged and ends the procedure.
				If My.Computer.FileSystem.FileExists(xNomeFile) Then
					My.Computer.FileSystem.DeleteFile(xNomeFile)
				End If
				xMemo = CreaTesto()
				' Saving happens before the empty-text check, so changes made by CreaTesto are
				' kept even when nothing is written.
				If Me.State <> PerState.psNoModificato Then
					Persisti(True, True, False, , False)
				End If
				If xMemo = "" Then
					MSMsgBox("Il file creato è vuoto, nessun dato da salvare...", Me, MsgBoxStyle.Exclamation)
					Exit Sub
				End If
				My.Computer.FileSystem.WriteAllText(xNomeFile, xMemo, False, System.Text.ASCIIEncoding.ASCII)
			Catch ex As Exception
				MSMsgBox("Errore nella creazione del file F24 telematico: " & vbNewLine & ex.Message, Me)
				MainController.ScriviLog(TipoLog.Errore, "CreaFile", ex.Message, ex.StackTrace, ex)
				Exit Sub
			End Try

			xMemo = "File creato correttamente in " & xNomeFile & vbNewLine & vbNewLine
			xMemo &= "Si desidera aprire la cartella di destinazione?"
			If MSMsgBox(xMemo, Me, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
				MSShell_ApriCartella(My.Computer.FileSystem.GetParentPath(xNomeFile))
			End If
		End If
	End Sub

	''' <summary>
	''' Writes the Entratel files built by CreaTestoEntratel. With one file the user picks its name;
	''' with several the user picks a folder, and each file is named from the flow Id, the type and
	''' the file's Identificativo, with the .f24 extension. With none, nothing is written. Each file
	''' is written only when FILE_Delete returns True for its path.
	''' </summary>
	Public Sub CreaFileEntratel(ByVal pTipo As eTipoF24Entratel, ByRef pIntermediario As CAnagrafica)
		If LinkTipo.Valore = "ES" Then Exit Sub
		'- contribuente
		' - Tag A contiene flag intermediario = VUOTO
		' - Tag A contiene i dati contribuente
		' - Tag M contiene dati contribuente
		'- intermediario
		' - Tag A contiene flag intermediario = E
		' - Tag A contiene i dati dell'intermediario
		' - Tag M contiene i dati del contribuente
		Dim xStringa As String
		Try
			Dim xFolder As String = SuggerisciCartella()
			Dim xRitorno As List(Of CFileF24Entratel) = CreaTestoEntratel(pTipo, pIntermediario)
			If xRitorno.Count = 1 Then
				Dim xDialog As New SaveFileDialog
				xDialog.InitialDirectory = xFolder
				xDialog.Filter = "Flussi F24 telematici|*.f24|Tutti i file|*.*"
				xDialog.DefaultExt = "f24"
				xDialog.FileName = FILE_FixNamePerEntratel(pTipo & "_" & SuggerisciNomeFile(Nothing))
				If xDialog.ShowDialog() = DialogResult.OK Then
					If FILE_Delete(xDialog.FileName, xStringa) Then
						Dim xFileEntratel As CFileF24Entratel
						xFileEntratel = xRitorno(0)
						My.Computer.FileSystem.WriteAllText(xDialog.FileName, xFileEntratel.Testo, False, System.Text.ASCIIEncoding.ASCII)
						If MSMsgBox("File creato correttamente in " & vbNewLine & xDialog.FileName & vbNewLine & vbNewLine &
					   "Si desidera aprire la cartella di destinazione?", Me, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
							MSShell_ApriCartella(My.Computer.FileSystem.GetParentPath(xDialog.FileName))
						End If
					End If
				End If
			ElseIf xRitorno.Count > 0 Then
				Dim xDialog As New FolderBrowserDialog
				xDialog.SelectedPath = xFolder
				xDialog.Description = "Indicare la cartella dove salvare i " & xRitorno.Count & " creati"
				If xDialog.ShowDialog() = DialogResult.OK Then
					xFolder = xDialog.SelectedPath
					Dim xFileEntratel As CFileF24Entratel
					Dim xFileName As String
					For Each xFileEntratel In xRitorno
						xFileName = FILE_FixNamePerEntratel(Id & "-" & pTipo & "-" & xFileEntratel.Identificativo)
						If FILE_Delete(xFolder & "\" & xFileName & ".f24", xStringa) Then
							My.Computer.FileSystem.WriteAllText(xFolder & "\" & xFileName & ".f24", xFileEntratel.Testo, False, System.Text.ASCIIEncoding.ASCII)
						End If
					Next
					If MSMsgBox("File creati correttamente in " & xFolder & vbNewLine & vbNewLine &
					   "Si desidera aprire la cartella di destinazione?", Me, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
						MSShell_ApriCartella(xFolder)
					End If
				End If
			End If
		Catch ex As Exception
			MSMsgBox("Errore nella creazione del file F24 Entratel: " & vbNewLine & ex.Message, Me)
			MainController.ScriviLog(TipoLog.Errore, "CreaFile", ex.Message, ex.StackTrace, ex)
			Exit Sub
		End Try

	End Sub

	''' <summary>
	''' The procedure "Crea file Entratel": asks whether the file is sent by an intermediary (chosen
	''' among the studio's administrators, as the presentation data of the fiscal files name it) or by
	''' the taxpayer, then writes it.
	''' </summary>
	Public Sub ChiediTipoECreaFileEntratel(Sender As Object)
		' Cancel does nothing. Yes stops when no administrator, or one without a registry sheet,
		' is chosen.
		Select Case MSMsgBox("Il file Entratel viene inviato da un intermediario?" & vbNewLine & vbNewLine &
							 "Scegliere ""NO"" per crearlo come contribuente...", Me, MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel)
			Case MsgBoxResult.Yes
				Dim xAmministratore As CAmministratore = SelezionaAmministratore()
				If Not AssignedAndSet(xAmministratore) OrElse Not AssignedAndSet(xAmministratore.LinkAnagrafica) Then Exit Sub
				CreaFileEntratel(eTipoF24Entratel.Intermediario, xAmministratore.LinkAnagrafica)
			Case MsgBoxResult.No
				CreaFileEntratel(eTipoF24Entratel.Contribuente, Nothing)
		End Select
	End Sub

	''' <summary>
	''' Enabled only when the state is one of MainDB.StatiDiStasiDeiDati, the flow is saved (Id &gt;
	''' 0) and its type is IN or CANC. And evaluates every operand.
	''' </summary>
	Public Sub CreaFilePossibile(Sender As Object)
		With DirectCast(Sender, CPerProcedura)
			.Enabled = MainDB.StatiDiStasiDeiDati.Contains(CInt(State)) And Id > 0 And (LinkTipo.Valore = "IN" Or LinkTipo.Valore = "CANC")
		End With
	End Sub
	''' <summary>
	''' Lets the user choose F24 and loads them. Only unconfirmed F24 with a payment date from today
	''' on are listed. For IN, F24 already in a non-cancelled 10 record are left out; for other
	''' types, only F24 in a 10 record that is neither cancelled nor annulled are offered. Returns
	''' an empty string on success, otherwise the message to show.
	''' </summary>
	Public Function SelezionaF24(ByVal vSender As Object, ByVal vTipo As String) As String
		Dim xFiltri As New CPerCollection(True, Me, MainDB)
		'Non recupero quelli già inseriti in F24 non annullati
		Dim xTestoCond As String = ""
		Dim xCodiceSpesa As CColoneValoriGlobali
		xCodiceSpesa = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Descrizione", "Spesa")
		xFiltri.ListaCondizioni.AggiungiFiltro("", "confermato", " = ", "'N'")
		xFiltri.ListaCondizioni.AggiungiFiltro("", "Data_Versamento", " >= ", MainDB.SqlDate(Today.Date), "", True, " AND ", "", "data_versamento")
		If vTipo = "IN" Then
			xFiltri.ListaCondizioni.AggiungiFiltro("", "id", " NOT IN ", "(Select id_f24 from disposizionediecif24 where data_annullamento is null)")
		Else
			xTestoCond &= " (select id_f24 from disposizionedieciF24 where data_annullamento is null and id_annullato is null)"
			xFiltri.ListaCondizioni.AggiungiFiltro("", "id", " IN ", xTestoCond)
		End If
		If xFiltri.CaricaElementi(GetType(CF24), "F24 coinvolti") Then
			' ControllaPresenzaCodiceSia vets each tick, and the list starts with nothing
			' selected.
			xFiltri.EventManager.OnCheckCanSelectEvent = AddressOf ControllaPresenzaCodiceSia
			xFiltri.MultiSelezione = True
			xFiltri.StatoDiRicerca = True
			xFiltri.SetTuttiSelezionati(False)
			If xFiltri.Count = 0 Then
				Return "Nessun elemento trovato."
			End If
			' On confirmation the selected F24 become fCollF24Scelti, and the selection handler is
			' removed before RecuperaDati groups them.
			If CBool(MainController.CreaForm(xFiltri, , vSender, Application.OpenForms(0), , DirectCast(vSender, Control).FindForm(), Me)) Then
				xFiltri.StatoDiRicerca = False
				Me.fCollF24Scelti = xFiltri.Selezionati
				xFiltri.SetTuttiSelezionati(False, Me)
				xFiltri.EventManager.OnCheckCanSelectEvent = Nothing
			Else
				Return "Nessun elemento selezionato."
			End If
			If RecuperaDati(vTipo) Then
				Return ""
			Else
				Return "Errore di caricamento dati dei modelli F24"
			End If
		Else
			Return "Errore di caricamento dati dei modelli F24"
		End If
	End Function

	''' <summary>
	''' Selection check: every Erario line's account must pass DatiCompletiPerFlussoF24. The first
	''' failing line shows a message naming the condominium and refuses the F24; an F24 with no
	''' Erario lines is accepted.
	''' </summary>
	Public Function ControllaPresenzaCodiceSia(ByRef vSender As Object, ByRef vObject As Object) As Boolean
		Dim xF24 As CF24 = DirectCast(vObject, CF24)
		For Each xF24C As CF24_Erario_Dettaglio In xF24.Erario
			With xF24C.LinkContoEsercizio.LinkContoCondominio.LinkConto
				Dim xMostraAvviso As Boolean = True
				Dim xMotivo As String = ""
				If Not .DatiCompletiPerFlussoF24(xMostraAvviso, xMotivo) Then
					MSMsgBox("Impossibile generare il flusso per l'F24 relativo a " & xF24.LinkCondominio.SysDescrizioneBreve, , MsgBoxStyle.Exclamation)
					Return False
				End If
			End With
		Next
		Return True
	End Function

	''' <summary>
	''' Prepara i dati per il flusso, se già presenti nel database recupera e raggruppa, altrimenti li carica
	''' </summary>
	''' <returns>True se andato a buon fine, false altrimenti</returns>
	''' <remarks></remarks>
	Public Function PreparaIDati(ByVal vRicaricaDaDisposizioni10 As Boolean, ByVal vSplittaDatiPerOgniConto As Boolean) As Boolean
		Dim xDataVersamento As Date, xErrori As Boolean = False
		' Selection mode: every chosen F24 without a payment date gets one. The date is asked at
		' most once and reused for all such F24. Cancelling (MinValue) or a failed save of
		' Data_Versamento returns False, possibly after earlier F24 were already updated.
		If Not vRicaricaDaDisposizioni10 Then
			'Saldo modelli F24 per andare a inserire la data di pagamento se non inserita
			For Each xF24Scelto As CF24 In F24Scelti
				If xF24Scelto.DataVersamento = Date.MinValue Then
					If xDataVersamento = Date.MinValue Then
						xDataVersamento = (New frmChiediData).Mostra("FLUSSO F24", "Data del pagamento", "Indicare la data di pagamento del modello")
					End If
					If xDataVersamento = Date.MinValue Then
						xErrori = True
						Exit For
					Else
						xF24Scelto.DataVersamento = xDataVersamento
						If xF24Scelto.getCampo("Data_Versamento").SelfUpdate(False) <> SqlRisultato.srSuccesso Then
							xErrori = True
							Exit For
						End If
					End If
				End If
			Next
			If xErrori Then Return False
		Else
			' Reload mode: the F24 of the existing 10 records are added to fCollF24Scelti. Then
			' all dispositions are deleted and the collection is cleared, so they are regrouped
			' from scratch.
			If Not Assigned(fCollF24Scelti) Then
				fCollF24Scelti = New CPerCollection(True, Me)
				fCollF24Scelti.ClasseElementi = GetType(CF24)
			End If
			For Each xDisp10 As CDisposizionePagamentoF24 In Disposizioni
				For Each xRecDisp10 As CDisposizione10_F24 In xDisp10.Disposizioni10
					fCollF24Scelti.AggiungiNuovo(xRecDisp10.LinkF24)
				Next
			Next
			If Disposizioni.CancellaTutti(True, True, False, Nothing) = SqlRisultato.srErroreGenerico Then
				Return False
			End If
			Disposizioni.Clear()
		End If
		If Not OrdinaF24PerId() Then Return False
		Dim xDisp As CDisposizionePagamentoF24 = Nothing
		Dim xF24 As CF24
		Dim xIBAN As String
		' Groups the F24, now sorted by Id, into one payment disposition per key: the cleaned IBAN
		' when splitting per account, otherwise the bank ABI. For F24 on banks with ABI a, b, a,
		' two dispositions are created, and the first receives the first and third F24. A failed
		' RecuperaDati on a disposition returns False at once.
		Dim xCollId As New Dictionary(Of String, CDisposizionePagamentoF24)
		For I = 0 To fCollF24Scelti.Count - 1
			xF24 = DirectCast(fCollF24Scelti(I), CF24)
			If vSplittaDatiPerOgniConto Then
				xIBAN = xF24.LinkPonteCC.LinkConto.GetIBANPulito
			Else
				xIBAN = xF24.LinkPonteCC.LinkConto.LinkFiliale.LinkBanca.ABI
			End If
			If xCollId.ContainsKey(xIBAN) Then
				xDisp = xCollId(xIBAN)
			Else
				xDisp = Nothing
			End If
			If Not Assigned(xDisp) Then
				xDisp = DirectCast(Disposizioni.AggiungiNuovo(), CDisposizionePagamentoF24)
				xCollId.Add(xIBAN, xDisp)
			End If
			If Assigned(xDisp) Then
				If Not xDisp.RecuperaDati(xF24) Then
					Return False
				End If
			End If
		Next
		' In reload mode the rebuilt flow is persisted with ForzaPersistenza switched on just for
		' this call.
		If vRicaricaDaDisposizioni10 Then
			ForzaPersistenza = True
			Persisti(True, False)
			ForzaPersistenza = False
		End If
		Return True
	End Function

	''' <summary>
	''' Regroups the 10 records of the given dispositions by the full account of their first 50/1
	''' detail. The first 10 record of each account clones its disposition with the 10 records
	''' cleared, and later ones join that clone. 10 records without 50/1 details are left out.
	''' Returns the concatenated text of the clones, which are also added to Disposizioni.
	''' </summary>
	Public Function SplittaPerOgniConto(vColl As CPerDetails) As String
		Dim xDisp50 As CDisposizionePagamentoF24
		Dim xDisp10 As CDisposizione10_F24
		Dim xColl As CPerDetails
		Dim xCollId As New Dictionary(Of String, CDisposizionePagamentoF24)
		For Each xDisp50 In vColl
			For Each xDisp10 In xDisp50.Disposizioni10
				xColl = xDisp10.ElencoDettagli.TrovaDalNome("Disposizione 50/1 F24")
				If xColl.Count > 0 Then
					Dim xCondominio As String
					Dim xDisp As CDisposizionePagamentoF24
					xCondominio = DirectCast(xColl(0), CDisposizione501_F24).CalcolaContoCompleto
					If xCollId.ContainsKey(xCondominio) Then
						xDisp = xCollId(xCondominio)
					Else
						xDisp = New CDisposizionePagamentoF24
						xDisp50.Clona(False, xDisp)
						xDisp.Disposizioni10.Clear()
						xCollId.Add(xCondominio, xDisp)
					End If
					xDisp.Disposizioni10.AggiungiNuovo(xDisp10)
				End If
			Next
		Next
		Dim xRitorno As String = ""
		Dim xKV As KeyValuePair(Of String, CDisposizionePagamentoF24)
		For Each xKV In xCollId
			xRitorno &= xKV.Value.CreaTesto
			Disposizioni.AggiungiNuovo(xKV.Value)
		Next
		Return xRitorno
	End Function
	''' <summary>
	''' For IN, PreparaIDati regroups, reloading from 10 records when dispositions already exist.
	''' For CANC, one revocation is built for each chosen accepted 10 record. With F24 chosen, every
	''' type other than IN returns True. With none chosen, or after a CMsFlussoException, the
	''' function ends without Return and yields False. Other exceptions, including the one raised
	''' when fCollF24Scelti is Nothing, are logged and rethrown.
	''' </summary>
	Public Function RecuperaDati(vTipo As String) As Boolean
		Try
			If fCollF24Scelti.Count > 0 Then
				If vTipo = "IN" Then
					Return PreparaIDati(Disposizioni.Count > 0, False)
				ElseIf vTipo = "CANC" Then
					Dim xRevoca As CRevocaF24
					Dim xDisposizione10 As CDisposizione10_F24
					For I = 0 To fCollDisposizioni10AccettateScelte.Count - 1
						xRevoca = New CRevocaF24
						xDisposizione10 = DirectCast(fCollDisposizioni10AccettateScelte(I), CDisposizione10_F24)
						xRevoca.RecuperaDati(xDisposizione10)
						Revoche.AggiungiNuovo(xRevoca)
					Next
				End If
				Return True
			End If
		Catch ex As Exception
			If IsClass(ex, GetType(CMsFlussoException)) Then
				MSMsgBox("Errore! " & ex.Message & " Verificare la completezza dei dati di c/c coinvolti.", Me)
			Else
				MainController.ScriviLog(TipoLog.Errore, "FlussoF24 RecuperaDati", "Errore nel ciclo di recupero", "", ex)
				Throw ex
			End If
		End Try
	End Function

	''' <summary>
	''' Each detail collection below is returned after ElencoDettagli.Carica is called with its
	''' backing field and element type, on every read.
	''' </summary>
	Private fCollEsitiAccettazione As CPerDetails
	Public Function getEsitiAccettazione() As CPerDetails
		ElencoDettagli.Carica(fCollEsitiAccettazione, GetType(CEsitoAccettazioneF24))
		Return fCollEsitiAccettazione
	End Function
	Public ReadOnly Property EsitiAccettazione As CPerDetails
		Get
			Return getEsitiAccettazione()
		End Get
	End Property

	Private fCollEsitiPagamento As CPerDetails
	Public Function getEsitiPagamento() As CPerDetails
		ElencoDettagli.Carica(fCollEsitiPagamento, GetType(CEsitoPagamentoF24))
		Return fCollEsitiPagamento
	End Function
	Public ReadOnly Property EsitiPagamento As CPerDetails
		Get
			Return getEsitiPagamento()
		End Get
	End Property

	Private fCollDisposizioni10AccettateScelte As CPerDetails
	Public Function getDisposizioni10AccettateScelte() As CPerDetails
		ElencoDettagli.Carica(fCollDisposizioni10AccettateScelte, GetType(CDisposizione10_F24))
		Return fCollDisposizioni10AccettateScelte
	End Function
	Public ReadOnly Property Disposizioni10AccettateScelte As CPerDetails
		Get
			Return getDisposizioni10AccettateScelte()
		End Get
	End Property

	Private fCollDisposizioni As CPerDetails
	Public Function getDisposizioni() As CPerDetails
		ElencoDettagli.Carica(fCollDisposizioni, GetType(CDisposizionePagamentoF24))
		Return fCollDisposizioni
	End Function
	Public ReadOnly Property Disposizioni As CPerDetails
		Get
			Return getDisposizioni()
		End Get
	End Property

	Private fCollReveca As CPerDetails
	Public Function getRevoche() As CPerDetails
		ElencoDettagli.Carica(fCollReveca, GetType(CRevocaF24))
		Return fCollReveca
	End Function
	Public ReadOnly Property Revoche As CPerDetails
		Get
			Return getRevoche()
		End Get
	End Property

	''' <summary>
	''' Returns the flow's single condominium, or Nothing when more than one is involved. With
	''' chosen F24, condominiums are compared by Id; otherwise only the first disposition's 10
	''' records are scanned, comparing by reference.
	''' </summary>
	Public Function GetCondominio() As CCondominio
		Dim xRitorno As CCondominio
		If Assigned(F24Scelti) Then
			For Each xF24 As CF24 In F24Scelti
				If Not AssignedAndSet(xRitorno) Then
					xRitorno = xF24.LinkCondominio
				Else
					If xRitorno.Id <> xF24.LinkCondominio.Id Then
						xRitorno = Nothing
						Exit For
					End If
				End If
			Next
		Else
			Dim xDisposizionePagamentoF24 As CDisposizionePagamentoF24
			xDisposizionePagamentoF24 = DirectCast(Disposizioni(0), CDisposizionePagamentoF24)
			For Each xDisposizione10 As CDisposizione10_F24 In xDisposizionePagamentoF24.Disposizioni10
				If Assigned(xRitorno) Then
					If xRitorno Is xDisposizione10.LinkF24.LinkCondominio Then
						Continue For
					Else
						xRitorno = Nothing
						Exit For
					End If
				Else
					xRitorno = xDisposizione10.LinkF24.LinkCondominio
				End If
			Next
		End If
		Return xRitorno
	End Function

	''' <summary>
	''' For IN flows, F24 are chosen when none are; otherwise the data is regrouped. A failure shows
	''' a message and stops before the base edit, and a successful base edit shows a confirmation.
	''' </summary>
	Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
		If LinkTipo.Valore = "IN" Then
			If Not Assigned(F24Scelti) Then
				Dim xRet As String
				xRet = SelezionaF24(vSender, LinkTipo.Valore)
				If xRet = "" Then
					'OK
				Else
					MSMsgBox(xRet, , MsgBoxStyle.Exclamation)
					Return False
				End If
			Else
				If Not RecuperaDati(LinkTipo.Valore) Then
					MSMsgBox("Errore nel recupero dei dati per F24", , )
					Return False
				End If
			End If
		End If
		If MyBase.RichiamaModificaModale(vSender, vCallerObject) Then
			MSMsgBox("Operazione correttamente eseguita", , MsgBoxStyle.Information)
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Registers the acceptance results and the payment dispositions as details, both joined on
	''' Id_Flusso = the flow's ID.
	''' </summary>
	Public Overrides Sub DoLoadDetails(vSender As Object)
		MyBase.DoLoadDetails(vSender)
		Dim xColl As CPerCollDetails
		xColl = DirectCast(vSender, CPerCollDetails)
		Dim xJoin As New CPerListaJoins
		xJoin.Add(New CPerJoin("Id_Flusso", getCampo("ID")))
		xColl.AggiungiDettagli(0, 1, GetType(CEsitoAccettazioneF24), xJoin, "Esiti", False)
		xJoin = New CPerListaJoins()
		xJoin.Add(New CPerJoin("Id_Flusso", getCampo("ID")))
		xColl.AggiungiDettagli(0, 0, GetType(CDisposizionePagamentoF24), xJoin, "Disposizioni", False)
	End Sub
	''' <summary>
	''' Only IN flows suggest a folder: the local FlussiF24 parameter when it is set and exists,
	''' otherwise the documents folder. Other types get an empty string.
	''' </summary>
	Public Overrides Function SuggerisciCartella() As String
		Dim xFolder As String = ""
		If LinkTipo.Valore = "IN" Then
			xFolder = MainInstaller.GetParametroLocale("Cartelle", "FlussiF24").ValorePath
			If xFolder = "" OrElse Not My.Computer.FileSystem.DirectoryExists(xFolder) Then
				xFolder = GetCartellaMyDocument()
			End If
		End If
		Return xFolder
	End Function

End Class
