' Imports two semicolon-separated CSV exports into the first building of the linked condominium.
' In both files a row whose first cell is "num" is a header that maps column names to indices, and
' a row whose first cell is numeric is data read through those indices. ImportaRegistroAnagrafe
' updates person records and the cadastral fields of property units, switching between the two by
' header. ImportaAnagraficheUI finds or creates stairs (via TrovaScala) and units, then hands each
' row to ImportaAnagraficaDaRigaUI. Each import keeps a warning flag, logs a summary, and clears
' its file path property only when no warning was raised.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Ionic.Zip

Partial Public Class CImportaDati_PIGC
	Inherits CGestoreImportaDati

	''' <summary>
	''' Legge un file di importazione di tipo Registro anagrafe
	''' </summary>
	''' <param name="pMostraProgresso"></param>
	''' <returns></returns>
	Function ImportaRegistroAnagrafe(ByVal pMostraProgresso As Boolean) As Boolean
		Dim vLog As String, vMessaggio As CMessaggio
		Dim vIndiceCum As Integer, vIndiceIntestazione As Integer, vIndiceColonna As Integer, vNumRighe As Integer, vDatoCorrente As eDatoRegistroAnagrafe
		' Every column index starts at -1, meaning "column not found"; data rows test for -1
		' before reading any cell.
		Dim vIndiceNumUI As Integer = -1, vIndiceNumAnagrafica As Integer = -1, vIndiceNominativo As Integer = -1
		Dim vIndiceIndirizzo As Integer = -1
		Dim vIndiceCAP As Integer = -1, vIndiceCodiceFiscale As Integer = -1, vIndiceProvincia As Integer = -1, vIndiceCitta As Integer = -1
		Dim vIndiceScalaUI As Integer = -1
		Dim vIndiceSezione As Integer = -1, vIndiceFoglio As Integer = -1, vIndiceParticella As Integer = -1, vIndiceSubalterno As Integer = -1
		Dim vIndiceCategoria As Integer = -1, vIndiceClasse As Integer = -1, vIndicePiano As Integer = -1
		Dim vRiga As String, vNomeCampo As String

		Dim vWarning As Boolean = False
		Dim vNumUI As Integer, vNumAnagraficheAggiornate As Integer = 0
		' Each unit's CalcolaCodiceEdificioCodiceScalaInterno call gets this value, which is then
		' set from the current row, so the next unit receives the previous unit's label.
		Dim vCodiceEdifciciCorrenti As String

		Dim vNomeGruppoLog As String = "Registro anagrafe"
		Dim vTmpRigaFile() As String, vListaRigaFile As List(Of String)
		Dim vFileRighe As List(Of String()) = Nothing
		' LeggiFileCSV returns one string array per row; when it is empty the import only shows a
		' message box and returns False with the path still set.
		vFileRighe = FunzioniEStampeBralaTix.LeggiFileCSV(Me.FileRegistroAnagrafe, ";")

		If vFileRighe.Count > 0 Then
			'File non vuoto
			vNumRighe = vFileRighe.Count
			Dim vAnag As CAnagrafica, vIndirizzo As CIndirizzo
			Dim vTmp As String, vComune As String
			' The progress window is used only above 10 rows: a 10-row file runs without it even
			' when pMostraProgresso is True.
			If vNumRighe <= 10 Then pMostraProgresso = False
			Dim vProgresso As CProgressoOperazione = Nothing
			If pMostraProgresso Then vProgresso = New CProgressoOperazione() : vProgresso.Inizializza(True, 0, vNumRighe)
			Dim vUI As CUnitàImmobiliare
			Dim vListaNomi As String

			vDatoCorrente = eDatoRegistroAnagrafe.Sconosciuto

			Dim vEdificio As CEdificio = Me.LinkCondominio.Edifici(0)
			Dim vScala As CScala = vEdificio.Scale(0)

			For vIndiceCum = 0 To vNumRighe - 1
				vTmpRigaFile = vFileRighe(vIndiceCum)
				vListaRigaFile = FunzioniEStampeBralaTix.ListOf_ImportaDaVettore(vTmpRigaFile)
				' All cells joined into one string: a row whose cells are all blank is skipped,
				' and the joined text is passed to the lookup and log helpers to identify the row.
				vListaNomi = FunzioniEStampeBralaTix.ListOf_CreaStringaSeparata(vListaRigaFile).Trim
				If vListaNomi <> "" Then
					vTmp = vTmpRigaFile(0).Trim
					Select Case vTmp.ToLower
						' Header detection compares the trimmed first cell case-insensitively.
						Case "num"
							'è una riga di intestazione, la uso per capire cosa leggere.
							For vIndiceIntestazione = 1 To vTmpRigaFile.GetUpperBound(0)
								vRiga = vTmpRigaFile(vIndiceIntestazione)
								If vRiga <> "" Then
									vNomeCampo = vRiga.ToLower
									Select Case vNomeCampo
										Case "nominativo"
											' The indices are reset and the whole row is rescanned
											' from column 0, so the "num" column is captured and a
											' later header block never reuses columns from an
											' earlier one.
											vDatoCorrente = eDatoRegistroAnagrafe.Anagrafiche
											vIndiceNumAnagrafica = -1
											vIndiceNominativo = -1
											vIndiceIndirizzo = -1
											vIndiceCAP = -1
											vIndiceCodiceFiscale = -1
											vIndiceProvincia = -1
											vIndiceCitta = -1

											'Qui assegno gli indici delle colonne valide per i dati anagrafici
											For vIndiceColonna = 0 To vTmpRigaFile.GetUpperBound(0)
												vRiga = vTmpRigaFile(vIndiceColonna)
												vNomeCampo = vRiga.ToLower
												Select Case vNomeCampo
													Case "num" : vIndiceNumAnagrafica = vIndiceColonna
													Case "nominativo" : vIndiceNominativo = vIndiceColonna

													Case "indirizzo" : vIndiceIndirizzo = vIndiceColonna
													Case "cap" : vIndiceCAP = vIndiceColonna
													Case "codice fiscale" : vIndiceCodiceFiscale = vIndiceColonna

													Case "prov" : vIndiceProvincia = vIndiceColonna
													Case "città" : vIndiceCitta = vIndiceColonna

												End Select
											Next
										Case "scala e interno"
											vDatoCorrente = eDatoRegistroAnagrafe.UI
											vIndiceNumUI = -1
											vIndiceScalaUI = -1
											vIndiceSezione = -1
											vIndiceFoglio = -1
											vIndiceParticella = -1
											vIndiceSubalterno = -1
											vIndiceCategoria = -1
											vIndiceClasse = -1 : vIndicePiano = -1
											'Qui assegno gli indici delle colonne 
											For vIndiceColonna = 0 To vTmpRigaFile.GetUpperBound(0)
												vRiga = vTmpRigaFile(vIndiceColonna)
												vNomeCampo = vRiga.ToLower
												Select Case vNomeCampo
													Case "num" : vIndiceNumUI = vIndiceColonna
													Case "scala e interno" : vIndiceScalaUI = vIndiceColonna
													Case "sezione" : vIndiceSezione = vIndiceColonna
													Case "foglio" : vIndiceFoglio = vIndiceColonna
													Case "particella" : vIndiceParticella = vIndiceColonna
													Case "subalterno" : vIndiceSubalterno = vIndiceColonna
													Case "categoria" : vIndiceCategoria = vIndiceColonna
													Case "classe" : vIndiceClasse = vIndiceColonna
													Case "piano" : vIndicePiano = vIndiceColonna
												End Select
											Next
										' An unrecognised header makes every following data row be
										' ignored until another known header appears.
										Case Else
											vDatoCorrente = eDatoRegistroAnagrafe.Sconosciuto

									End Select
									Exit For
								End If
							Next
							'FINE DEL CICLO DELLE INTESTAZIONI 
							'INIZIO DEL CICLO DEI DATI 
						Case Else
							' Rows under an unknown block, or whose first cell is not numeric
							' (totals, notes), are ignored.
							If vDatoCorrente <> eDatoRegistroAnagrafe.Sconosciuto Then
								If IsNumeric(vTmp) Then
									If vDatoCorrente = eDatoRegistroAnagrafe.Anagrafiche Then
										' All seven person columns are required; if any is
										' missing, the first data row logs the header error and
										' Exit For ends the whole file loop.
										If vIndiceNumAnagrafica = -1 OrElse vIndiceNominativo = -1 OrElse vIndiceCitta = -1 OrElse _
										 vIndiceIndirizzo = -1 OrElse vIndiceCAP = -1 OrElse vIndiceProvincia = -1 OrElse _
										 vIndiceCodiceFiscale = -1 Then
											vWarning = True
											CreaMessaggioIntestazioniNonValide(vNomeGruppoLog)
											Exit For
										Else
											'Ho tutti gli indici delle colonne con le intestazioni
											vTmp = vTmpRigaFile(vIndiceNominativo).Trim
											' When GetAnagrafica returns no person, the row only
											' raises the warning and nothing is written.
											vAnag = GetAnagrafica(vTmp, vNomeGruppoLog, True, vListaNomi)
											If AssignedAndSet(vAnag) Then
												vAnag.CodiceFiscale = vTmpRigaFile(vIndiceCodiceFiscale).Trim
												vIndirizzo = vAnag.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
												' The postcode is passed through Txt_Fill with "0"
												' and length 5 before being stored.
												vIndirizzo.CAP = Txt_Fill(vTmpRigaFile(vIndiceCAP).Trim, "0", 5, True)
												vComune = vTmpRigaFile(vIndiceCitta).Trim
												' Only the comune name is stored; the raw city text
												' stays in vComune for the province fallback below.
												vIndirizzo.Comune = ScorporaComuneProvinciaConParentesi(vComune).Nome
												vTmp = vTmpRigaFile(vIndiceProvincia).Trim
												' A non-empty province column wins; otherwise
												' GetProvincia derives it from the raw city text and
												' the postcode.
												If vTmp <> "" Then
													vIndirizzo.Provincia = vTmp
												Else
													vIndirizzo.Provincia = GetProvincia(vComune, vIndirizzo.CAP)
												End If
												' CompletaIndirizzo runs on the residence address
												' before the copies, so domicile and postal
												' addresses receive the completed postcode, province
												' and comune, but not the street.
												CompletaIndirizzo(vIndirizzo, vAnag.RagioneSociale, vNomeGruppoLog, vListaNomi)
												With CType(vAnag.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Domicilio), CIndirizzo)
													.CAP = vIndirizzo.CAP : .Provincia = vIndirizzo.Provincia : .Comune = vIndirizzo.Comune
												End With
												With CType(vAnag.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale), CIndirizzo)
													.CAP = vIndirizzo.CAP : .Provincia = vIndirizzo.Provincia : .Comune = vIndirizzo.Comune
												End With
												' Only a Persisti result equal to EC_DB_OK counts as
												' an updated person.
												If vAnag.Persisti = EC_DB_OK Then
													vNumAnagraficheAggiornate += 1
												Else
													vWarning = True
													vLog = "Errore salvataggio dati nominativo: " & vListaNomi
													vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, vLog, vNomeGruppoLog)
													LOG.Add(vMessaggio)
												End If
											Else
												vWarning = True
											End If
										End If
									ElseIf vDatoCorrente = eDatoRegistroAnagrafe.UI Then
										'UI
										If vIndiceNumUI = -1 OrElse vIndiceScalaUI = -1 OrElse vIndiceSezione = -1 OrElse vIndiceFoglio = -1 OrElse vIndicePiano = -1 _
										 OrElse vIndiceParticella = -1 OrElse vIndiceSubalterno = -1 OrElse vIndiceCategoria = -1 OrElse vIndiceClasse = -1 Then
											vWarning = True
											CreaMessaggioIntestazioniNonValide(vNomeGruppoLog)
											Exit For
										End If
										'Qui ho gli indici dei parametri che serve leggere dalla riga
										vTmp = GetTagImportazioneUI(vTmpRigaFile(vIndiceNumUI).Trim, vNomeGruppoLog)
										vUI = GetOggettoImportato(GetType(CUnitàImmobiliare), vTmp, True, vNomeGruppoLog, vListaNomi)
										If Assigned(vUI) Then
											' Each cadastral cell is read only if the row is long
											' enough to hold it, and "0" is stored as empty: a
											' Foglio of "0" becomes "", "12" stays "12".
											If vTmpRigaFile.GetUpperBound(0) >= vIndiceSezione Then
												vTmp = vTmpRigaFile(vIndiceSezione).Trim
												vUI.Sezione = IIf(vTmp <> "0", vTmp, "")
											End If
											If vTmpRigaFile.GetUpperBound(0) >= vIndiceFoglio Then
												vTmp = vTmpRigaFile(vIndiceFoglio).Trim
												vUI.Foglio = IIf(vTmp <> "0", vTmp, "")
											End If
											If vTmpRigaFile.GetUpperBound(0) >= vIndiceParticella Then
												vTmp = vTmpRigaFile(vIndiceParticella).Trim
												vUI.Mappale = IIf(vTmp <> "0", vTmp, "")
											End If
											If vTmpRigaFile.GetUpperBound(0) >= vIndiceSubalterno Then
												vTmp = vTmpRigaFile(vIndiceSubalterno).Trim
												vUI.Subalterno = IIf(vTmp <> "0", vTmp, "")
											End If
											If vTmpRigaFile.GetUpperBound(0) >= vIndiceCategoria Then
												vTmp = vTmpRigaFile(vIndiceCategoria).Trim
												vUI.Categoria = IIf(vTmp <> "0", vTmp, "")
											End If
											If vTmpRigaFile.GetUpperBound(0) >= vIndiceClasse Then
												vTmp = vTmpRigaFile(vIndiceClasse).Trim
												vUI.Classe = IIf(vTmp <> "0", vTmp, "")
											End If
											If vTmpRigaFile.GetUpperBound(0) >= vIndicePiano Then
												vTmp = vTmpRigaFile(vIndicePiano).Trim
												vUI.Piano = IIf(vTmp <> "0", vTmp, "")
											End If
											' Units whose fields did not change are neither saved
											' nor counted.
											If vUI.State <> PerState.psNoModificato Then
												vUI.CalcolaCodiceEdificioCodiceScalaInterno(vCodiceEdifciciCorrenti)
												vCodiceEdifciciCorrenti = "U.I. " & vTmpRigaFile(vIndiceNumUI).Trim
												If vUI.Persisti = EC_DB_OK Then
													vNumUI += 1
												Else
													vWarning = True
													vLog = "Errore memorizzazione U.I.: " & vListaNomi
													vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, vLog, vNomeGruppoLog)
													LOG.Add(vMessaggio)
												End If
											End If
										Else
											vWarning = True
										End If
									Else
										' Reached only for a block type other than persons and
										' units; it stops the debugger when debugging, logs the
										' error and ends the loop.
										If MainController().IsDebugging Then System.Diagnostics.Debugger.Break()
										vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Dato (nominativo o u.i.) non riconosciuto", vNomeGruppoLog)
										LOG.Add(vMessaggio)
										Exit For
									End If
								End If
							End If
					End Select
				End If
				' Progress advances after every row, skipped ones included, with a 10 ms pause per
				' row.
				If Not vProgresso Is Nothing Then
					System.Threading.Thread.Sleep(10)
					vProgresso.Aggiorna(vIndiceCum, vNomeGruppoLog, "Dettaglio " & vIndiceCum)
				End If
			Next

			If Not vProgresso Is Nothing Then vProgresso.Termina()

			' The summary is logged even when the loop stopped early, counting only what was saved
			' up to that point.
			vTmp = "Aggiornate " & vNumUI & " unità e " & vNumAnagraficheAggiornate & " nominativi"
			vMessaggio = New CMessaggio(My.Resources.Lvw_Info16, vTmp, vNomeGruppoLog)
			LOG.Add(vMessaggio)
		Else
			MSMsgBox("Impossibile leggere dal file di importazione...", , vbExclamation)
			vWarning = True
		End If

		If vWarning Then
			vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Alcuni dati non sono stati importati", vNomeGruppoLog)
			LOG.Add(vMessaggio)
		End If
		' The path is cleared only on full success, so after any warning it stays set.
		If Not vWarning Then Me.FileRegistroAnagrafe = ""
		Return Not vWarning
	End Function

	''' <summary>
	''' Maps a header row of the units-and-names file to its five column indices, matching names
	''' with all spaces removed and lowercased, so "Scala e Interno" maps to the unit column.
	''' Indices are reset to -1 first; with duplicate names the last column wins. Returns False,
	''' after logging the header error, if any of the five is missing.
	''' </summary>
	Public Function AssegnaIndiciColonneAnagraficheUI(ByVal pRiga() As String, _
																				ByRef pIndiceNumero As Integer, ByRef pIndiceUI As Integer, _
																				ByRef pIndiceRagioneSociale As Integer, _
																				ByRef pIndiceIndirizzo As Integer, ByRef pIndiceRecapito As Integer, _
																				ByVal pGruppoLog As String) As Boolean
		Dim vIndiceCum As Integer, vTmp As String
		pIndiceNumero = -1 : pIndiceUI = -1 : pIndiceRagioneSociale = -1 : pIndiceIndirizzo = -1 : pIndiceRecapito = -1
		For vIndiceCum = 0 To pRiga.GetUpperBound(0)
			'è una riga di intestazione, la uso per capire cosa leggere.
			vTmp = pRiga(vIndiceCum).Replace(" ", "").ToLower
			Select Case vTmp
				Case "num" : pIndiceNumero = vIndiceCum
				Case "scalaeinterno" : pIndiceUI = vIndiceCum
				Case "nominativo" : pIndiceRagioneSociale = vIndiceCum
				Case "recapito" : pIndiceRecapito = vIndiceCum
				Case "indirizzo" : pIndiceIndirizzo = vIndiceCum
			End Select
		Next
		If pIndiceUI = -1 OrElse pIndiceNumero = -1 OrElse pIndiceRagioneSociale = -1 _
			OrElse pIndiceIndirizzo = -1 Or pIndiceRecapito = -1 Then
			CreaMessaggioIntestazioniNonValide(pGruppoLog)
			Return False
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' Holds the interior, stair and building parts that ScorporaDatiInterno extracts from the
	''' stair-and-interior cell; all three default to empty.
	''' </summary>
	Private Class CPIGC_DatiInterno
		Public Interno As String = ""
		Public Scala As String = ""
		Public Edificio As String = ""
	End Class


	''' <summary>
	''' Cerca la scala con il nome indicato. Se ne trova più di una parte da quella indicata
	''' </summary>
	''' <param name="pScale"></param>
	''' <param name="pNome"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Function TrovaScala(ByRef pScale As CPerCollection, ByVal pNome As String, ByVal pCodice As String) As CScala
		' Returns the first stair named "?" at once, whatever the requested name, so the caller
		' renames that placeholder instead of creating a new stair. Otherwise names match
		' case-insensitively, and the code is compared only when pCodice is not empty. With
		' several matches the first in collection order wins, and the debugger stops when
		' debugging; no match returns Nothing.
		Dim vScala As CScala, vRifScala As CScala
		Dim vRis As New CPerCollection(GetType(CScala))

		For Each vRifScala In pScale
			' The "?" test is exact and case-sensitive.
			If vRifScala.Nome = "?" Then
				'Se è RiferimentoSconosciuto è quella buona e modifico lei
				vScala = vRifScala
				Return vScala
			Else
				If vRifScala.Nome.ToLower = pNome.ToLower Then
					If pCodice = "" OrElse vRifScala.Codice.ToLower = pCodice.ToLower Then
						vRis.AggiungiNuovo(vRifScala)
					End If
				End If
			End If
		Next

		If vRis.Count = 1 Then
			'Se ne ho trovato 1, la prendo
			vScala = vRis(0)
		ElseIf vRis.Count > 1 Then
			'Se ne ho trovate più di una prendo la prima
			If MainController().IsDebugging Then System.Diagnostics.Debugger.Break()
			vScala = vRis(0)
		Else
			vScala = Nothing
		End If
		Return vScala
	End Function

	''' <summary>
	''' Imports the units-and-names file: the header row fixes the columns, and each numeric row
	''' finds its unit by import tag or creates it, together with its stair if needed. The row is
	''' then passed to ImportaAnagraficaDaRigaUI; the unit is saved only if that call returns
	''' something and the unit changed.
	''' </summary>
	Function ImportaAnagraficheUI(ByVal pMostraProgresso As Boolean) As Boolean
		Dim vNumRighe As Integer, vTmp As String
		Dim vIndiceNumUI As Integer = -1, vIndiceScalaInterno As Integer = -1, vIndiceNominativo As Integer = -1, vIndiceRecapito As Integer = -1, vIndiceIndirizzo As Integer = -1
		Dim vWarning As Boolean
		Dim vMessaggio As CMessaggio
		Dim vNumUI As Integer, vDatiInterno As CPIGC_DatiInterno

		Dim vNomeGruppoLog As String = "Importazione U.I. e nominativi"
		Dim vTmpRigaFile() As String, vListaRigaFile As List(Of String)
		Dim vFileRighe As List(Of String()) = Nothing
		vFileRighe = FunzioniEStampeBralaTix.LeggiFileCSV(Me.FileAnagraficheUI, ";")

		If vFileRighe.Count > 0 Then
			'File non vuoto
			vNumRighe = vFileRighe.Count
			Dim vScala As CScala
			Dim vIndiceCurrRiga As Integer
			Dim vUI As CUnitàImmobiliare, vNumNominativiAggiornati As Integer
			If vNumRighe <= 10 Then pMostraProgresso = False
			Dim vProgresso As CProgressoOperazione = Nothing
			If pMostraProgresso Then vProgresso = New CProgressoOperazione() : vProgresso.Inizializza(True, 0, vNumRighe)

			Dim vListaNomi As String
			Dim vCodiceEdifciciCorrenti As String
			Dim vEdificio As CEdificio
			Dim vNumScala As Integer
			vCodiceEdifciciCorrenti = ""

			' Starts with the stairs of the first building, loaded with Carica; stairs created
			' during the import are added after saving, so later rows naming the same stair reuse
			' it.
			Dim vListaScale As New CPerCollection(GetType(CScala))
			vEdificio = Me.LinkCondominio.Edifici(0)
			vEdificio.Scale.Carica(True, TipoCaricamentoFigli.Delegato)
			vListaScale.AggiungiSottoCollezione(vEdificio.Scale, True, False, False, True)
			For vIndiceCurrRiga = 0 To vNumRighe - 1
				vTmpRigaFile = vFileRighe(vIndiceCurrRiga)
				vListaRigaFile = FunzioniEStampeBralaTix.ListOf_ImportaDaVettore(vTmpRigaFile)
				vListaNomi = FunzioniEStampeBralaTix.ListOf_CreaStringaSeparata(vListaRigaFile).Trim
				If vListaNomi <> "" Then
					vTmp = vTmpRigaFile(0).Trim
					Select Case vTmp.ToLower
						Case "num"
							' A header without all required columns ends the row loop at once.
							If Not AssegnaIndiciColonneAnagraficheUI(vTmpRigaFile, vIndiceNumUI, vIndiceScalaInterno, _
								vIndiceNominativo, vIndiceIndirizzo, vIndiceRecapito, vNomeGruppoLog) Then
								Exit For
							End If

						Case Else
							' Data rows need a numeric first cell and a header already read, since
							' vIndiceNumUI stays -1 until then.
							If IsNumeric(vTmp) AndAlso vIndiceNumUI <> -1 Then
								vTmp = GetTagImportazioneUI(vTmpRigaFile(vIndiceNumUI).Trim, vNomeGruppoLog)
								' The False argument makes this a lookup only; when no unit is
								' found, one is built below.
								vUI = GetOggettoImportato(GetType(CUnitàImmobiliare), vTmp, False, vNomeGruppoLog, "")

								If Not Assigned(vUI) Then
									vDatiInterno = ScorporaDatiInterno(vTmpRigaFile(vIndiceScalaInterno))
									' vNumScala stays 0 for an existing stair; a new one gets the
									' next position, e.g. 3 known stairs give 4, passed to
									' CompletaScala.
									vNumScala = 0
									vScala = TrovaScala(vListaScale, vDatiInterno.Scala, vDatiInterno.Edificio)
									If Not AssignedAndSet(vScala) Then
										vScala = New CScala
										vScala.LinkEdificio = LinkCondominio.Edifici(0)
										vNumScala = vListaScale.Count + 1
									End If

									vScala.Nome = vDatiInterno.Scala
									' The stair code is overwritten only when the row names a
									' building or the current code is still "?".
									If vDatiInterno.Edificio <> "" OrElse vScala.Codice = "?" Then vScala.Codice = vDatiInterno.Edificio
									CompletaScala(vScala, vNumScala)

									' A stair is saved only if it changed; a failed save logs the
									' cell text and ends the whole loop.
									If vScala.State <> PerState.psNoModificato Then
										If vScala.Persisti = EC_DB_OK Then
											If Not vListaScale.Contains(vScala) Then vListaScale.AggiungiNuovo(vScala)
										Else
											vWarning = True
											vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore memorizzazione scala " & vTmpRigaFile(vIndiceScalaInterno), vNomeGruppoLog)
											LOG.Add(vMessaggio)
											Exit For
										End If
									End If

									'Sono nella creazione dell'unità immobiliare
									vUI = New CUnitàImmobiliare
									vUI.LinkScala = vScala
									' vTmp still holds the tag from GetTagImportazioneUI, which is
									' stored in the new unit's SysUtils.
									vUI.SysUtils = TestoValore_SetStringa(vUI.SysUtils, vTmp)
									vUI.Interno = vDatiInterno.Interno
									' An empty interior is stored as "?".
									If vUI.Interno = "" Then vUI.Interno = "?"
									CompletaUI(vUI)
								End If

								' The helper gets every file row and the current index; a Nothing
								' result raises the warning and reloads the unit with Ricarica
								' instead of saving it.
								If ImportaAnagraficaDaRigaUI(vFileRighe, vIndiceCurrRiga, _
									vUI, LinkProprietario, vNumNominativiAggiornati, _
									vNomeGruppoLog, vIndiceNumUI, vIndiceScalaInterno, vIndiceNominativo, vIndiceIndirizzo, vIndiceRecapito _
									) Is Nothing Then
									vWarning = True
									If AssignedAndSet(vUI) Then vUI.Ricarica()
								Else
									' The label is built and extended with the unit's name from
									' its shares, and appears in the save error message below.
									vUI.CalcolaCodiceEdificioCodiceScalaInterno(vCodiceEdifciciCorrenti)
									vCodiceEdifciciCorrenti &= " - " & vUI.CalcolaNomeUnitàDaQuote()

									If vUI.State <> PerState.psNoModificato Then
										If vUI.Persisti = EC_DB_OK Then
											vNumUI += 1
										Else
											vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore salvataggio " & vCodiceEdifciciCorrenti, vNomeGruppoLog)
											LOG.Add(vMessaggio)
											vWarning = True
										End If
									End If
								End If
							End If
					End Select
				End If
				If Not vProgresso Is Nothing Then
					System.Threading.Thread.Sleep(10)
					vProgresso.Aggiorna(vIndiceCurrRiga, vNomeGruppoLog, "Dettaglio " & vIndiceCurrRiga)
				End If
			Next
			If Not vProgresso Is Nothing Then vProgresso.Termina()

			vTmp = "Importate " & vNumUI & " unità e " & vNumNominativiAggiornati & " nominativi"
			vMessaggio = New CMessaggio(My.Resources.Lvw_Info16, vTmp, vNomeGruppoLog)
			LOG.Add(vMessaggio)
			' This warning line is logged only for a non-empty file; an unreadable or empty file
			' only shows the message box.
			If vWarning Then
				vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Alcuni dati non sono stati importati", vNomeGruppoLog)
				LOG.Add(vMessaggio)
			End If
		Else
			MSMsgBox("Impossibile leggere dal file di importazione...", , vbExclamation)
			vWarning = True
		End If

		If Not vWarning Then Me.FileAnagraficheUI = ""
		Return Not vWarning
	End Function

	''' <summary>
	''' Parses a schedule header cell whose last 10 characters are a date, keeping the text before
	''' the date as description and the number before "°" as instalment number.
	''' </summary>
	Private Class CPIGC_DatiScadenza
		Public Data As Date = Date.MinValue, Descrizione As String = "", TAG As String
		Public IndiceColonna As Integer = 0, NumeroRata As Integer

		Public Function Decodifica(ByVal pTesto As String, ByVal pIndiceColonna As Integer, ByVal pTAG As String, _
			ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String, ByRef pEsercizio As CEsercizio) As Boolean
			Dim vTmp As String, vMessaggio As CMessaggio, vIndice As Integer
			' Texts shorter than 10 characters fail at once and are logged as invalid headers.
			If pTesto.Length >= 10 Then
				' "Saldo iniziale" in any case or spacing has no date of its own, so the exercise
				' start date in Italian format is appended before parsing.
				If pTesto.Replace(" ", "").ToLower = "saldoiniziale" Then
					' Se il saldo iniziale non riporta la data, gli carichiamo la data di inizio esercizio ricevuta.
					pTesto = pTesto & FormattaData(pEsercizio.DataInizio, eTipoFormatoData.eTFD_Italiano)
				End If
				' Only the final 10 characters are tested with IsDate; anything before them
				' becomes Descrizione.
				vTmp = pTesto.Substring(pTesto.Length - 10)

				'Controllo se è una data valida.
				If IsDate(vTmp) Then
					TAG = pTAG
					Data = CDate(vTmp)
					Descrizione = pTesto.Substring(0, pTesto.Length - 10)
					IndiceColonna = pIndiceColonna

					'Cerco un numeretto prima del °
					vTmp = "" : vIndice = Descrizione.IndexOf("°")
					If vIndice <> -1 Then vTmp = Descrizione.Substring(0, vIndice)
					If IsNumeric(vTmp) Then
						NumeroRata = CInt(vTmp)
					Else
						NumeroRata = 0
					End If
					Return True
				End If
			End If
			' On failure the fields keep their previous values and the error goes into the
			' caller's pLog list.
			vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Intestazione scadenza errata: " & pTesto, pGruppoLog)
			pLog.Add(vMessaggio)
			Return False
		End Function
	End Class

	''' <summary>
	''' Which block the last header of the registry file started; data rows are processed only under
	''' Anagrafiche or UI.
	''' </summary>
	Private Enum eDatoRegistroAnagrafe
		Sconosciuto
		Anagrafiche
		UI
	End Enum

	Private Enum eStatoDatiPreventivo
		Sconosciuto
		LetturaCapitolo
		LetturaSottocapitolo
	End Enum

End Class
