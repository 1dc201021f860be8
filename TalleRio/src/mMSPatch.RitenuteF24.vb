' Holds one-off data repair routines. They share one signature, a sender plus a CheckedListBox
' that none of them reads, and each returns True when its repair went through. Some send one SQL
' statement through MainDB.EseguiSql, log any exception through MainController.ScriviLog and
' return False. Others build a CPerCollection: CaricaElementi sets the type, ListaCondizioni adds
' filters, and Carica runs the query, all in that order. They then fix each object in memory and
' write it back with Persisti. The rest create catalog entries or parameters. No routine calls
' another.
Imports TalleRio.FunzioniGlobali

Partial Public Module mMSPatch
	''' <summary>
	''' Deletes F24 treasury detail rows whose id_f24 points to no F24 row. The LEFT JOIN with
	''' "f24.id is null" picks exactly those unmatched details. Returns True only when EseguiSql
	''' reports srOk.
	''' </summary>
	Public Function PatchEliminaDettagliOrfaniF24(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vSql As String = ""
		vSql = "Delete from f24erariodettaglio"
		vSql &= " Where f24erariodettaglio.id IN"
		vSql &= " (select f24erariodettaglio.id from f24erariodettaglio Left Join f24 on f24.Id = f24erariodettaglio.id_f24 where f24.id is null)"
		Try
			Return MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srOk
		Catch ex As Exception
			MainController.ScriviLog(TipoLog.Errore, "Errore nell'eliminazione dei dettagli orfani degli F24", "Patch", ex.Message, Nothing)
			Return False
		End Try
	End Function

	''' <summary>
	''' Fills missing due and paid amounts on accounting registrations. If a Persisti fails, the
	''' loop stops at that registration and returns False, and the ones already saved stay saved.
	''' </summary>
	Public Function PatchImportoDovutoEPagatoRendiconto(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vCollPag As CPerCollection
		Dim vReg As CRegistrazioneContabile
		Dim vFilter As String

		PatchImportoDovutoEPagatoRendiconto = True

		vCollPag = New CPerCollection(True, vSender, MainDB)
		' The subquery selects rows where either amount is NULL. The loop recomputes a field only
		' when it reads 0, so a nonzero amount on a selected row is left as it is.
		vFilter = "(Select Id From RegistrazioniContabili"
		vFilter &= " Where (Importo is null) or (Importo_Pagato is null))"
		vCollPag.CaricaElementi(GetType(CRegistrazioneContabile), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
		vCollPag.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", vFilter, "", False, " AND ", "", "", Nothing, Nothing)
		vCollPag.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
		For Each vReg In vCollPag
			If vReg.Importo = 0 Then
				vReg.Importo = vReg.GetImporto()
			End If
			If vReg.ImportoPagato = 0 Then
				vReg.ImportoPagato = vReg.GetPagato(Date.MinValue, Date.MinValue, True)
			End If
			If vReg.Persisti(False, True, True, Nothing, False, True, True) <> SqlRisultato.srOk Then
				PatchImportoDovutoEPagatoRendiconto = False
				Exit For
			End If
		Next
	End Function

	''' <summary>
	''' Runs the count query only as a probe. If it throws, the routine returns False with no log
	''' and no update. Otherwise it sets 'S' on rows marked 'N' and last updated before today. For
	''' example, a row updated yesterday changes, but one updated today keeps 'N'.
	''' </summary>
	Public Function PatchIndirizziDefaultTipo(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vSql As String = ""

		vSql = "select Count(default_per_tipo) from indirizzi"
		Try
			' The value read is discarded. Only whether the query raises an exception matters
			' here.
			MainDB.LeggiDaSql(vSql, False)
			vSql = "Update indirizzi set default_per_tipo = 'S' where default_per_tipo = 'N' and data_agg < " & MainDB.SqlDate(Today)
			Try
				Return MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srOk
			Catch ex As Exception
				MainController.ScriviLog(TipoLog.Errore, "Errore nell'update del default_per_tipo di Indirizzi", "Patch", ex.Message, Nothing)
				Return False
			End Try
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Passes vSender with no database and iterates straight after CaricaElementi (third argument
	''' True) with no Carica call, like PatchAggiornaDescrizioneBreveFatturaStudio. It always
	''' returns True, whatever each AssegnaAlmenoUnDefaultPerTipo call does.
	''' </summary>
	Public Function PatchIndirizziAssegnaDefaultTipo(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vColl As CPerCollection

		vColl = New CPerCollection(True, vSender, Nothing)
		vColl.CaricaElementi(GetType(CAnagrafica), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
		For Each vAna As CAnagrafica In vColl
			vAna.AssegnaAlmenoUnDefaultPerTipo()
		Next
		Return True
	End Function

	''' <summary>
	''' Has no WHERE clause, so every parameter row becomes active, including rows that were
	''' deliberately set inactive.
	''' </summary>
	Public Function PatchSuParametriAttivi(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vSql As String = "Update parametri set Attivo = 'S'"
		Try
			Return MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srOk
		Catch ex As Exception
			MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare lo stato attivo dei parametri", "sconosciuto", ex.Message, Nothing)
			Return False
		End Try
	End Function

	''' <summary>
	''' Looks up a catalog by a fixed Master_Guid and stores whether it was found. The routine
	''' returns False in every case, found or not.
	''' </summary>
	Public Function PatchSuCatalogoTipiFlusso(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vCatalogo As CCatalogo
		Dim dummy As Boolean

		vCatalogo = MainDB.CaricaOggettoDaCampoTesto(GetType(CCatalogo), "Master_Guid", "1a665605-57df-4b27-968f-0e5c489164f5", False, True, False)
		dummy = Assigned(vCatalogo)

		Return False
	End Function

	''' <summary>
	''' Rebuilds the Saldo_Sezione column on the CDisposizione402_F24 table inside one transaction.
	''' It drops the column, then re-adds it from the field definition getCampo returns now. Values
	''' already stored in that column are lost. The routine returns True only if both the ALTER and
	''' the commit succeed.
	''' </summary>
	Public Function PatchSuSaldoSezione(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim idTrans As Integer
		Dim vDisp As CDisposizione402_F24
		Dim vSql As String

		idTrans = MainDB.IniziaTransazione("PatchSuSaldoSezione")
		vDisp = New CDisposizione402_F24
		' The result of EliminaCampo is not checked. The ALTER below decides the outcome.
		MainDB.EliminaCampo("Saldo_Sezione", vDisp.NomeTabella, "")

		vSql = MainDB.AggiungiCampo("ALTER TABLE " & vDisp.NomeTabella & " ", vDisp.getCampo("Saldo_Sezione"))
		If MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srOk Then
			Return (MainDB.ConfermaTransazione(idTrans) = SqlRisultato.srOk)
		End If
		' A failed ALTER rolls the drop back, and the patch reports False.
		MainDB.AnnullaTransazione()
		Return False
	End Function

	''' <summary>
	''' Only NULL rows are touched, so running the patch again leaves values already set unchanged.
	''' </summary>
	Public Function PatchImpostaInteresseF24(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vSql As String = "Update registrazionicontabili set Interesse_F24 = 'N' where Interesse_F24 is null"
		Try
			Return MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srOk
		Catch ex As Exception
			MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Interesse_F24 in RegistrazioniContabili", "sconosciuto", ex.Message, Nothing)
			Return False
		End Try
	End Function

	''' <summary>
	''' Links F24 treasury detail rows that have no accounting registration to a registration of the
	''' invoice that carries a withholding. It returns False if any save fails, but it keeps
	''' processing the remaining details.
	''' </summary>
	Public Function PatchImpostaRegistrazioneContabileErarioF24(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vCollF24 As CPerCollection
		Dim vFilterIn As String
		Dim vF24Dettaglio As CF24_Erario_Dettaglio
		Dim vFattura As CFattura
		Dim vNumeroAggiornati As Integer
		Dim vRisultato As Boolean

		vFilterIn = "(select F24ErarioDettaglio.id"
		vFilterIn &= " from F24ErarioDettaglio"
		vFilterIn &= " where"
		vFilterIn &= " (F24ErarioDettaglio.Id_Registrazione_Contabile Is Null)"
		vFilterIn &= ")"
		vCollF24 = New CPerCollection(True, Nothing, MainDB)
		vCollF24.CaricaElementi(GetType(CF24_Erario_Dettaglio), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
		vCollF24.ListaCondizioni.AggiungiFiltro("",
			  "Id",
			  " IN ",
			  vFilterIn, "", True, " AND ", "", "", Nothing, Nothing)


		vCollF24.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

		vRisultato = True
		vNumeroAggiornati = 0
		For Each vF24Dettaglio In vCollF24
			vFattura = CType(vF24Dettaglio.getCampo("Id_Fattura"), CPerLinkField).LinkedElement
			' Tax code 8948 takes the invoice registration of type eTRA_Mora, and every other code
			' takes eTRA_Ritenuta.
			If vF24Dettaglio.LinkCodiceTributo.Valore = "8948" Then
				vF24Dettaglio.LinkRegistrazioneContabile = vFattura.LinkRegistrazioneContabile.GetRegistrazioneConRitenutaAcconto(eTipoRitenutaAcconto.eTRA_Mora)
			Else
				vF24Dettaglio.LinkRegistrazioneContabile = vFattura.LinkRegistrazioneContabile.GetRegistrazioneConRitenutaAcconto(eTipoRitenutaAcconto.eTRA_Ritenuta)
			End If
			If Not AssignedAndSet(vF24Dettaglio.LinkRegistrazioneContabile) Then
				' Only for the installation whose studio client code is "000058", a fallback looks
				' for a payment that references this detail through id_f24_erario_dettaglio and
				' takes that payment's registration.
				If MainInstaller.AnagraficaStudio.CodiceCliente = "000058" Then		'** Scialuppa di salvataggio **
					Dim vPag As CRegistrazioneContabile_Pagamento
					vPag = MainDB.CaricaOggettoDaCampoNumerico(GetType(CRegistrazioneContabile_Pagamento), "id_f24_erario_dettaglio", vF24Dettaglio.Id, True)
					If AssignedAndSet(vPag) Then
						vF24Dettaglio.LinkRegistrazioneContabile = vPag.LinkRegistrazioneContabile
					End If
				End If
			End If
			' Each detail is persisted even when no registration was found. A failure sets the
			' result to False without leaving the loop, unlike
			' PatchImportoDovutoEPagatoRendiconto.
			If vF24Dettaglio.Persisti(True, True, False, Nothing, False, True, True) <> SqlRisultato.srOk Then
				vRisultato = False
			Else
				vNumeroAggiornati += 1
			End If
		Next
		Return vRisultato
	End Function

	''' <summary>
	''' Copies the booking date into Data_Valuta only where the value date is NULL.
	''' </summary>
	Public Function PatchImpostaDataValutaPagamento(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vSql As String = "Update registrazionicontabilipagamenti set Data_Valuta = Data Where Data_Valuta is null"
		Try
			Return MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srOk
		Catch ex As Exception
			MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Data_Valuta in RegistrazioniContabiliPagamenti", "sconosciuto", ex.Message, Nothing)
			Return False
		End Try
	End Function

	''' <summary>
	''' Only NULL rows become 'N', so an explicit 'S' survives a rerun.
	''' </summary>
	Public Function PatchImpostaIgnoraNeiSollecitiGruppiRate(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vSql As String = "Update gruppirate set Ignora_Nei_Solleciti = 'N' where Ignora_Nei_Solleciti is null"
		Try
			Return MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srOk
		Catch ex As Exception
			MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Ignora_Nei_Solleciti in gruppi rate", "sconosciuto", ex.Message, Nothing)
			Return False
		End Try
	End Function

	''' <summary>
	''' For each condominium with no privacy manager, it uses the anagrafica id of the fiscal
	''' representative. SelfUpdate(False) writes just that field. The first failure stops the loop,
	''' and the updates already written stay.
	''' </summary>
	Public Function PatchResponsabileTrattamentoPrivacy(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vColl As CPerCollection
		Dim vCondominio As CCondominio
		Dim vRis As SqlRisultato

		vColl = New CPerCollection(True, Nothing, MainDB)
		vColl.CaricaElementi(GetType(CCondominio), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
		vColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

		vRis = SqlRisultato.srOk
		For Each vCondominio In vColl
			If Not AssignedAndSet(vCondominio.LinkResponsabilePrivacy) Then
				vCondominio.getCampo("Id_Responsabile_Privacy").AsInteger = vCondominio.LinkRappresentanteFiscale.LinkAnagrafica.Id
				vRis = vCondominio.getCampo("Id_Responsabile_Privacy").SelfUpdate(False)
				If vRis <> SqlRisultato.srOk Then
					Exit For
				End If
			End If
		Next

		Return (vRis = SqlRisultato.srOk)
	End Function

	''' <summary>
	''' Fills Mese_Riferimento on withholding payments from 2012 onward where it is NULL. Exceptions
	''' on one payment are logged, mark the whole result as failed, and the loop goes on with the
	''' next payment.
	''' </summary>
	Public Function PatchMeseRiferimentoRitAcc(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vColl As CPerCollection
		Dim vRitenuta As CRegistrazioneContabile_Pagamento
		Dim vPagPrecedente As CRegistrazioneContabile_Pagamento
		Dim vRis As SqlRisultato
		Dim vNumAggiornati As Integer
		Dim vMese As Integer
		Dim vData As Date

		vColl = New CPerCollection(True, Nothing, MainDB)
		vColl.CaricaElementi(GetType(CRegistrazioneContabile_Pagamento), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
		vColl.ListaCondizioni.AggiungiFiltro("", "Mese_Riferimento", " Is ", "Null", "", True, " AND ", "", "", Nothing, Nothing)
		vColl.ListaCondizioni.AggiungiFiltro("", "Anno_Rit_Acc", " >= ", "2012", "", True, " AND ", "", "", Nothing, Nothing)
		vColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
		vRis = SqlRisultato.srOk
		vNumAggiornati = 0

		For Each vRitenuta In vColl
			Try
				' Copies the anagrafica's withholding tax code only when the payment has none.
				' Only the last link in the chain is checked, so a missing link in between throws
				' and is caught by the Catch below.
				If Not AssignedAndSet(vRitenuta.LinkCodiceTributo) AndAlso AssignedAndSet(vRitenuta.LinkRegistrazioneContabile.LinkFatturaRitenutaAcconto.LinkAnagrafica.LinkCodiceRitenutaAcconto) Then
					vRitenuta.LinkCodiceTributo = vRitenuta.LinkRegistrazioneContabile.LinkFatturaRitenutaAcconto.LinkAnagrafica.LinkCodiceRitenutaAcconto
				End If
				' In a debug session, execution pauses on one specific registration description.
				' Otherwise the check has no effect.
				If MainController.IsDebugging() AndAlso vRitenuta.LinkRegistrazioneContabile.Descrizione = "Pagamento ritenuta d'acconto su fattura n.28 del 27/11/2012 intestata a VERDI PAOLO" Then
					Stop
				End If
				' Resetting vData to Nothing (Date.MinValue) makes any real payment date compare
				' as later. A vMese of -1 means no month was found.
				vData = Nothing
				vMese = -1
				' Handles only invoices whose registration has exactly one payment. The inner loop
				' then takes the latest date among the valid payments. Example: a valid payment
				' dated 15/03/2013 with AnnoRitAcc 2013 gives month 3. With AnnoRitAcc 2012 the
				' month stays -1 and nothing is saved.
				If vRitenuta.LinkRegistrazioneContabile.LinkFatturaRitenutaAcconto.LinkRegistrazioneContabile.Pagamenti.Count = 1 Then
					For Each vPagPrecedente In vRitenuta.LinkRegistrazioneContabile.LinkFatturaRitenutaAcconto.LinkRegistrazioneContabile.Pagamenti.Validi(True)
						If vData < vPagPrecedente.Data Then
							vData = vPagPrecedente.Data
						End If
					Next
					If vData <> Nothing AndAlso vRitenuta.AnnoRitAcc = vData.Year Then
						vMese = vData.Month
					End If
					If vMese <> -1 Then
						vRitenuta.MeseRiferimento = vMese
						' Appends the FIX0001 tag to SysUtils with "|" as separator. This marks
						' the rows this patch changed.
						vRitenuta.SysUtils = Txt_ConcatenaStringa(vRitenuta.SysUtils, "FIX0001", "|", False)
						Dim vRisPersisti As SqlRisultato = vRitenuta.Persisti(True, True, False, Nothing, False, True, True)
						If vRisPersisti <> SqlRisultato.srOk Then
							' A failed save is remembered as the result, but the loop keeps going.
							vRis = vRisPersisti
						End If
					End If
				End If
				' The counter grows for every payment reached without an exception, including
				' those left unsaved.
				vNumAggiornati += 1
			Catch ex As Exception
				MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il mese di riferimento nei pagamenti delle ritenute", "Ritenute", ex.Message, Nothing)
				vRis = SqlRisultato.srErroreGenerico
			End Try
		Next

		Return (vRis = SqlRisultato.srOk)
	End Function

	''' <summary>
	''' Fills Id_Codice_Tributo on withholding payments from 2012 onward, taking the code from the
	''' anagrafica linked to the invoice. Payments whose anagrafica has no code are skipped.
	''' </summary>
	Public Function PatchCodiceTributoPagamentoRitAcc(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vColl As CPerCollection
		Dim vRitenuta As CRegistrazioneContabile_Pagamento
		Dim vRis As SqlRisultato
		Dim vNumTot As Integer
		Dim vNumAggiornati As Integer

		vColl = New CPerCollection(True, Nothing, MainDB)
		vColl.CaricaElementi(GetType(CRegistrazioneContabile_Pagamento), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
		vColl.ListaCondizioni.AggiungiFiltro("", "Id_Codice_Tributo", " Is ", "Null", "", True, " AND ", "", "", Nothing, Nothing)
		vColl.ListaCondizioni.AggiungiFiltro("", "Anno_Rit_Acc", " >= ", "2012", "", True, " AND ", "", "", Nothing, Nothing)
		vColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
		vRis = SqlRisultato.srOk
		For Each vRitenuta In vColl
			If AssignedAndSet(vRitenuta.LinkRegistrazioneContabile.LinkFatturaRitenutaAcconto.LinkAnagrafica.LinkCodiceRitenutaAcconto) Then
				vRitenuta.LinkCodiceTributo = vRitenuta.LinkRegistrazioneContabile.LinkFatturaRitenutaAcconto.LinkAnagrafica.LinkCodiceRitenutaAcconto
				' Adds the FIX0002 tag, following the same convention as FIX0001 in
				' PatchMeseRiferimentoRitAcc.
				vRitenuta.SysUtils = Txt_ConcatenaStringa(vRitenuta.SysUtils, "FIX0002", "|", False)
				' Also fills a missing financial year from the account's year before saving, so
				' one Persisti writes both fixes.
				If Not AssignedAndSet(vRitenuta.LinkEsercizio) AndAlso AssignedAndSet(vRitenuta.LinkContoEsercizio) Then
					vRitenuta.LinkEsercizio = vRitenuta.LinkContoEsercizio.LinkEsercizio
				End If
				' The first failed save stops the loop. Example: if the 4th of 10 loaded payments
				' fails after 3 saves, the log reads "aggiornati 3 su 10".
				vRis = vRitenuta.Persisti(True, True, False, Nothing, False, True, True)
				If vRis <> SqlRisultato.srOk Then
					Exit For
				End If
				vNumAggiornati += 1
			End If
			vNumTot += 1
		Next
		If vRis <> SqlRisultato.srOk Then
			MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il codice tributo nei pagamenti delle ritenute (aggiornati " & vNumAggiornati & " su " & vColl.Count & ")", "Ritenute", "", Nothing)
		End If

		Return (vRis = SqlRisultato.srOk)
	End Function

	''' <summary>
	''' Any exception from VerificaECostruisciElement is logged as a structure change error for
	''' Disposizione 10 and returns False. Otherwise the routine returns True.
	''' </summary>
	Public Function PatchDisposizione10_CBI(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Try
			MainDB.VerificaECostruisciElement(New CDisposizione10, Nothing, Nothing)
			Return True
		Catch ex As Exception
			MainController.ScriviLog(TipoLog.Errore, "Errore nella modifica della struttura della Disposizione 10 di pagamento", "Patch", ex.Message, Nothing)
			Return False
		End Try
	End Function

	''' <summary>
	''' Loads payments whose Id_Esercizio is 0. Those without a year take it from the account's year
	''' when there is one, and they are saved either way. Failures don't stop the loop and are
	''' logged once at the end with the counts.
	''' </summary>
	Public Function PatchFixIdEsercizioNulloinPagamenti(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vColl As CPerCollection
		Dim vRitenuta As CRegistrazioneContabile_Pagamento
		Dim vRis As Boolean

		vColl = New CPerCollection(True, Nothing, MainDB)
		vRis = True
		vColl.CaricaElementi(GetType(CRegistrazioneContabile_Pagamento), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
		vColl.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", "0", "", True, " AND ", "", "", Nothing, Nothing)
		vColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
		Dim vTotRecord As Integer
		Dim vNumAggiornati As Integer
		For Each vRitenuta In vColl
			If Not AssignedAndSet(vRitenuta.LinkEsercizio) Then
				If AssignedAndSet(vRitenuta.LinkContoEsercizio) Then
					vRitenuta.LinkEsercizio = vRitenuta.LinkContoEsercizio.LinkEsercizio
				End If
				If vRitenuta.Persisti(True, True, False, Nothing, False, True, True) <> SqlRisultato.srOk Then
					vRis = False
				Else
					vNumAggiornati += 1
				End If
			End If
			vTotRecord += 1
		Next
		If Not vRis Then
			MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il conto (aggiornati " & vNumAggiornati & " su " & vColl.Count & ")", "movimenti", "", Nothing)
		End If
		Return vRis
	End Function

	''' <summary>
	''' Sets the Stampe/NumeroComunicazione program parameter to "1" and saves it. Every run
	''' rewrites it to 1, whatever value it held before.
	''' </summary>
	Public Function PatchAggiungiParametroNumeroComunicazione(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vParametro As CParametroSistema

		vParametro = GetParametroProgramma("Stampe", "NumeroComunicazione", True, "", "")
		vParametro.ValoreStringa = "1"
		Return (vParametro.Persisti(True, True, True, Nothing, False, True, True) = SqlRisultato.srOk)
	End Function


	''' <summary>
	''' CatalogoGlobale_Crea must return an object for the "RID" entry in TipiPagamento. Otherwise
	''' the result stays srNonEseguito and the routine returns False.
	''' </summary>
	Public Function PatchAggiungiDatiCatalogoPagamento_RID(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vRisultato As SqlRisultato

		vRisultato = SqlRisultato.srNonEseguito
		If Assigned(CatalogoGlobale_Crea("TipiPagamento", "RID", "Addebito diretto C/C", True, Nothing, True, False, "", "", 0, False)) Then
			vRisultato = SqlRisultato.srOk
		End If
		Return (vRisultato = SqlRisultato.srOk)
	End Function

	''' <summary>
	''' Rebuilds the short description of every studio invoice and saves it. Persisti results are
	''' ignored, so the routine always returns True.
	''' </summary>
	Public Function PatchAggiornaDescrizioneBreveFatturaStudio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vCollFS As CPerCollection
		Dim vFattura As CFatturaStudio

		vCollFS = New CPerCollection(True, Nothing, MainDB)
		vCollFS.CaricaElementi(GetType(CFatturaStudio), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
		For Each vFattura In vCollFS
			vFattura.SysDescrizioneBreve = vFattura.CreaDescrizioneBreve(False)
			vFattura.Persisti(True, True, True, Nothing, False, True, True)
		Next
		Return True

	End Function

	''' <summary>
	''' Same pattern as the RID patch, here for the "AR" entry in TipiImpaginazione.
	''' </summary>
	Public Function PatchAggiungiDatiCatalogoModelloAvvisoRaccomandata(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vRisultato As SqlRisultato

		vRisultato = SqlRisultato.srNonEseguito
		If Assigned(CatalogoGlobale_Crea("TipiImpaginazione", "AR", "Avviso ricevimento", True, Nothing, True, False, "", "", 0, False)) Then
			vRisultato = SqlRisultato.srOk
		End If
		Return (vRisultato = SqlRisultato.srOk)
	End Function

	''' <summary>
	''' ScorporaCodiceFiscaleAnagrafiche collects its messages in vMsg. This routine never reads
	''' them and always returns True.
	''' </summary>
	Public Function PatchScorporaCodiceFiscaleAnagrafica(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vMsg As New List(Of CMessaggio)

		ScorporaCodiceFiscaleAnagrafiche(vMsg, "Scorporo codice fiscale")
		Return True
	End Function

	''' <summary>
	''' Same catalog pattern, adding code 6782 to CodiciTributoF24 with the code as its description.
	''' </summary>
	Public Function PatchAggiungiDatiCatalogoF24_6782(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vRisultato As SqlRisultato

		vRisultato = SqlRisultato.srNonEseguito
		If Assigned(CatalogoGlobale_Crea("CodiciTributoF24", "6782", "6782", True, Nothing, True, False, "", "", 0, False)) Then
			vRisultato = SqlRisultato.srOk
		End If
		Return (vRisultato = SqlRisultato.srOk)
	End Function

	''' <summary>
	''' Moves contacts of the "Ufficio" type to the "Telefono" type, puts 'Ufficio' in their
	''' contatto text, then deletes the Ufficio type. When no Ufficio type exists there is nothing
	''' to do, and the routine returns True.
	''' </summary>
	Public Function PatchEliminaCatalogoUfficio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vTipiRecapito As CPerCollection
		Dim vTrovato As CCatalogo
		Dim vTrovatoTel As CCatalogo
		Dim vSql As String

		vTipiRecapito = MainDB.TrovaCollezioneGlobale("TipiRecapiti")
		vTrovato = vTipiRecapito.TrovaIlPrimoDalValoreDelCampo("Descrizione", "Ufficio", False, "", False, "")
		If Not Assigned(vTrovato) Then
			Return True
		End If

		vTrovatoTel = vTipiRecapito.TrovaIlPrimoDalValoreDelCampo("Descrizione", "Telefono", False, "", False, "")
		vSql = " UPDATE Recapiti set id_tipo_recapito = " & vTrovatoTel.Id & ", contatto = 'Ufficio' where id_tipo_recapito = " & vTrovato.Id
		' The catalog entry is deleted only when EseguiSql returns 0. Otherwise the routine
		' returns False and the entry stays.
		If MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = 0 Then
			vTrovato.Elimina(True, True, Nothing)
			' Also removing the entry from the in-memory global collection stops later lookups in
			' this session from finding it.
			vTipiRecapito.Remove(vTrovato)
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Sets Attiva to 'S' only where it is NULL. Any result other than srErroreGenerico counts as
	''' success, including results that are not srOk.
	''' </summary>
	Public Function PatchSetPolizzaAttiva(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vSql As String

		vSql = "Update polizze Set Attiva = 'S' Where Attiva Is Null"
		Return (MainDB.ExecuteSqlNow(Nothing, vSql, -1, Nothing, True, False, True) <> SqlRisultato.srErroreGenerico)
	End Function
	''' <summary>
	''' Enables online password change only for anagrafica rows where the flag is NULL, leaving
	''' explicit 'N' values as they are.
	''' </summary>
	Public Function PatchImpostaModificaPasswordOnline(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
		Dim vSql As String = "Update anagrafica set Modifica_Password_Online = 'S' where Modifica_Password_Online is null"
		Try
			Return MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srOk
		Catch ex As Exception
			MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Modifica_Password_Online in anagrafiche", "sconosciuto", ex.Message, Nothing)
			Return False
		End Try
	End Function

End Module
