' Imports a semicolon-separated file of supplier invoices into condominium accounting. Each data
' row after the header names a condominium by fiscal code and a supplier by VAT number, fiscal
' code or name, and becomes an accounting registration with its invoice, an optional withholding
' registration, an optional interest registration and their payments. Rows are processed in file
' order inside one Try, and the condominium, supplier and exercise of the previous row are kept
' and reused when the next row refers to the same ones. When a row leaves the exercise column
' blank and the default exercise does not exist, it is created with a table, chapter and
' subchapter all named "CSV". Outcomes are collected as messages grouped by row, condominium or
' category and shown in one result window at the end, together with counts of new and already
' imported rows.
Imports System.IO
Imports TalleRio.FunzioniGlobali

Partial Public Module FunzioniEStampeBralaTix

	''' <summary>
	''' Reads the whole file at pPercorsoFile, treats its first line as a header and imports each
	''' following line. pMostraProgresso is forced off for files of 20 rows or fewer.
	''' pMostraLogCompleto only adds the success and "already imported" messages; warnings and
	''' errors are always collected. Nothing is returned: the result is the data persisted row by
	''' row plus the message window shown at the end.
	''' </summary>
	Public Sub CSV_ImportaFatture(pPercorsoFile As String, Optional pMostraProgresso As Boolean = True, Optional pMostraLogCompleto As Boolean = True)
		Dim loRegistrazione As CRegistrazioneContabile
		Dim loRegistrazioneRitenuta As CRegistrazioneContabile
		Dim loFattura As CFattura
		Dim loPagamento As CRegistrazioneContabile_Pagamento
		Dim loPagamentoRitenuta As CRegistrazioneContabile_Pagamento
		Dim loEnum As IEnumerator
		Dim lcErrore As String
		Dim lcValore As String
		Dim lcMese As String

		' Every message goes into this list with a Gruppo: the row label in lcErrore, a
		' condominium name or a category such as "Fornitori". The Gruppo decides how the final
		' window groups the message.
		Dim laMessaggi As New List(Of CMessaggio)
		Dim loMsg As CMessaggio
		Dim lFornitore As New CAnagrafica
		Dim loTitoloOnorifico As CCatalogo
		Dim loCategoria As CCatalogo
		Dim loTipoSoggetto As CCatalogo


		loTitoloOnorifico = MainDB.TrovaCollezioneGlobale("TipiTitoliOnorifici").TrovaIlPrimoDalValoreDelCampo("Valore", "SP")
		loCategoria = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "01")
		loTipoSoggetto = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoBanca.eTB_Banca)

		' Catalog entry used as the subject type when looking up an exercise's cash account, both
		' at the first search and after the cash account is created for CAF archives.
		Dim loTipoSoggettoCassa As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoBanca.eTB_Cassa)


		Dim lContenutoFile As String
		lContenutoFile = FILE_ReadAllText(pPercorsoFile, True)

		' A file read as empty ends the import silently, before any form or message window
		' appears.
		If lContenutoFile = "" Then Exit Sub

		Dim laFatture() As String
		' Rows are split on carriage return alone. Row 0 is the header, so data rows start at
		' index 1.
		laFatture = lContenutoFile.Split(ControlChars.Cr)
		Dim lNumeroFattureTotali As Integer
		' Example: a header plus three rows with a final line break splits into five elements,
		' UBound 4, with a blank last element, so the count is 3. Without the final line break
		' there are four elements, UBound 3, with a filled last element, so the next line sets the
		' count to 3 as well.
		lNumeroFattureTotali = UBound(laFatture) - 1 'tolgo 1 per l'intestazione (riga 0)
		If laFatture(UBound(laFatture)).Trim <> "" Then lNumeroFattureTotali = UBound(laFatture)

		Dim lNumeroFattureImportateOk As Integer
		Dim lNumeroFattureImportatePrecedentemente As Integer
		lNumeroFattureImportateOk = 0
		lNumeroFattureImportatePrecedentemente = 0

		' Short files skip the progress form entirely; larger ones update it every 20 rows inside
		' the loop.
		If lNumeroFattureTotali <= 20 Then pMostraProgresso = False
		Dim loProgresso As frmProgressBar = Nothing

		If pMostraProgresso Then
			loProgresso = New frmProgressBar
			loProgresso.Inizializza(0, lNumeroFattureTotali)
			loProgresso.Show()
			loProgresso.Aggiorna(0, "Importazione dati", "Pagamento ritenuta...")
		End If

		Dim lCondominio As New CCondominio
		Dim lnIndice As Integer
		Dim lnColonna As Integer
		Dim lRegistrazioneRitenutaInteressi As CRegistrazioneContabile

		' These catalog values are looked up before the Try with index (0), so each one has to
		' exist in the global collections. A missing entry throws out of this Sub instead of
		' ending up in the message list.
		Dim loEsecizioTipoStraOrd As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaDalValoreDelCampo("Valore", "STRA")(0)
		Dim loTabellaTipoGenerale As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiTabelleMillesimale").TrovaDalValoreDelCampo("Valore", "1")(0)
		Dim loCapitoloTipoGenerale As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiCapitoli").TrovaDalValoreDelCampo("Valore", "GEN")(0)
		Dim loTipoFattura As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaDalValoreDelCampo("Valore", "TD01")(0)
		Dim loTipoRegitrazioneConsuntivo As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Consuntivo)(0)
		Dim loTipoOperazionePagamentoGenerale As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiOperazioniPagamento").TrovaDalValoreDelCampo("Valore", eOperazioneRegistrazioneContabilePagamento.eORCP_Generale)(0)
		' The three tax-code entries are matched against the number read from column 19 when a
		' withholding or interest payment is stored; any other value falls back to the supplier's
		' own code.
		Dim loCodiceTributoF24_1040 As CCatalogo = MainDB.TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", "1040")
		Dim loCodiceTributo_1019 As CCatalogo = MainDB.TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", "1019")
		Dim loCodiceTributo_1020 As CCatalogo = MainDB.TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", "1020")

		' Kept across rows: it is reloaded only when the condominium's fiscal code or the extended
		' name differs from the previous row, so consecutive rows for the same exercise share one
		' lookup.
		Dim loEsercizio As CEsercizio = Nothing
		Dim loTabella As CTabellaMillesimale
		Dim loCapitolo As CCapitolo
		Dim loSottoCapitolo As CSottocapitolo
		Dim loRigaFattura As CRegistrazioneContabile_Dettaglio
		Dim loPagamentoFattura As CRegistrazioneContabile_Pagamento
		Dim loPagamentoRitenutaAcconto As CRegistrazioneContabile_Pagamento
		Dim lbImportato As Boolean
		Dim lbGiaImportato As Boolean
		Dim loPonteEsercizioConto As CPonteEsercizioConto
		' Both names equal "Fatture CSV", so an exercise created here by default is found again by
		' its extended name for the following rows and on later imports.
		Dim lcNomeEsercizio As String = "Fatture CSV"
		Dim lcNomeEsteso As String = "Fatture CSV", lcNomeEsteso1 As String
		Dim loFilialeCassa As CFiliale
		Dim lbCreato As Boolean
		Dim lbImportatoPagamento As Boolean
		' Despite its name, this flag works as the stop signal for the rest of a row. An invalid
		' withholding date or month, an invalid invoice payment date, a missing chapter or
		' subchapter, or a failed payment save sets it. Once it is set, the later steps that test
		' it are skipped: the invoice lookup and creation, the payments, and the row count when
		' the flag is set before counting.
		Dim lbImportatoPagamentoRitenuta As Boolean
		' True when column 12 reads as zero; then no withholding registration is created for a new
		' invoice.
		Dim lbImportoRitenutaAccontoZero As Boolean
		Dim lcDatiFattura As String = ""

		' The default cash branch is obtained once per import. It gives the ABI and CAB used to
		' find a cash account whenever a row leaves the bank column empty.
		loFilialeCassa = CSV_AggiungiFilialeCassaDefault

		Try
			' lnColonna is the row index in laFatture and starts at 1 to skip the header. It is
			' also the progress value, and plus one it gives the row's position in the file
			' counting the header as the first.
			For lnColonna = 1 To lNumeroFattureTotali
				lcDatiFattura = laFatture(lnColonna)
				Dim laCampi() As String
				' Fields are positional. The row label needs indexes up to 6, and a row that
				' reaches the exercise and account lookup reads up to index 24. Reading past the
				' end of a shorter row throws, and the Catch below then ends the whole import.
				laCampi = CSV_FixCaratteriNonValidi(lcDatiFattura, True).Split(";")


				' lcErrore is the row's label rather than only an error text. It grows with the
				' first field, the supplier name, the invoice number and the date, and it becomes
				' the Gruppo of most messages for this row.
				lcErrore = "Riga " & lnColonna + 1

				' Per-row flags are reset here so the outcome of one row never reaches the
				' counters of the next.
				lbImportato = False
				lbImportatoPagamento = False
				lbImportatoPagamentoRitenuta = False
				lbGiaImportato = False

				' A row with a single field or an empty first field ends reading. If it is the
				' blank last row, reading stops silently; otherwise an error is added and the
				' remaining rows are discarded.
				If laCampi.GetUpperBound(0) = 0 OrElse laCampi(0) = "" Then
					If lnColonna = lNumeroFattureTotali AndAlso lcDatiFattura.Trim = "" Then
						Exit For
					Else
						lcErrore = "Lette " & lnColonna & " righe, la riga attuale (" & lnColonna + 1 & ") non contiene dati validi, l'elaborazione verrà interrotta e le righe successive saranno scartate."
						loMsg = New CMessaggio(My.Resources.Lvw_Errore16, lcErrore)
						loMsg.Gruppo = "Risultato"
						laMessaggi.Add(loMsg)
						Exit For
					End If
				End If
				lcErrore = lcErrore & " - " & laCampi(0) & " - " & laCampi(2) & " - ft.n." & laCampi(6).Trim & " del " & laCampi(5)
				' A row whose invoice date in column 5 does not parse is reported and skipped as a
				' whole; nothing is searched or created for it.
				If Not IsDate(laCampi(5)) Then 'campo data fattura
					loMsg = New CMessaggio(My.Resources.Lvw_Warning16, lcErrore)
					loMsg.Gruppo = "Fatture"
					laMessaggi.Add(loMsg)

					loMsg = New CMessaggio(Nothing, " - Data fattura non valida")
					loMsg.Gruppo = "Fatture"
					laMessaggi.Add(loMsg)

				Else

					' Column 14 is the invoice payment date; when valid, it is added to the row
					' label.
					If IsDate(laCampi(14)) Then
						lcErrore = lcErrore & " pagata il " & FormattaData(CDate(laCampi(14)))
					End If

					'cerco il condominio
					lcValore = laCampi(1) 'codice fiscale
					' The condominium is looked up by its fiscal code in column 1 only when the
					' code changes from the previous row. A row with an unknown code leaves
					' lCondominio unassigned, which forces a new lookup on the next row.
					If Not Assigned(lCondominio) OrElse lCondominio.CodiceFiscale <> lcValore Then
						lCondominio = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", lcValore, False, True)
					End If

					If Not Assigned(lCondominio) Then
						loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - Condominio non trovato (" & lcValore & ")")
						loMsg.Gruppo = "Condomini"
						laMessaggi.Add(loMsg)
					Else
						'cerco i dati del fornitore a partire dalla partita IVA, o, in subordine, il codice fiscale, o, in subordine, il nome
						lcValore = laCampi(4).Trim
						' Priority example: a row with a VAT number in column 4 is matched only by
						' VAT number, even if columns 3 and 2 are filled. Column 3 is used only
						' when column 4 is blank, and the name in column 2 only when both are
						' blank. As with the condominium, a lookup runs only when the key differs
						' from the supplier kept from the previous row.
						If lcValore <> "" Then
							If Not Assigned(lFornitore) OrElse lFornitore.PartitaIva <> lcValore Then
								lFornitore = MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "PIVA", lcValore, False, True)
							End If
						Else
							lcValore = laCampi(3).Trim
							If lcValore <> "" Then
								If Not Assigned(lFornitore) OrElse lFornitore.CodiceFiscale <> lcValore Then
									lFornitore = MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "CF", lcValore, False, True)
								End If
							Else
								lcValore = laCampi(2)
								If lcValore <> "" Then
									If Not Assigned(lFornitore) OrElse lFornitore.RagioneSociale <> lcValore Then
										lFornitore = MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "Ragione_Sociale", lcValore, False, True)
									End If
								Else
									' With all three columns blank there is no key, so the
									' supplier is cleared and the row is reported as not found.
									lFornitore = Nothing
								End If
							End If
						End If

						If Not AssignedAndSet(lFornitore) Then
							loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - Fornitore non trovato (Nome: " & laCampi(2) & " P.IVA " & laCampi(4) & " C.F. " & laCampi(3) & ")")
							loMsg.Gruppo = "Fornitori"
							laMessaggi.Add(loMsg)
						Else
							'mi assicuro che per questa anagrafica vengano effettuati i controlli di persistenza che impediscano l'inserimento di fatture medicali
							If Not lFornitore.AbilitaModelliFiscali Then
								' The flag is written through the field's SelfUpdate right away,
								' before the exercise or invoice is handled.
								lFornitore.AbilitaModelliFiscali = True
								lFornitore.getCampo("Abilita_Modelli_Fiscali").SelfUpdate()
							End If
							'nei fornitori non faccio distinzione tra anagrafiche e soggetto
							If Not lFornitore.SoggettoRitAcc Then
								' Same pattern for the withholding-subject flag: every supplier
								' reached by this import ends up marked, whatever happens later in
								' the row.
								lFornitore.SoggettoRitAcc = True
								lFornitore.getCampo("Soggetto_Rit_Acc").SelfUpdate()
							End If

							'POSSO IMPORTARE ANCHE PER ESERCIZI, MA PER ORA NON SO CHE TIPO DI ESERCIZI CI SARANNO, IMPORTEREI TUTTO NELL'ESERCIZIO SPORADICO
							'### Cerco l'esercizio in cui inserire la fattura e lo creo, se non esiste
							If laCampi(21) = "" Then
								lcNomeEsteso1 = lcNomeEsteso
							Else
								lcNomeEsteso1 = laCampi(21)
							End If


							' The comparison with the cached exercise ignores case, while the
							' database filter passes the name as written. Only a query returning
							' exactly one exercise is accepted, so zero or several matches both
							' leave loEsercizio empty.
							If Not Assigned(loEsercizio) OrElse loEsercizio.LinkCondominio.CodiceFiscale <> lCondominio.CodiceFiscale OrElse loEsercizio.NomeEsteso.ToLower <> lcNomeEsteso1.ToLower Then
								loEsercizio = Nothing
								Dim loColl As New CPerCollection(True, "", MainDB)
								loColl.CaricaElementi(GetType(CEsercizio), "")
								loColl.ListaCondizioni.AggiungiFiltro(, "Id_Condominio", " = ", CStr(lCondominio.Id))
								loColl.ListaCondizioni.AggiungiFiltro(, "Nome_Esteso", " = ", MainDB.SqlString(lcNomeEsteso1))

								loColl.Carica()
								If loColl.Count = 1 Then
									loEsercizio = loColl.Item(0)
								End If
							End If

							lbCreato = False

							' When no exercise was found, the default one is persisted, then its
							' table, then its chapter with one subchapter. Any failed save clears
							' loEsercizio, so the rest of the row is skipped, while whatever was
							' already saved stays.
							If Not Assigned(loEsercizio) Then 'devo creare questo nuovo esercizio
								If laCampi(21) = "" Then 'se non specifico esercizio il campo manca allora sono in esercizio "sporadico", se indico un esercizio che non esiste non voglio che me lo crei in automatico, perché potrei aver sbagliato
									'rimango sempre nell'esercizio sporadico STRA

									lbCreato = True

									' A default cash account is added for the condominium before
									' the new exercise is built and its accounts are initialised.
									CSV_AggiungiContoCassaDefault(True, lCondominio, loFilialeCassa)

									loEsercizio = New CEsercizio
									loEsercizio.LinkCondominio = lCondominio
									' The administrator is the condominium's fiscal representative
									' or, failing that, the studio's only administrator. With two
									' or more administrators and no representative, none is set
									' and the exercise is not saved.
									If AssignedAndSet(lCondominio.LinkRappresentanteFiscale) Then
										loEsercizio.LinkAmministratore = lCondominio.LinkRappresentanteFiscale
									ElseIf MainInstaller.AnagraficaStudio.Amministratori.Count = 1 Then
										loEsercizio.LinkAmministratore = MainInstaller.AnagraficaStudio.Amministratori(0)
									End If
									loEsercizio.Nome = lcNomeEsercizio
									loEsercizio.NomeEsteso = lcNomeEsteso
									loEsercizio.LinkTipo = loEsecizioTipoStraOrd
									' The wide fixed range lets any invoice date in the file fall
									' inside this exercise; the chapter and subchapter copy the
									' same dates.
									loEsercizio.DataInizio = "1/1/2000"
									loEsercizio.DataFine = "31/12/2100"
									loEsercizio.InizializzaConti()

									If Not AssignedAndSet(loEsercizio.LinkAmministratore) Then
										loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - non è stato inserito il rappresentate fiscale...")
										loMsg.Gruppo = lCondominio.Nome
										laMessaggi.Add(loMsg)
										loEsercizio = Nothing
									Else

										'memorizzo l'esercizio
										If loEsercizio.Persisti() <> ErrorCodes.NO_ERROR Then
											loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Impossibile creare l'esercizio per i CSV: errore nel salvataggio dei dati in archivio")
											loMsg.Gruppo = lCondominio.Nome
											laMessaggi.Add(loMsg)
											loEsercizio = Nothing
										Else
											If pMostraLogCompleto Then
												loMsg = New CMessaggio(My.Resources.Lvw_Ok16, " - Creato esercizio " & loEsercizio.NomeEsteso)
												loMsg.Gruppo = lcErrore
												laMessaggi.Add(loMsg)
											End If

											' From here the row counts as imported in the final
											' total, unless the stop flag is set before the
											' counting step.
											lbImportato = True 'e questo significa che posso proseguire nel pagamento


											'creo la tabella 
											loTabella = New CTabellaMillesimale
											loTabella.LinkEsercizio = loEsercizio
											loTabella.LinkTipo = loTabellaTipoGenerale
											loTabella.Codice = "CSV"
											loTabella.Descrizione = "CSV"
											If loTabella.Persisti <> ErrorCodes.NO_ERROR Then
												loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Impossibile creare la tabella per i CSV: errore nel salvataggio dei dati in archivio")
												loMsg.Gruppo = lcErrore
												laMessaggi.Add(loMsg)
												loEsercizio = Nothing
											Else
												If pMostraLogCompleto Then
													loMsg = New CMessaggio(My.Resources.Lvw_Ok16, " - Creata tabella " & loTabella.Descrizione)
													loMsg.Gruppo = lcErrore
													laMessaggi.Add(loMsg)
												End If

												'creo il capitolo solo se ho creato l'esercizio
												loCapitolo = New CCapitolo
												' The chapter is tied to the exercise through the
												' raw Id_Esercizio field, using the Id the exercise
												' received when it was persisted above.
												loCapitolo.getCampo("Id_Esercizio").AsInteger = loTabella.LinkEsercizio.Id
												loCapitolo.LinkTabellaMillesimale = loTabella
												loCapitolo.LinkTipo = loCapitoloTipoGenerale
												loCapitolo.Codice = "CSV"
												loCapitolo.Nome = "CSV"
												loCapitolo.UsaDateEsercizio = True
												loCapitolo.DataInizio = loEsercizio.DataInizio
												loCapitolo.DataFine = loEsercizio.DataFine

												'creo il sottocapitolo
												loSottoCapitolo = loCapitolo.Sottocapitoli.AggiungiNuovo
												loSottoCapitolo.getCampo("Id_Esercizio").AsInteger = loCapitolo.LinkTabellaMillesimale.LinkEsercizio.Id
												loSottoCapitolo.Descrizione = "CSV"
												loSottoCapitolo.Codice = "CSV"
												loSottoCapitolo.UsaTabellaCapitolo = True
												loSottoCapitolo.LinkTabellaMillesimale = loCapitolo.LinkTabellaMillesimale
												loSottoCapitolo.UsaDateCapitolo = True
												loSottoCapitolo.DataInizio = loCapitolo.DataInizio
												loSottoCapitolo.DataFine = loCapitolo.DataFine

												If loCapitolo.Persisti <> ErrorCodes.NO_ERROR Then
													loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Impossibile creare il capitolo/sottocapitolo per i CSV: errore nel salvataggio dei dati in archivio")
													loMsg.Gruppo = lcErrore
													laMessaggi.Add(loMsg)
													loEsercizio = Nothing
												Else
													If pMostraLogCompleto Then
														loMsg = New CMessaggio(My.Resources.Lvw_Ok16, " - Creato capitolo " & loCapitolo.Nome)
														loMsg.Gruppo = lcErrore
														laMessaggi.Add(loMsg)
													End If

													'devo assicurarmi che ci sia il capitolo di spesa "CSV"...
													loEsercizio.Capitoli(True)

													If MainController.IsDebugging AndAlso loEsercizio.Capitoli(False).Count = 0 Then Stop

												End If
											End If
										End If
									End If
								Else 'ho indicato un esercizio ma non esiste
									loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - non è stato trovato l'esercizio " & laCampi(21) & " in cui memorizzare il dato")
									loMsg.Gruppo = lcErrore
									laMessaggi.Add(loMsg)
									loEsercizio = Nothing
								End If
							Else
								'l'ho trovato
							End If

							' From here the row needs an exercise, either found or just created;
							' otherwise nothing more happens for it.
							If AssignedAndSet(loEsercizio) Then 'se l'ho trovato o creato

								'### cerco il conto da pagare
								'se il campo banca è vuoto allora metto in cassa
								If laCampi(24) = "" Then
									loPonteEsercizioConto = loEsercizio.GetContoCorrente(loFilialeCassa.LinkBanca.ABI, loFilialeCassa.CAB, , , , loTipoSoggettoCassa)

									If Not AssignedAndSet(loPonteEsercizioConto) Then
										' Only for CAF archives is a missing cash account created
										' on the fly. The default cash account is added to the
										' condominium, the condominium accounts are reloaded, each
										' active one without an exercise account gets one, and the
										' search is repeated.
										If MainInstaller.AnagraficaStudio.IsArchivioCAF Then
											CSV_AggiungiContoCassaDefault(True, lCondominio, loFilialeCassa)
											loEsercizio.ContiCondominio.Ricarica()
											For Each loPonteCondominioConto As CPonteCondominioConto In loEsercizio.ContiCondominio
												If loPonteCondominioConto.Attivo AndAlso loEsercizio.ContiEsercizio.TrovaDalValoreDelCampo("Id_Conto_Condominio", loPonteCondominioConto.Id).Count = 0 Then
													loPonteCondominioConto.CreaContoEsercizio(loEsercizio)
												End If
											Next
											loPonteEsercizioConto = loEsercizio.GetContoCorrente(loFilialeCassa.LinkBanca.ABI, loFilialeCassa.CAB, , , , loTipoSoggettoCassa)
										End If
									End If
								Else

									'cerco il conto in cui mettere il dato (da chiedere, come avviene come parametro, suggerisco di passare il numero del c/c come chiave primaria)
									loPonteEsercizioConto = loEsercizio.GetContoCorrente_Numero(laCampi(24))
									If Not AssignedAndSet(loPonteEsercizioConto) Then 'se non ho trovato il conto cerco se per caso il dato importato è l'iban
										loPonteEsercizioConto = loEsercizio.GetContoCorrente_IBAN(laCampi(24))
									End If
								End If

								' A missing account blocks the row only when it has an invoice
								' payment date (column 14) or a withholding payment date (column
								' 16). A row without payment dates goes on and records the invoice
								' with no payment.
								If (CSV_LeggiCampoData(laCampi(14)) <> Nothing OrElse CSV_LeggiCampoData(laCampi(16)) <> Nothing) AndAlso Not AssignedAndSet(loPonteEsercizioConto) Then

									If laCampi(24) = "" Then
										loMsg = New CMessaggio(My.Resources.Lvw_Warning16, lCondominio.Nome & " - impossibile trovare il conto standard (ABI: " & loFilialeCassa.LinkBanca.ABI & ", CAB: " & loFilialeCassa.CAB & ") in cui registrare il pagamento")
										loMsg.Gruppo = lCondominio.Nome & " - " & loEsercizio.NomeEsteso
										laMessaggi.Add(loMsg)
									Else
										loMsg = New CMessaggio(My.Resources.Lvw_Warning16, lCondominio.Nome & " - conto pagamento " & laCampi(24) & " non trovato")
										loMsg.Gruppo = lCondominio.Nome & " - " & loEsercizio.NomeEsteso
										laMessaggi.Add(loMsg)
									End If
								Else

									lbImportoRitenutaAccontoZero = CSV_LeggiCampoNumerico(laCampi(12)) = 0

									'#### RITENUTA DI ACCONTO / INTERESSI
									If CSV_LeggiCampoNumerico(laCampi(17)) <> 0 Then
										lcValore = laCampi(16) 'data pagamento
										If Not IsDate(lcValore) Then 'campo data pagamento ritenuta
											loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - Data pagamento ritenta acconto non valida")
											loMsg.Gruppo = lcErrore
											laMessaggi.Add(loMsg)

											lbImportatoPagamentoRitenuta = True
										End If

										'completo la data se manca
										lcValore = laCampi(20)
										lcMese = lcValore.ToLower
										' Month names are matched after lowering, in full or as
										' three-letter abbreviations; for example, "Mar" becomes
										' 3. Numeric or unknown values are left as they are for
										' the check that follows.
										Select Case lcMese
											Case "gennaio", "gen"
												laCampi(20) = 1
											Case "febbraio", "feb"
												laCampi(20) = 2
											Case "marzo", "mar"
												laCampi(20) = 3
											Case "aprile", "apr"
												laCampi(20) = 4
											Case "maggio", "mag"
												laCampi(20) = 5
											Case "giugno", "giu"
												laCampi(20) = 6
											Case "luglio", "lug"
												laCampi(20) = 7
											Case "agosto", "ago"
												laCampi(20) = 8
											Case "settembre", "set"
												laCampi(20) = 9
											Case "ottobre", "ott"
												laCampi(20) = 10
											Case "novembre", "nov"
												laCampi(20) = 11
											Case "dicembre", "dic"
												laCampi(20) = 12
										End Select

										lcValore = laCampi(20)
										' The month must end up as a number from 1 to 12. Because
										' laCampi(20) is overwritten above, the converted value is
										' the one later stored as MeseRiferimento.
										If Not IsNumeric(lcValore) OrElse CInt(lcValore) <= 0 OrElse CInt(lcValore) > 12 Then
											loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - Mese riferimento errato o mancante")
											loMsg.Gruppo = lcErrore
											laMessaggi.Add(loMsg)
											lbImportatoPagamentoRitenuta = True
										End If

										lcValore = laCampi(14)
										' The invoice payment date is derived only when the
										' withholding checks have passed. It is built from "01/",
										' the reference month and the year of the withholding
										' payment date, so month 3 and year Y give the string
										' "01/3/Y"; the result is written back into column 14.
										If Not IsDate(lcValore) AndAlso Not lbImportatoPagamentoRitenuta Then
											lcValore = laCampi(16) 'cerco la data di pagamento della ritenuta d'acconto
											If IsDate(lcValore) Then
												laCampi(14) = FormattaData(CDate("01/" & laCampi(20) & "/" & CDate(laCampi(16)).Year))
											Else
												loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - Data pagamento fattura non corretta")
												loMsg.Gruppo = lcErrore
												laMessaggi.Add(loMsg)
												lbImportatoPagamentoRitenuta = True
											End If
										End If
									End If


									Dim loElencoFatture As CPerCollection

									' Duplicate detection: an invoice counts as the same when
									' supplier, date and trimmed number match and it is linked to
									' an accounting registration.
									If Not lbImportatoPagamentoRitenuta Then
										'guardo se ho già importato la fattura
										loElencoFatture = New CPerCollection(True, "", MainDB)
										loElencoFatture.CaricaElementi(GetType(CFattura), "")
										loElencoFatture.ListaCondizioni.AggiungiFiltro(, "Id_Anagrafica", " = ", CStr(lFornitore.Id))
										loElencoFatture.ListaCondizioni.AggiungiFiltro(, "Data", " = ", MainDB.SqlDate(laCampi(5)))
										loElencoFatture.ListaCondizioni.AggiungiFiltro(, "Numero_Fattura", " = ", MainDB.SqlString(laCampi(6).Trim))
										loElencoFatture.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Id", " = ", "Fatture.Id_Registrazione_Contabile")
										loElencoFatture.Carica()

										' Cleared for each row so that registrations of the
										' previous row are never paid again.
										loRegistrazione = Nothing
										loRegistrazioneRitenuta = Nothing
										lRegistrazioneRitenutaInteressi = Nothing

										' One match reuses the stored registration and its
										' withholding registration, so a re-imported row only adds
										' payments it does not have yet. Several matches are
										' reported, and since loRegistrazione stays empty, no
										' payment is made.
										If loElencoFatture.Count = 1 Then
											loFattura = loElencoFatture(0)
											loRegistrazione = loFattura.LinkRegistrazioneContabile
											loRegistrazioneRitenuta = loRegistrazione.GetRegistrazioneConRitenutaAcconto(eTipoRitenutaAcconto.eTRA_Ritenuta)
										ElseIf loElencoFatture.Count = 0 Then
											'la fattura non esiste ancora, la devo importare

											'### creo la registrazione contabile
											loRegistrazione = New CRegistrazioneContabile
											loRegistrazione.LinkEsercizio = loEsercizio
											loRegistrazione.LinkTipo = loTipoRegitrazioneConsuntivo
											loRegistrazione.Data = laCampi(5)
											' Each new registration, including the withholding and
											' interest ones below, takes its number from
											' GetNuovoNumeroRegistrazione right before it is
											' saved.
											loRegistrazione.Numero = loRegistrazione.GetNuovoNumeroRegistrazione
											loRegistrazione.Descrizione = laCampi(2) & " - ft.n." & laCampi(6).Trim & " del " & laCampi(5)

											'creo le righe della registrazione (l'ottimale sarebbe poter importare più fatture e non solo una, dipende anche da come viene sviluppato il CSV...)
											loRigaFattura = loRegistrazione.Dettagli.AggiungiNuovo
											' Example: with column 11 not numeric, a total of 1220
											' in column 13 and a withholding of 200 in column 12
											' give a net of 1020. The net is written back into
											' column 11, so the invoice's Netto below reads the
											' same value.
											If Not IsNumeric(laCampi(11)) Then
												laCampi(11) = CSV_LeggiCampoNumerico(laCampi(13)) - CSV_LeggiCampoNumerico(laCampi(12))
											End If
											loRigaFattura.Importo = FormattaValuta(CDec(laCampi(11)), False)

											'inserisco anche le fatture
											If laCampi(22) <> "" Then
												' Column 22 names the chapter and column 23 the
												' subchapter description. With column 22 blank, both
												' default to "CSV", the ones created with the
												' default exercise.
												loCapitolo = loEsercizio.Capitoli(False).TrovaIlPrimoDalValoreDelCampo("Nome", laCampi(22))
											Else
												loCapitolo = loEsercizio.Capitoli(False).TrovaIlPrimoDalValoreDelCampo("Nome", "CSV")
											End If

											'posso decidere se creare anche il capitolo cerco
											If AssignedAndSet(loCapitolo) Then
												If laCampi(22) <> "" Then
													loSottoCapitolo = loCapitolo.Sottocapitoli.TrovaIlPrimoDalValoreDelCampo("Descrizione", laCampi(23))
												Else
													loSottoCapitolo = loCapitolo.Sottocapitoli.TrovaIlPrimoDalValoreDelCampo("Descrizione", "CSV")
												End If
												If AssignedAndSet(loSottoCapitolo) Then
													loRigaFattura.LinkSottocapitolo = loSottoCapitolo

													loFattura = loRegistrazione.Fatture.AggiungiNuovo
													loFattura.LinkAnagrafica = lFornitore
													loFattura.LinkTipoFattura = loTipoFattura
													loFattura.Numero = laCampi(6).Trim
													loFattura.Data = laCampi(5)
													loFattura.ImportoNonImponibile = CSV_LeggiCampoNumerico(laCampi(7))
													loFattura.Imponibile = CSV_LeggiCampoNumerico(laCampi(8))
													loFattura.IVA = CSV_LeggiCampoNumerico(laCampi(10))
													loFattura.RitenutaPrevidenziale = CSV_LeggiCampoNumerico(laCampi(9))
													loFattura.RitenutaAcconto = CSV_LeggiCampoNumerico(laCampi(12))
													loFattura.Netto = CSV_LeggiCampoNumerico(laCampi(11)) 'deve essere = Totale_Importo - Rit_Interessi - Rit_Acconto, (laCampi(13))
													' Example: Netto 1020 plus RitenutaAcconto 200 gives
													' Totale 1220, so the total is rebuilt from the net
													' and column 13 is not read here.
													loFattura.Totale = loFattura.Netto + loFattura.RitenutaAcconto
													' RegimeMinimi is copied from the supplier only for
													' invoices without VAT.
													If loFattura.IVA = 0 Then loFattura.RegimeMinimi = lFornitore.IsRegimeMinimi

													' Only the registration is persisted here; the
													' detail row and the invoice were added through its
													' own collections.
													If loRegistrazione.Persisti() <> ErrorCodes.NO_ERROR Then
														loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Memorizzazione della fattura: errore nel salvataggio dei dati in archivio")
														loMsg.Gruppo = lcErrore
														laMessaggi.Add(loMsg)
														loRegistrazione = Nothing
													Else
														If pMostraLogCompleto Then
															loMsg = New CMessaggio(My.Resources.Lvw_Ok16, " - Creata la registrazione con la fattura nell'esercizio " & loEsercizio.NomeEsteso)
															loMsg.Gruppo = lcErrore
															laMessaggi.Add(loMsg)
														End If

														lbImportato = True 'e questo significa che posso proseguire nel pagamento

														'#### CREO LE REGISTRAZIONI DELLE RITENUTE: due separate (le tengo separate in entrata ed uscita perché le considero soggetti diversi, per la ritenuta ci sarà anche il versamento dell'F24)


														If Not lbImportoRitenutaAccontoZero Then
															' The withholding registration is derived from the
															' invoice registration, with the invoice's
															' withholding amount and the same date, and gets its
															' own number.
															loRegistrazioneRitenuta = loRegistrazione.InizializzaRegistrazioneConRitenutaAcconto(, eTipoRitenutaAcconto.eTRA_Ritenuta, loFattura.RitenutaAcconto, loRegistrazione.Data)
															loRegistrazioneRitenuta.Numero = loRegistrazione.GetNuovoNumeroRegistrazione

															If loRegistrazioneRitenuta.Persisti() <> ErrorCodes.NO_ERROR Then
																loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Memorizzazione della ritenuta: errore nel salvataggio dei dati in archivio")
																loMsg.Gruppo = lcErrore
																laMessaggi.Add(loMsg)
																loRegistrazioneRitenuta = Nothing
															Else
																If pMostraLogCompleto Then
																	loMsg = New CMessaggio(My.Resources.Lvw_Ok16, " - Creata la registrazione con la ritenuta nell'esercizio " & loEsercizio.NomeEsteso)
																	loMsg.Gruppo = lcErrore
																	laMessaggi.Add(loMsg)
																End If

																lbImportato = True 'e questo significa che posso proseguire nel pagamento
															End If
														End If
													End If
												Else
													loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - non è stato trovato il sottocapitolo (" & laCampi(23) & ") in cui registrare il dato")
													loMsg.Gruppo = lcErrore
													laMessaggi.Add(loMsg)

													' A missing chapter or subchapter stops the row: the
													' stop flag skips the payment steps, and the row is
													' not counted.
													lbImportatoPagamentoRitenuta = True
												End If
											Else
												loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - non è stato trovato il capitolo (" & laCampi(22) & ") in cui registrare il dato")
												loMsg.Gruppo = lcErrore
												laMessaggi.Add(loMsg)

												lbImportatoPagamentoRitenuta = True
											End If


										Else
											loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Questa fattura risulta già memorizzata " & loElencoFatture.Count & "volte...")
											loMsg.Gruppo = lcErrore
											laMessaggi.Add(loMsg)
										End If
									End If

									If Not lbImportatoPagamentoRitenuta Then

										'memorizzo il pagamento della fattura e delle eventuali ritenute
										If AssignedAndSet(loRegistrazione) Then

											' The invoice payment is stored only when column 14
											' reads as a date. It is treated as already present
											' when a payment with the same date and the amount in
											' column 15 exists on the registration.
											If CSV_LeggiCampoData(laCampi(14)) <> Nothing Then 'campo data pagamento fattura

												'prima controllo che non ci sia già

												If loRegistrazione.Pagamenti.TrovaDalValoreDeiCampi("Data = " & FormattaData(CDate(laCampi(14))) & ";Importo = " & laCampi(15), True, True, True).Count = 0 Then
													' The payment is drawn from the account found above,
													' with the value date equal to the payment date. It
													' is saved by persisting the whole registration
													' again.
													loPagamentoFattura = loRegistrazione.Pagamenti.AggiungiNuovo
													loPagamentoFattura.InizializzaDaRegistrazioneContabile()
													loPagamentoFattura.Importo = laCampi(15)
													loPagamentoFattura.LinkContoEsercizio = loPonteEsercizioConto
													loPagamentoFattura.Data = CDate(laCampi(14))
													loPagamentoFattura.Valuta = loPagamentoFattura.Data

													If loRegistrazione.Persisti() <> ErrorCodes.NO_ERROR Then
														loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Pagamento della fattura: errore nel salvataggio dei dati in archivio")
														loMsg.Gruppo = lcErrore
														laMessaggi.Add(loMsg)
														loRegistrazione = Nothing

														' A failed payment save sets the stop flag, so the
														' withholding and interest payments of this row are
														' skipped as well.
														lbImportatoPagamentoRitenuta = True

													Else
														If pMostraLogCompleto Then
															loMsg = New CMessaggio(My.Resources.Lvw_Ok16, " - Creato pagamento fattura di " & FormattaValuta(loPagamentoFattura.Importo) & " del " & FormattaData(loPagamentoFattura.Data))
															loMsg.Gruppo = lcErrore
															laMessaggi.Add(loMsg)
														End If

														lbImportato = True 'e questo significa che posso proseguire nel pagamento
													End If
												Else
													If pMostraLogCompleto Then
														loMsg = New CMessaggio(My.Resources.Lvw_Info16, " - Già importato: pagamento fattura di " & FormattaValuta(CDec(laCampi(15))) & " del " & FormattaData(CDate(laCampi(14))))
														loMsg.Gruppo = lcErrore
														laMessaggi.Add(loMsg)
													End If

													lbGiaImportato = True 'e questo significa che posso proseguire nel pagamento
												End If

											End If
										End If

										' The withholding payment needs a withholding
										' registration, either just created or found with an
										' existing invoice, and a valid date in column 16. Its
										' amount comes from column 17, and duplicates are detected
										' by date and amount.
										If Not lbImportatoPagamentoRitenuta AndAlso AssignedAndSet(loRegistrazioneRitenuta) AndAlso CSV_LeggiCampoData(laCampi(16)) <> Nothing Then
											'campo data pagamento ritenuta d'acconto
											If loRegistrazioneRitenuta.Pagamenti.TrovaDalValoreDeiCampi("Data = " & FormattaData(CDate(laCampi(16))) & ";Importo = " & laCampi(17), True, True, True).Count = 0 Then
												loPagamentoRitenuta = loRegistrazioneRitenuta.Pagamenti.AggiungiNuovo
												loPagamentoRitenuta.InizializzaDaRegistrazioneContabile()
												loPagamentoRitenuta.Importo = laCampi(17)
												loPagamentoRitenuta.LinkContoEsercizio = loPonteEsercizioConto
												loPagamentoRitenuta.Data = CDate(laCampi(16))
												loPagamentoRitenuta.Valuta = loPagamentoRitenuta.Data
												loPagamentoRitenuta.MeseRiferimento = laCampi(20)
												' Val reads the leading number of column 19, so text
												' that is not a number gives 0 and falls to Case
												' Else. That case uses the supplier's own code and
												' adds a warning.
												Select Case Val(laCampi(19))
													Case 1019
														loPagamentoRitenuta.LinkCodiceTributo = loCodiceTributo_1019
													Case 1020
														loPagamentoRitenuta.LinkCodiceTributo = loCodiceTributo_1020
													Case 1040
														loPagamentoRitenuta.LinkCodiceTributo = loCodiceTributoF24_1040
													Case Else
														loPagamentoRitenuta.LinkCodiceTributo = loFattura.LinkAnagrafica.LinkCodiceRitenutaAcconto

														loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - il codice tributo indicato nel file è errato, è stato assegnato quello del fornitore")
														loMsg.Gruppo = lcErrore
														laMessaggi.Add(loMsg)
												End Select

												If loRegistrazioneRitenuta.Persisti() <> ErrorCodes.NO_ERROR Then
													loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Pagamento della ritenuta: errore nel salvataggio dei dati in archivio")
													loMsg.Gruppo = lcErrore
													laMessaggi.Add(loMsg)

													lbImportatoPagamentoRitenuta = True 'questo è un errore grave...

													loRegistrazioneRitenuta = Nothing
												Else
													If pMostraLogCompleto Then
														loMsg = New CMessaggio(My.Resources.Lvw_Ok16, " - Creato pagamento ritenuta di " & FormattaValuta(loPagamentoRitenuta.Importo) & " del " & FormattaData(loPagamentoRitenuta.Data))
														loMsg.Gruppo = lcErrore
														laMessaggi.Add(loMsg)
													End If

													lbImportato = True 'e questo significa che posso proseguire nel pagamento

													' A tax code used for a saved payment becomes the
													' supplier's default when the supplier has none yet,
													' so later rows without a valid code can fall back
													' to it.
													If AssignedAndSet(loPagamentoRitenuta.LinkCodiceTributo) AndAlso Not AssignedAndSet(lFornitore.LinkCodiceRitenutaAcconto) Then
														lFornitore.LinkCodiceRitenutaAcconto = loPagamentoRitenuta.LinkCodiceTributo
														lFornitore.getCampo("Id_Codice_Tributo_F24").SelfUpdate()
													End If
												End If
											Else
												If pMostraLogCompleto Then
													loMsg = New CMessaggio(My.Resources.Lvw_Info16, " - Già importato: pagamento ritenuta di " & FormattaValuta(CDec(laCampi(17))) & " del " & FormattaData(CDate(laCampi(16))))
													loMsg.Gruppo = lcErrore
													laMessaggi.Add(loMsg)
												End If

												lbGiaImportato = True 'e questo significa che posso proseguire nel pagamento
											End If

											'### 3.3 Pagamento degli interessi legali su ritenuta di acconto
											If Not lbImportatoPagamentoRitenuta AndAlso IsNumeric(laCampi(18)) Then
												'se ho valorizzato gli interessi sulla ritenuta devo creare una registrazione dove memorizzare questo dato

												'l'uso della registrazione Ritenuta per memorizzare i pagamenti degli eventuali importi aggiuntivi (Interessi e oblazioni) potrebbe non essere una scelta azzeccata sotto il profilo della consequenzialità contabile, ma, visto che potrebbe essere conveniente in termini di semplicità di gestione, la adotto comunque
												If CDbl(laCampi(18)) <> 0 Then

													lRegistrazioneRitenutaInteressi = loRegistrazione.GetRegistrazioneConRitenutaAcconto(eTipoRitenutaAcconto.eTRA_Interesse)

													If Not AssignedAndSet(lRegistrazioneRitenutaInteressi) Then
														lRegistrazioneRitenutaInteressi = loRegistrazione.InizializzaRegistrazioneConRitenutaAcconto(, eTipoRitenutaAcconto.eTRA_Interesse, CDbl(laCampi(18)), loRegistrazione.Data)
														lRegistrazioneRitenutaInteressi.Numero = loRegistrazione.GetNuovoNumeroRegistrazione

														If lRegistrazioneRitenutaInteressi.Persisti() <> ErrorCodes.NO_ERROR Then
															loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Memorizzazione degli interessi: errore nel salvataggio dei dati in archivio")
															loMsg.Gruppo = lcErrore
															laMessaggi.Add(loMsg)
														Else
															If pMostraLogCompleto Then
																loMsg = New CMessaggio(My.Resources.Lvw_Ok16, " - Creata la registrazione con gli interessi nell'esercizio " & loEsercizio.NomeEsteso)
																loMsg.Gruppo = lcErrore
																laMessaggi.Add(loMsg)
															End If

															lbImportato = True 'e questo significa che posso proseguire nel pagamento
														End If
													End If

													' The interest payment uses the withholding payment
													' date in column 16 and the amount in column 18. It
													' follows the same account, month and tax-code rules
													' as the withholding payment.
													If Not lbImportatoPagamentoRitenuta AndAlso CSV_LeggiCampoData(laCampi(16)) <> Nothing Then
														'pagamento degli interessi
														'campo data pagamento ritenuta d'acconto
														If lRegistrazioneRitenutaInteressi.Pagamenti.TrovaDalValoreDeiCampi("Data = " & FormattaData(CDate(laCampi(16))) & ";Importo = " & laCampi(18), True, True, True).Count = 0 Then
															loPagamentoRitenutaAcconto = lRegistrazioneRitenutaInteressi.Pagamenti.AggiungiNuovo
															loPagamentoRitenutaAcconto.InizializzaDaRegistrazioneContabile()
															loPagamentoRitenutaAcconto.Importo = laCampi(18)
															loPagamentoRitenutaAcconto.LinkContoEsercizio = loPonteEsercizioConto
															loPagamentoRitenutaAcconto.Data = CDate(laCampi(16))
															loPagamentoRitenutaAcconto.Valuta = loPagamentoRitenutaAcconto.Data
															loPagamentoRitenutaAcconto.MeseRiferimento = laCampi(20)
															Select Case Val(laCampi(19))
																Case 1019
																	loPagamentoRitenutaAcconto.LinkCodiceTributo = loCodiceTributo_1019
																Case 1020
																	loPagamentoRitenutaAcconto.LinkCodiceTributo = loCodiceTributo_1020
																Case 1040
																	loPagamentoRitenutaAcconto.LinkCodiceTributo = loCodiceTributoF24_1040
																Case Else
																	loPagamentoRitenutaAcconto.LinkCodiceTributo = loFattura.LinkAnagrafica.LinkCodiceRitenutaAcconto

																	loMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - il codice tributo indicato nel file è errato, è stato assegnato quello del fornitore")
																	loMsg.Gruppo = lcErrore
																	laMessaggi.Add(loMsg)
															End Select

															If lRegistrazioneRitenutaInteressi.Persisti() <> ErrorCodes.NO_ERROR Then
																loMsg = New CMessaggio(My.Resources.Lvw_Errore16, " - Pagamento degli interessi: errore nel salvataggio dei dati in archivio")
																loMsg.Gruppo = lcErrore
																laMessaggi.Add(loMsg)

																lbImportatoPagamentoRitenuta = True

																lRegistrazioneRitenutaInteressi = Nothing

															Else
																If pMostraLogCompleto Then
																	loMsg = New CMessaggio(My.Resources.Lvw_Ok16, " - Creato pagamento interessi di " & FormattaValuta(loPagamentoRitenutaAcconto.Importo) & " del " & FormattaData(loPagamentoRitenutaAcconto.Data))
																	loMsg.Gruppo = lcErrore
																	laMessaggi.Add(loMsg)
																End If

																lbImportato = True 'e questo significa che posso proseguire nel pagamento
															End If
														Else
															If pMostraLogCompleto Then
																loMsg = New CMessaggio(My.Resources.Lvw_Info16, " - Già importato: pagamento interessi di " & FormattaValuta(CDec(laCampi(18))) & " del " & FormattaData(CDate(laCampi(16))))
																loMsg.Gruppo = lcErrore
																laMessaggi.Add(loMsg)
															End If

															lbGiaImportato = True 'e questo significa che posso proseguire nel pagamento
														End If
													End If
												End If
											End If
										End If

										' A row that created anything counts as imported, even if
										' some parts were already present. Only rows where
										' everything was found count as previously imported, and
										' rows stopped before this point count as neither.
										If lbImportato Then
											lNumeroFattureImportateOk = lNumeroFattureImportateOk + 1
										ElseIf lbGiaImportato Then
											lNumeroFattureImportatePrecedentemente = lNumeroFattureImportatePrecedentemente + 1
										End If

									End If

								End If
							End If
						End If
					End If
				End If

				' The form is refreshed every 20 rows, not on each row.
				If pMostraProgresso AndAlso (lnColonna Mod 20 = 0) Then loProgresso.Aggiorna(lnColonna, "Importazione dati", "Importati " & lnColonna & " elementi...")
			Next

		Catch ex As Exception
			' Any exception ends the loop. Its message is put first in the list and the raw text
			' of the last row read follows, while rows saved before the failure stay saved.
			loMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, "Errori")
			laMessaggi.Insert(0, loMsg)
			If lcDatiFattura <> "" Then
				loMsg = New CMessaggio(My.Resources.Lvw_Errore16, "ultima riga letta:" & vbNewLine & lcDatiFattura, "Errori")
				LOG_AggiungiMessaggio(laMessaggi, loMsg)
			End If
		End Try

		If pMostraProgresso Then loProgresso.Close()

		' Example: 10 rows, 7 created and 2 found complete give "Importate 7 fatture su 10 (2
		' righe erano già state importate)". The remaining row appears only through its own
		' messages.
		Dim lcFinale As String = "Importate " & lNumeroFattureImportateOk & " fatture su " & lNumeroFattureTotali
		If lNumeroFattureImportatePrecedentemente <> 0 Then
			lcFinale = lcFinale & " (" & lNumeroFattureImportatePrecedentemente & " righe erano già state importate)"
		End If
		loMsg = New CMessaggio(My.Resources.Lvw_Info16, lcFinale, "")
		loMsg.Gruppo = "Risultato"
		laMessaggi.Add(loMsg)
		' The summary was just added, so the list is not empty here and the result window opens
		' each time the Sub gets this far.
		If laMessaggi.Count > 0 Then
			Dim lfrmMessaggio As New frmMessaggio
			lfrmMessaggio.Carica(eTipoFrmMessaggio.NormaleSenzaStili, laMessaggi, "FATTURE CSV", , "Risultato importazione fatture", "Dettagli")
		End If
	End Sub


End Module
