' Models a gruppo rate of one esercizio and computes the rate owed by each person. The group owns
' four detail collections, registered in DoLoadDetails and read through Scadenze, Ripartizioni,
' Anagrafiche and RateAcconto; anagrafiche hold quote persona, and quote persona hold the rate.
' The amounts to split reach the group in one of two ways: the Importa methods rebuild
' Ripartizioni from incassi, registrations or previous balances, or, for ordinary groups,
' CalcolaRate reads the esercizio's preventivo riparto. CalcolaRate annuls the existing rows,
' regenerates one rata per normal scadenza and quota, and then adjusts them, reading the group's
' flags once and the VecchieRate cache filled by GetVecchieRate. Persisti validates through
' VerificaElemento, prunes annulled rows, saves, and then refreshes each scadenza's agenda
' entries, while Elimina removes those entries after deleting.
Imports PersistenceLib
Imports CrystalDecisions.Shared
Imports MSAControls4.MSATools
Imports GecoUtils
Imports MSAControls4

''' <summary>
''' Persisted element backed by the GruppiRate table. Its detail collections are reached only
''' through the accessor functions near the end, while the private fCollVecchieRate cache is filled
''' only by GetVecchieRate.
''' </summary>
Public Class CGruppoRate
	Inherits TalleRio.CPerElement

	''' <summary>
	''' Backing store of Scadenze(); like the three fields below it, it is passed to
	''' ElencoDettagli.Carica by its accessor and then returned, so other code should go through the
	''' accessor rather than read the field directly.
	''' </summary>
	Private fCollScadenze As CPerDetails
	Private fCollRipartizioni As CPerDetails
	Private fCollAnagrafiche As CPerDetails
	Private fCollRateAcconto As CPerDetails
	''' <summary>
	''' Cache of the rows loaded by GetVecchieRate. It is reloaded only when it is Nothing or a
	''' reload is requested, and CalcolaRate removes rows from it as it matches them to the new
	''' rate.
	''' </summary>
	Private fCollVecchieRate As CPerCollection

	Public Sub New()
		DescrizioneTabella = "Gruppi di rate condominiali"
		NomeTabella = "GruppiRate"
		NomeSingolo = "Gruppo rate"
		' The sequence name is built from NomeTabella, so it becomes SeqGruppiRate; NomeTabella
		' has to be assigned before this line.
		NomeSequence = "Seq" & NomeTabella

		With ElencoCampi
			.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, False, "", Nothing, "", Nothing, "")
			.CreaEAggiungiCampo("Importo_Minimo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
			.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 10, False, False, "", Nothing, "", Nothing, "")
			' ftStrBool columns store a one-character flag with N or S as default, which is why
			' the Boolean getters further down accept either a Boolean or the string S.
			.CreaEAggiungiCampo("Straordinarie", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
			.CreaEAggiungiCampo("Acconto", PerFieldType.ftStrBool, 1, False, False, "N", Nothing, "", Nothing, "")
			' Link to the CGruppoRate_Scadenza this group is derived from. When it is set and no
			' valid Ripartizioni exist, both GetRipartizioneStraordinaria and the straordinarie
			' branch of CalcolaRate redistribute that scadenza's rate instead.
			.CreaEAggiungiCampoLinker("Id_Scadenza_Origine", PerFieldType.ftInteger, GetType(CGruppoRate_Scadenza), "", 0, True, False, 0, "", Nothing)
			.CreaEAggiungiCampo("Ignora_Nei_Solleciti", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
			' Both saldo rata indices default to -1 and are exposed through
			' IndiceRataSaldoACredito and IndiceRataSaldoADebito. CalcolaRate does not read them:
			' it picks the saldo scadenze by Tipo.
			.CreaEAggiungiCampo("Rata_Saldo_Credito", PerFieldType.ftInteger, 0, False, True, -1, Nothing, "", Nothing, "")
			.CreaEAggiungiCampo("Rata_Saldo_Debito", PerFieldType.ftInteger, 0, False, True, -1, Nothing, "", Nothing, "")
			' Most methods dereference LinkEsercizio without checking it, so the esercizio must be
			' linked before the group is calculated, validated or described.
			.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "", 0, False, False, 0, "", Nothing)
			' These three flags default to S, so a new group rounds to whole euro, collects
			' rounding differences and has RateUguali set unless changed.
			.CreaEAggiungiCampo("Approssima_Euro", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
			.CreaEAggiungiCampo("Raccogli_decimali", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
			.CreaEAggiungiCampo("Rate_Uguali", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
			' Date up to which incasso registrations count as acconti in CalcolaRate, used only
			' when no RateAcconto rows are linked; the default is null.
			.CreaEAggiungiCampo("Data_Scala_Acconti", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
			' When S, CalcolaRate subtracts each person's acconti from the amount before it is
			' split over the scadenze; when N, the acconti are deducted afterwards from a single
			' rata.
			.CreaEAggiungiCampo("Sottrai_Acconti_Poi_Ripartisci", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
		End With

		' Computed fields: each callback receives Sender ByRef and assigns the display value to
		' it, so nothing here is stored in the table.
		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Numero_Scadenze").EventManager.OnCalcolaCampo = AddressOf CalcolaNumeroScadenze

		Dim lCampoCondominio As CField = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Condominio")
		lCampoCondominio.EventManager.OnCalcolaCampo = AddressOf CalcolaCondominio
		' The distinct-values hook supplies the SQL text built by SelectDistinctCondominio; the
		' esercizio field below uses SelectDistinctEsercizio in the same way.
		lCampoCondominio.EventManager.OnGetSelectDistinctGruppo = AddressOf SelectDistinctCondominio

		Dim lCampoEsercizio As CField = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Esercizio")
		lCampoEsercizio.EventManager.OnCalcolaCampo = AddressOf CalcolaEsercizio
		lCampoEsercizio.EventManager.OnGetSelectDistinctGruppo = AddressOf SelectDistinctEsercizio

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NumeroScadenzeNormali").EventManager.OnCalcolaCampo = AddressOf CalcolaNumeroScadenzeNormali
		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_DescrizioneRateAcconto").EventManager.OnCalcolaCampo = AddressOf CalcolaDescrizioneRateAcconto
	End Sub

	''' <summary>
	''' Searches the valid Ripartizioni for a row tied to the same sottocapitolo or the same quota
	''' persona, comparing by Id. Within each row the sottocapitolo comparison is tried first, and
	''' Nothing is returned when no row matches.
	''' </summary>
	Public Function Ripartizioni_GetDettaglioEquivalente(ByRef pSottocapitolo As TalleRio.CSottocapitolo, ByRef pQuotaPersona As TalleRio.CQuotaPersona, ByVal pDescrizione As String) As TalleRio.CGruppoRate_Ripartizione
		Dim lRip As CGruppoRate_Ripartizione

		For Each lRip In Me.Ripartizioni.Validi(True)

			' 04/03/2013 Non esiste la descrizione per le ripartizioni dei condomini
			If pDescrizione <> "" OrElse lRip.Descrizione.ToLower = pDescrizione.ToLower Then
				' A sottocapitolo argument that is not assigned skips straight to the quota
				' persona comparison, so either argument may be left empty.
				If AssignedAndSet(pSottocapitolo) Then
					If AssignedAndSet(lRip.LinkSottoCapitolo) AndAlso lRip.LinkSottoCapitolo.Id = pSottocapitolo.Id Then
						Return lRip
					End If
				End If
				If AssignedAndSet(pQuotaPersona) Then
					If AssignedAndSet(lRip.LinkQuotaPersona) AndAlso lRip.LinkQuotaPersona.Id = pQuotaPersona.Id Then
						Return lRip
					End If
				End If
			End If
		Next

		Return Nothing
	End Function

	''' <summary>
	''' The date is not a column: it is stored under the key Periodo_Dal inside the |-separated
	''' SysUtils text, and writing it rewrites that whole text.
	''' </summary>
	Public Property PeriodoDal() As Date
		Get
			Dim lValoreStringa As String

			lValoreStringa = TestoValore_GetValore(SysUtils, "Periodo_Dal", "|", Date.MinValue, "")
			' IsDate guards CDate, so a missing or malformed stored value reads back as
			' Date.MinValue instead of throwing.
			If Not IsDate(lValoreStringa) Then
				Return Date.MinValue
			Else
				Return CDate(lValoreStringa)
			End If
		End Get
		Set(ByVal Value As Date)
			SysUtils = TestoValore_SetValore(SysUtils, "Periodo_Dal", Value, "|")
		End Set
	End Property

	''' <summary>
	''' Same storage scheme as PeriodoDal, under the key Periodo_Al of the same SysUtils text.
	''' </summary>
	Public Property PeriodoAl() As Date
		Get
			Dim lValoreStringa As String

			lValoreStringa = TestoValore_GetValore(SysUtils, "Periodo_Al", "|", Date.MinValue, "")
			If Not IsDate(lValoreStringa) Then
				Return Date.MinValue
			Else
				Return CDate(lValoreStringa)
			End If
		End Get
		Set(ByVal Value As Date)
			SysUtils = TestoValore_SetValore(SysUtils, "Periodo_Al", Value, "|")
		End Set
	End Property

	''' <summary>
	''' Builds the index list once: the base list plus an index on Id_Esercizio. Later calls find
	''' fElencoIndici assigned and return it unchanged.
	''' </summary>
	Public Overrides Function GetElencoIndici() As TalleRio.CPerListaIndici
		If Not Assigned(fElencoIndici) Then
			MyBase.GetElencoIndici()
			fElencoIndici.Aggiungi(MainDB.IstanziaIndice(getCampo("Id_Esercizio"), OpzioneIndice.None))
		End If

		Return fElencoIndici
	End Function

	Friend Overrides Sub SetState(ByVal vValue As PerState)
		MyBase.SetState(vValue)
	End Sub

	''' <summary>
	''' Builds and runs a CRipartizioni for this group. Each valid ripartizione with a sottocapitolo
	''' is split by that sottocapitolo's tabella millesimale over its own date range, and any other
	''' ripartizione is booked as a Personali amount on its quota persona. With no ripartizioni, the
	''' rate of LinkScadenzaOrigine are redistributed. The object is returned after Ripartisci has
	''' run.
	''' </summary>
	Public Function GetRipartizioneStraordinaria(ByVal pIncludiMillesimiAllaData As Date, ByVal pScadenze As TalleRio.CPerCollection, ByVal pTipoRaggruppamento As eTipoRaggruppamentoRipartizione, Optional ByVal pEvidenzia As eEvidenziaRipartizione = eEvidenziaRipartizione.eER_Nessuno) As CRipartizioni
		Dim lResult As TalleRio.CRipartizioni
		Dim lRata As CRata
		Dim lQuotaPersona As TalleRio.CQuotaPersona
		Dim lSottoCapitolo As TalleRio.CSottocapitolo
		Dim lRip As CGruppoRate_Ripartizione

		lResult = New TalleRio.CRipartizioni
		lResult.TipoRaggruppamento = pTipoRaggruppamento
		lResult.Evidenzia = pEvidenzia
		lResult.IncludiMillesimiAllaData = pIncludiMillesimiAllaData
		If Me.Ripartizioni.Validi(True).Count > 0 Then
			For Each lRip In Me.Ripartizioni.Validi(True)
				' Id 0 means no sottocapitolo, so the amount is treated as personal and goes to
				' the ripartizione's quota persona.
				If lRip.LinkSottoCapitolo.Id <> 0 Then
					lSottoCapitolo = lRip.LinkSottoCapitolo
					' The sottocapitolo's capitolo is passed as an extra argument only when
					' pEvidenzia asks for something other than eER_Nessuno.
					If pEvidenzia = eEvidenziaRipartizione.eER_Nessuno Then
						lResult.AggiungiImportoDaRipartire(lRip.Importo, lSottoCapitolo.LinkTabellaMillesimale, lRip.GetDataInizio, lRip.GetDataFine, "", lSottoCapitolo.LinkTabellaMillesimale)
					Else
						lResult.AggiungiImportoDaRipartire(lRip.Importo, lSottoCapitolo.LinkTabellaMillesimale, lRip.GetDataInizio, lRip.GetDataFine, "", lSottoCapitolo.LinkTabellaMillesimale, lSottoCapitolo.LinkCapitolo)
					End If
				Else
					lResult.AggiungiImportoDaRipartire(lRip.Importo, Nothing, CDate("01/01/0001"), CDate("01/01/0001"), "Personali", Nothing, Nothing, Nothing, lRip.LinkQuotaPersona)
				End If
			Next
		Else
			' The fallback needs pScadenze to hold at least one element, because the first
			' element's Data is the date used to find the owners' current quote.
			If Assigned(Me.LinkScadenzaOrigine) AndAlso Me.LinkScadenzaOrigine.Id > 0 Then
				Dim lDataCalcRip As Date = pScadenze(0).getCampo("Data").AsDate
				Dim lCollQuote As TalleRio.CPerCollection
				Dim lDivisore As Double
				For Each lRata In Me.LinkScadenzaOrigine.GetRate()
					lCollQuote = GetQuotaPersonaDaQuotaPersona(lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona, Me.LinkEsercizio, lDataCalcRip, True, True)
					If lCollQuote.Count > 0 Then
						' Each matching quota receives the rata's Importo times its Percentuale
						' divided by the sum of Percentuale; a rata with no matching quota adds
						' nothing, because the inner loop is empty.
						lDivisore = lCollQuote.SommaDiCampo("Percentuale")
					End If
					If lDivisore <> 0.0 Then
						For Each lQuotaPersona In lCollQuote
							' Worked example: a rata of 300 and matching quote with 50 and 25
							' percent give 300*50/75 = 200 and 300*25/75 = 100, each labelled with
							' the calculation date.
							lResult.AggiungiImportoDaRipartire(Convert.ToDouble(lRata.Importo) * lQuotaPersona.Percentuale / lDivisore, Nothing, CDate("01/01/0001"), CDate("01/01/0001"), Format(lDataCalcRip, "dd/MM/yyyy"), Nothing, Nothing, Nothing, lQuotaPersona)
						Next
					End If
				Next
			End If
		End If

		' Ripartisci performs the actual split, so callers read the outcome from the returned
		' object and not from the amounts added above.
		lResult.Ripartisci(True)

		Return lResult
	End Function

	''' <summary>
	''' Computed-field callback that shows how many valid RateAcconto rows are linked, for example 2
	''' gruppo/i di rate, or a prompt when none are.
	''' </summary>
	Public Sub CalcolaDescrizioneRateAcconto(ByRef Sender As Object)
		Dim lCount As Integer
		Dim lTesto As String
		lCount = Me.RateAcconto.Validi(True).Count
		If lCount <> 0 Then
			lTesto = lCount & " gruppo/i di rate"
		Else
			lTesto = "Selezionare le rate..."
		End If
		Sender = lTesto
	End Sub

	''' <summary>
	''' Rebuilds the ripartizioni from incassi: one row per quota persona holding the total of
	''' incasso registrations of this esercizio dated up to pVersatiAl. The existing ripartizioni
	''' are invalidated first.
	''' </summary>
	Public Sub ImportaRipartizioniDaIncassi(ByVal pVersatiAl As Date, ByVal pScartaIncassiGiàCollegatiARate As Boolean)
		Dim lCollIncassi As TalleRio.CPerCollection
		Dim lIncasso As TalleRio.CRegistrazioneContabile_Dettaglio
		Dim lRateAcconto As CGruppoRate_Ripartizione
		Dim lTipoIncasso As TalleRio.CCatalogo
		Dim lQuery As String

		lCollIncassi = New TalleRio.CPerCollection(True, Me, MainDB)
		' Finds the catalog entry whose Valore is the incasso type; its Id filters
		' RegistrazioniContabili.Id_Tipo. Taking element (0) requires that entry to exist.
		lTipoIncasso = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Incasso, "")(0)
		lQuery = "Select Id_Quota_Persona,"
		lQuery = lQuery & " Sum(RegistrazioniContabiliDettagli.Importo) As Importo"
		lQuery = lQuery & " From RegistrazioniContabiliDettagli,"
		lQuery = lQuery & " RegistrazioniContabili"
		lQuery = lQuery & " WHERE (RegistrazioniContabiliDettagli.Id_Registrazione_Contabile = RegistrazioniContabili.Id)"
		' When requested, only details not yet tied to a gruppo rate, or tied to this one, are
		' summed, so incassi already assigned to other groups are not counted twice.
		If pScartaIncassiGiàCollegatiARate Then
			lQuery = lQuery & " And ((RegistrazioniContabiliDettagli.Id_Gruppo_Rate Is Null) "
			lQuery = lQuery & " Or (RegistrazioniContabiliDettagli.Id_Gruppo_Rate = " & Me.Id & "))"
		End If
		lQuery = lQuery & " And (RegistrazioniContabili.Id_Esercizio = " & Me.LinkEsercizio.Id & ")"
		lQuery = lQuery & " And (RegistrazioniContabili.Id_Tipo = " & lTipoIncasso.Id & ")"
		lQuery = lQuery & " And (RegistrazioniContabili.Data <= " & MainDB.SqlDate(pVersatiAl) & ")"
		' One row per Id_Quota_Persona with the summed Importo, loaded as
		' CRegistrazioneContabile_Dettaglio so that LinkQuota and Importo can be read below.
		lQuery = lQuery & " Group By Id_Quota_Persona"
		lCollIncassi.CaricaDaQuery(lQuery, False, MainDB, GetType(CRegistrazioneContabile_Dettaglio))
		' The existing rows are invalidated before the loop, so the lookup below only finds rows
		' added by this loop.
		Me.Ripartizioni.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod()))

		For Each lIncasso In lCollIncassi
			' The query already groups by quota, so each quota normally appears once; the
			' accumulating Else branch keeps the total right if the same quota appears again.
			lRateAcconto = Me.Ripartizioni.Validi(True).TrovaIlPrimoDalValoreDelCampo("Id_Quota_Persona", lIncasso.LinkQuota.Id)
			If Not Assigned(lRateAcconto) Then
				lRateAcconto = Me.Ripartizioni.AggiungiNuovo()
				lRateAcconto.LinkQuotaPersona = lIncasso.LinkQuota
				lRateAcconto.Importo = Convert.ToDouble(lIncasso.Importo)
			Else
				lRateAcconto.Importo += Convert.ToDouble(lIncasso.Importo)
			End If
		Next
	End Sub

	''' <summary>
	''' Rebuilds the ripartizioni from condominium registrations of this esercizio dated between
	''' pDal and pAl. Amounts on a sottocapitolo are summed per sottocapitolo, amounts on a quota
	''' are summed per quota persona only when pIncludiSpesePersonali is set, and details with
	''' neither are reported.
	''' </summary>
	Public Sub ImportaRipartizioniDaRendiconto(ByVal pDal As Date, ByVal pAl As Date, Optional ByVal pIncludiSpesePersonali As Boolean = True)
		Dim lMovimenti As TalleRio.CPerCollection
		Dim lMovimento As TalleRio.CRegistrazioneContabile
		Dim lDettaglio As TalleRio.CRegistrazioneContabile_Dettaglio
		Dim lRateAcconto As TalleRio.CGruppoRate_Ripartizione

		lMovimenti = New TalleRio.CPerCollection(True, Me, MainDB)
		lMovimenti.CaricaElementi(GetType(TalleRio.CRegistrazioneContabile))
		' The default ordering is cleared so that only the Data ordering added below applies.
		lMovimenti.ListaOrdinamenti.Clear()
		lMovimenti.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", Me.LinkEsercizio.Id)
		lMovimenti.ListaCondizioni.AggiungiFiltro("", "Data", " >= ", MainDB.SqlDate(pDal))
		lMovimenti.ListaCondizioni.AggiungiFiltro("", "Data", " <= ", MainDB.SqlDate(pAl))
		' The two catalogo conditions join the registration to its type and keep only movements
		' whose type Valore is eTRC_Registrazione_Condominio.
		lMovimenti.ListaCondizioni.AggiungiFiltro("catalogo", "id", " = ", "registrazionicontabili.id_tipo")
		lMovimenti.ListaCondizioni.AggiungiFiltro("catalogo", "valore", " = ", MainDB.SqlString(TalleRio.eTipoRegistrazioneContabile.eTRC_Registrazione_Condominio))
		lMovimenti.ListaOrdinamenti.Add(("Data"))
		lMovimenti.Carica()

		' Existing ripartizioni are removed through CancellaTutti, not just invalidated, before
		' rebuilding.
		Me.Ripartizioni.CancellaTutti(False, True)

		For Each lMovimento In lMovimenti
			For Each lDettaglio In lMovimento.Dettagli
				' A sottocapitolo takes precedence over a quota on the same detail. For example,
				' details of 100 and 50 on the same sottocapitolo end up as one ripartizione of
				' 150.
				If Assigned(lDettaglio.LinkSottocapitolo) AndAlso lDettaglio.LinkSottocapitolo.Id <> 0 Then
					lRateAcconto = Me.Ripartizioni.Validi(True).TrovaIlPrimoDalValoreDelCampo("Id_Sotto_Capitolo", lDettaglio.LinkSottocapitolo.Id)
					If Not Assigned(lRateAcconto) Then
						lRateAcconto = Me.Ripartizioni.AggiungiNuovo()
						lRateAcconto.LinkSottoCapitolo = lDettaglio.LinkSottocapitolo
						lRateAcconto.Importo = Convert.ToDouble(lDettaglio.Importo)
					Else
						lRateAcconto.Importo += Convert.ToDouble(lDettaglio.Importo)
					End If
				ElseIf Assigned(lDettaglio.LinkQuota) AndAlso lDettaglio.LinkQuota.Id <> 0 Then
					If pIncludiSpesePersonali Then
						lRateAcconto = Me.Ripartizioni.Validi(True).TrovaIlPrimoDalValoreDelCampo("Id_Quota_Persona", lDettaglio.LinkQuota.Id)
						If Not Assigned(lRateAcconto) Then
							lRateAcconto = Me.Ripartizioni.AggiungiNuovo()
							lRateAcconto.LinkQuotaPersona = lDettaglio.LinkQuota
							lRateAcconto.Importo = Convert.ToDouble(lDettaglio.Importo)
						Else
							lRateAcconto.Importo += Convert.ToDouble(lDettaglio.Importo)
						End If
					End If
				Else
					' A message box is shown for each such detail and the loop then continues with
					' the next detail.
					MSMsgBox(lMovimento.SysDescrizioneBreve & ": dettaglio di registrazione contabile senza sottocapitolo o nominativo", Me, MsgBoxStyle.Exclamation)
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Turns the closing balances of a previous esercizio into ripartizioni of this group, one per
	''' corresponding quota persona of the current esercizio. It returns False only when no source
	''' esercizio is given or chosen.
	''' </summary>
	Public Function ImportaRipartizioniDaConguaglio(Optional ByRef pEsercizioOrigine As TalleRio.CEsercizio = Nothing) As Boolean
		Dim lQuotePersonaSaldo As TalleRio.CQuotaPersona
		Dim lQuotePersonaNuove As TalleRio.CQuotaPersona
		Dim lRateAcconto As TalleRio.CGruppoRate_Ripartizione
		Dim lEsercizioPrec As TalleRio.CEsercizio = pEsercizioOrigine
		Dim lSaldo As Decimal
		Dim lSaldoNegativoPermesso As TalleRio.CParametroSistema
		Dim lTipoRuolo As CCatalogo
		Dim lAssegnaSpeseANuovoProprietario As Boolean

		' Without an explicit source, the user is asked to pick an esercizio of the same
		' condominio; if the choice is cancelled the result is Nothing and the method stops.
		If Not AssignedAndSet(lEsercizioPrec) Then
			lEsercizioPrec = SelezionaEsercizio(Nothing, Nothing, Me.LinkEsercizio.LinkCondominio, False)
		End If

		If Not Assigned(lEsercizioPrec) Then
			Return False
		End If

		' An open source esercizio first has its consuntivo riparto created and then its balances
		' computed with SaldoFinaleCalcolato; a closed one reads the stored SaldoFinale.
		If lEsercizioPrec.Attivo() Then
			lEsercizioPrec.CreaRipartoConsuntivo(eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona, eEvidenziaRipartizione.eER_Nessuno)
		End If
		Me.Ripartizioni.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod()))

		' With PermettiCreazioneRateNulle on, zero balances are carried over too; otherwise only
		' non-zero saldi create or change a ripartizione.
		lSaldoNegativoPermesso = GetParametroProgramma("Rate", "PermettiCreazioneRateNulle")
		lTipoRuolo = Nothing
		' A Yes answer assigns the balance to the current owner: GetQuotaCorrispondente then
		' receives the proprietaria role and False as its last argument.
		lAssegnaSpeseANuovoProprietario = (ESERCIZIO_ChiediAssegnaSaldoProprietarioAttuale(lEsercizioPrec, Me.LinkEsercizio) = MsgBoxResult.Yes)
		If lAssegnaSpeseANuovoProprietario Then
			lTipoRuolo = MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoRuoloPersona.eTRP_Proprietaria)
		End If
		For Each lQuotePersonaSaldo In lEsercizioPrec.QuotePersona
			'lQuotePersonaSaldo.CalcolaSaldoFinale le lascia contenenti un valore a 0.01 rispetto al saldo delle registrazioni contabili del conguaglio
			If lEsercizioPrec.Attivo Then
				lSaldo = lQuotePersonaSaldo.SaldoFinaleCalcolato()
			Else
				lSaldo = lQuotePersonaSaldo.SaldoFinale
			End If
			If lSaldoNegativoPermesso.ValoreBooleano OrElse lSaldo <> 0 Then
				' Maps the old quota to the corresponding one in this esercizio. When no match is
				' found, the debugger is broken into only while debugging; otherwise that balance
				' is skipped without a message.
				lQuotePersonaNuove = Me.LinkEsercizio.GetQuotaCorrispondente(lQuotePersonaSaldo, Date.MinValue, lTipoRuolo, Nothing, Not lAssegnaSpeseANuovoProprietario)
				If Assigned(lQuotePersonaNuove) Then
					lRateAcconto = Me.Ripartizioni.Validi(True).TrovaIlPrimoDalValoreDelCampo("Id_Quota_Persona", lQuotePersonaNuove.Id)
					If Not Assigned(lRateAcconto) Then
						lRateAcconto = Me.Ripartizioni.AggiungiNuovo()
						lRateAcconto.LinkQuotaPersona = lQuotePersonaNuove
					End If
					' Adds rather than assigns, so several old quote mapped to the same new quota
					' are summed; for example saldi of 120 and -20 give 100.
					lRateAcconto.Importo += Convert.ToDouble(lSaldo)
				Else
					If MainController.IsDebugging Then
						Debugger.Break()
					End If
				End If
			Else
				Debug.Print(lQuotePersonaSaldo.LinkAnagrafica.RagioneSociale)
			End If
		Next

		' The esercizio is saved here only when its state is not psNoModificato.
		If Me.LinkEsercizio.State <> PerState.psNoModificato Then
			Me.LinkEsercizio.Persisti(True, True)
		End If

		Return True
	End Function

	''' <summary>
	''' Deletes through the base first. Unless that reports srErroreGenerico, the agenda entries of
	''' every scadenza are then removed.
	''' </summary>
	Public Overrides Function Elimina(Optional ByVal vChildren As Boolean = True, Optional ByVal vEliminazioneDiretta As Boolean = False, Optional ByVal vCaller As Object = Nothing) As SqlRisultato
		Dim lColl As TalleRio.CPerCollection
		Dim lScad As CGruppoRate_Scadenza
		Dim lResult As TalleRio.SqlRisultato

		lResult = MyBase.Elimina(vChildren, vEliminazioneDiretta, vCaller)

		If lResult <> TalleRio.SqlRisultato.srErroreGenerico Then
			For Each lScad In Me.Scadenze
				lColl = lScad.GetElementiInAgenda(GetType(TalleRio.CMSAgenda_Elemento))
				If Assigned(lColl) AndAlso lColl.Count > 0 Then
					lColl.CancellaTutti(True, True)
				End If
			Next
		End If

		Return lResult
	End Function

	Public Overrides Function Persisti(ByVal vAncheFigli As Boolean, ByVal vLog As Boolean, Optional ByVal vNoTrans As Boolean = False, Optional ByVal vSender As Object = Nothing, Optional ByVal vOptimisticLock As Boolean = False, Optional ByVal vRefreshControls As Boolean = True, Optional ByVal pCaricaCache As Boolean = True) As TalleRio.SqlRisultato
		Dim lResult As SqlRisultato
		Dim lScad As CGruppoRate_Scadenza
		Dim lColl As CPerCollection

		' Validation and pruning run only when the state is not one of StatiDiEliminazione; a
		' failed check stops the save with srValidazioneFallita before anything is written.
		If GestoreDb.StatiDiEliminazione.IndexOf(State) = -1 Then
			' 4/03/2013 Aggiunto il parametro vSender per effettuare il messaggio di errore su quale controllo si è verificato
			'altrimenti non posso settare lo Sfondo
			If Not VerificaElemento(vSender) Then Return SqlRisultato.srValidazioneFallita
			EliminaDatiInutilizzati()
		End If

		' Delete logging is switched off for the whole save, including the agenda updates, and
		' switched back on before returning.
		GestoreDb.SospendiLogDelete = True

		lResult = MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)

		If lResult <> TalleRio.SqlRisultato.srErroreGenerico Then
			' After the base save succeeds, each scadenza refreshes its agenda entries, and the
			' collection it returns is persisted on its own.
			For Each lScad In Me.Scadenze
				lColl = lScad.AggiornaInAgenda(vSender)
				If Assigned(lColl) AndAlso lColl.Count > 0 Then
					lColl.Persisti(True, False, True, False)
				End If
			Next
		End If

		GestoreDb.SospendiLogDelete = False

		Return lResult
	End Function

	''' <summary>
	''' Returns the cache as it stands, loading it only if it was never loaded; use
	''' GetVecchieRate(True, ...) to reload it with a date and a quota filter.
	''' </summary>
	Public ReadOnly Property VecchieRate() As TalleRio.CPerCollection
		Get
			Return GetVecchieRate()
		End Get
	End Property

	''' <summary>
	''' Loads this group's rate dated up to pDataMantieniRateAl, each with its Id_Quota_Persona,
	''' optionally limited to pQuoteDaMantenere. CalcolaRate uses these rows to restore the amounts
	''' of rate that must not change.
	''' </summary>
	Public Function GetVecchieRate(Optional ByVal pRicarica As Boolean = False, Optional ByVal pDataMantieniRateAl As Date = Nothing, Optional ByVal pQuoteDaMantenere As TalleRio.CPerCollection = Nothing) As TalleRio.CPerCollection
		Dim lQuery As String

		' 04/09/2009
		' Eliminata la condizione sulla data minima delle rate,
		' altrimenti non veniva considerata nessuna rata la cui data fosse antecedente all'inizio dell'esercizio (succede se non esiste una rata
		' nell'esercizio precedente
		If Not Assigned(fCollVecchieRate) Or pRicarica Then
			' The cache is kept unless it is Nothing or pRicarica is True, so the date and quota
			' arguments are ignored on later calls made without pRicarica.
			lQuery = ""
			fCollVecchieRate = New TalleRio.CPerCollection(True, Me, MainDB)

			' 17/11/2013 Eliminate la colonne ImportoA_Credito e ImportoA_Debito perché non sono necessarie
			lQuery = "SELECT Rate.Id,"
			lQuery = lQuery & " Rate.Causale,"
			lQuery = lQuery & " Rate.Data,"
			lQuery = lQuery & " Rate.Importo,"
			lQuery = lQuery & " Rate.Numero,"
			lQuery = lQuery & " Rate.Codice,"
			lQuery = lQuery & " Rate.Tipo,"
			lQuery = lQuery & " gruppiratequotepersone.Id_Quota_Persona"
			lQuery = lQuery & " FROM"
			lQuery = lQuery & " gruppirate,"
			lQuery = lQuery & " gruppirateanagrafica,"
			lQuery = lQuery & " gruppiratequotepersone,"
			lQuery = lQuery & " rate"
			lQuery = lQuery & " WHERE"
			lQuery = lQuery & " (gruppirate.Id = " & Me.Id & ")"
			lQuery = lQuery & " And (gruppirateanagrafica.id_gruppo_rate = gruppirate.Id)"
			lQuery = lQuery & " And (gruppiratequotepersone.id_gruppo_rate_anagrafica = gruppirateanagrafica.Id)"
			lQuery = lQuery & " And (rate.Id_Gruppo_Rate_Quota_Persona = gruppiratequotepersone.Id)"
			' Only rate dated on or before pDataMantieniRateAl are loaded; these are the rate
			' CalcolaRate keeps at their old amounts.
			lQuery = lQuery & " And (rate.Data <= " & MainDB.SqlDate(pDataMantieniRateAl) & ")"
			If Assigned(pQuoteDaMantenere) AndAlso pQuoteDaMantenere.Count > 0 Then
				' Restricts the rows to the given quote persona through an IN list of their Id
				' values.
				lQuery = lQuery & " And (gruppiratequotepersone.id_quota_persona In (" & pQuoteDaMantenere.ListaValoriSeparati("Id", False) & "))"
			End If
			' The ordering keeps all rows of one quota persona together, which the backward scan
			' in CalcolaRate needs in order to stop early.
			lQuery = lQuery & " ORDER BY"
			lQuery = lQuery & " gruppirateanagrafica.id_anagrafica,"
			lQuery = lQuery & " gruppiratequotepersone.id_quota_persona,"
			lQuery = lQuery & " rate.numero"
			Me.fCollVecchieRate.CaricaDaQuery(lQuery, False, MainDB, GetType(CGruppoRate_VecchiaRata))

		End If

		Return fCollVecchieRate
	End Function

	''' <summary>
	''' Gathers the rate of every non-annulled anagrafica among the valid ones, passing the same
	''' grouping flag and quota Id filter to each anagrafica.
	''' </summary>
	Public Function GetRate(ByVal pRaggruppaQuote As Boolean, Optional ByVal pListaIdQuotePersona As List(Of Integer) = Nothing) As CPerCollection
		Dim lResult As CPerCollection
		Dim lGrAna As CGruppoRate_Anagrafica

		lResult = New CPerCollection(True, Me, MainDB)

		For Each lGrAna In Anagrafiche.Validi
			If Not lGrAna.Annullata Then
				lResult.AggiungiSottoCollezione(lGrAna.GetRate(pRaggruppaQuote, pListaIdQuotePersona))
			End If
		Next

		Return lResult
	End Function

	''' <summary>
	''' Invalidates annulled rate, quote persona and anagrafiche before a save, working from the
	''' innermost level outwards.
	''' </summary>
	Private Sub EliminaDatiInutilizzati()
		Dim lAna As CGruppoRate_Anagrafica
		Dim lQP As CGruppoRate_QuotaPersona
		Dim lIndex2 As Integer
		Dim lIndex As Integer
		Dim lIndex3 As Integer

		' Cancello anagrafiche e quote persona annullate con eventuali rate che, per errori pregressi, non sono state annullate
		For lIndex = Me.Anagrafiche.Count - 1 To 0 Step -1
			' The indices run from the end, so any removal caused by Invalida cannot shift the
			' positions still to be visited.
			lAna = Me.Anagrafiche(lIndex)
			For lIndex2 = lAna.QuotePersona.Count - 1 To 0 Step -1
				lQP = lAna.QuotePersona(lIndex2)
				For lIndex3 = lQP.Rate.Count - 1 To 0 Step -1
					If lQP.Rate(lIndex3).Annullata Then lQP.Rate.Invalida(lIndex3)
				Next
				If lQP.Annullata Then lAna.QuotePersona.Invalida(lIndex2)
			Next
			If lAna.Annullata Then Me.Anagrafiche.Invalida(lIndex)
		Next
	End Sub

	''' <summary>
	''' Checks each valid scadenza for a causale and a date, asks for confirmation when a date falls
	''' before the esercizio start, and requires the percentages of normal scadenze to add up to
	''' exactly 100 before deferring to the base check.
	''' </summary>
	Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
		Dim lScad As CGruppoRate_Scadenza
		Dim lPercentuale As Decimal = 0

		' 30/10/2013 Non mi serve la verifica se è salvata o meno la data di scala degli acconti perché
		'essa si gestisce in automatico con la verifica delle rate di acconto rispetto ai movimenti sul pc. fiscale

		For Each lScad In Scadenze.Validi()
			' The first failing scadenza stops validation with a message, so the remaining
			' scadenze are not checked.
			If lScad.Causale = "" Then
				MSMsgBox("Indicare la causale per la scadenza n. " & lScad.Numero, Me, MsgBoxStyle.Exclamation)
				If TypeOf vSender Is MSControls.MSButton Then
					Dim lCtrList As List(Of CInterfaceMap) = MainController.TrovaControlliAttivi(lScad, False, CType(vSender, MSControls.MSButton).FindForm, Nothing, False)
					For Each lCtrl As CInterfaceMap In lCtrList
					Next
				End If
				Return False
			End If
			' A date equal to Date.MinValue is treated as missing.
			If lScad.Data = Date.MinValue Then
				MSMsgBox("Data errata per la scadenza n. " & lScad.Numero & " - " & lScad.Causale, Me, MsgBoxStyle.Exclamation)
				Return False
			End If
			' The question defaults to No, and any answer other than Yes cancels the save.
			If lScad.Data < Me.LinkEsercizio.DataInizio AndAlso MSMsgBox("La data del " & FormattaData(lScad.Data, eTipoFormatoData.eTFD_Italiano) & " per la scadenza n. " & lScad.Numero & " è precedente alla data di inizio esercizio, si desidera proseguire ugualmente?", Nothing, MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
				Return False
			End If

			' 01/07/2008 - Nella ripartizione dei nuovi decimali è possibile che la scadenza Straordinaria non venga rispettata
			' (280,018 = 93,334 + 93,334 + 93,3336. La somma è pari a 279,999999; così non è uguale allo 'straordinario' perché
			' mancano 0.000001. In un movimento contabile non possono esserci 9_9 € di differenza; in questo caso, quindi, lo faccio
			' rientrare tutto nella rata normale.
			If (lScad.Tipo And eTipoScadenzaRata.eTSR_Normale) Then
				' Tipo is tested as a bit set, so any scadenza with the eTSR_Normale bit
				' contributes its Percentuale, passed through FormattaNumero with 3 decimals; for
				' example 40, 30 and 30 give 100 and pass.
				lPercentuale += FormattaNumero(lScad.Percentuale, 3)
			End If
		Next

		' The comparison is exact, so any total other than 100 blocks the save.
		If lPercentuale <> 100 Then
			MSMsgBox("La somma delle percentuali delle varie scadenze è " _
									 & lPercentuale & "% invece di 100%, impossibile salvare queste rate", Me, MsgBoxStyle.Exclamation)
			Return False
		End If

		Return MyBase.VerificaElemento(vSender)
	End Function

	Public Property Codice() As String
		Get
			Return getCampo("Codice").GetControlValueValido
		End Get
		Set(ByVal Value As String)
			getCampo("Codice").AsString = Value
		End Set
	End Property

	''' <summary>
	''' Minimum amount per normal rata. When it is above 0, CalcolaRate moves money from later rate
	''' into any rata below it.
	''' </summary>
	Public Property ImportoMinimo() As Double
		Get
			Return getCampo("Importo_Minimo").GetControlValueValido
		End Get
		Set(ByVal Value As Double)
			getCampo("Importo_Minimo").AsCurrency = Value
		End Set
	End Property

	Public Property IndiceRataSaldoACredito() As Integer
		Get
			Return getCampo("Rata_Saldo_Credito").AsInteger
		End Get
		Set(ByVal Value As Integer)
			getCampo("Rata_Saldo_Credito").AsInteger = Value
		End Set
	End Property

	Public Property IndiceRataSaldoADebito() As Integer
		Get
			Return getCampo("Rata_Saldo_Debito").AsInteger
		End Get
		Set(ByVal Value As Integer)
			getCampo("Rata_Saldo_Debito").AsInteger = Value
		End Set
	End Property

	''' <summary>
	''' Read once at the start of CalcolaRate; incassi dated up to it become acconti only when no
	''' RateAcconto rows are linked.
	''' </summary>
	Public Property DataScalaAcconti() As Date
		Get
			Return getCampo("Data_Scala_Acconti").GetControlValueValido
		End Get
		Set(ByVal Value As Date)
			getCampo("Data_Scala_Acconti").AsDateTime = Value
		End Set
	End Property

	Public Property DataVecchieRate() As Date
		Get
			Return getCampo("Data_Vecchie_Rate").GetControlValueValido
		End Get
		Set(ByVal Value As Date)
			getCampo("Data_Vecchie_Rate").AsDateTime = Value
		End Set
	End Property

	Public Property Descrizione() As String
		Get
			Return getCampo("Descrizione").GetControlValueValido
		End Get
		Set(ByVal Value As String)
			getCampo("Descrizione").AsString = Value
		End Set
	End Property

	''' <summary>
	''' The field may hold a Boolean or its S/N storage string, so both are handled, and any string
	''' other than S reads as False. The flag getters below follow the same pattern.
	''' </summary>
	Public Property Straordinarie() As Boolean
		Get
			Dim lValore As Object
			lValore = getCampo("Straordinarie").GetControlValueValido
			If IsBoolean(lValore) Then
				Return lValore
			Else
				Return lValore = "S"
			End If
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Straordinarie").AsBoolean = Value
		End Set
	End Property

	Public Property RateUguali() As Boolean
		Get
			Return getCampo("Rate_Uguali").GetControlValueValido
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Rate_Uguali").AsBoolean = Value
		End Set
	End Property

	Public Property Acconto() As Boolean
		Get
			Dim lValore As Object
			lValore = getCampo("Acconto").GetControlValueValido
			If IsBoolean(lValore) Then
				Return lValore
			Else
				Return lValore = "S"
			End If
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Acconto").AsBoolean = Value
		End Set
	End Property

	Public Property IgnoraNeiSolleciti() As Boolean
		Get
			Dim lValore As Object
			lValore = getCampo("Ignora_Nei_Solleciti").GetControlValueValido
			If IsBoolean(lValore) Then
				Return lValore
			Else
				Return lValore = "S"
			End If
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Ignora_Nei_Solleciti").AsBoolean = Value
		End Set
	End Property

	Public Property ApprossimaEuro() As Boolean
		Get
			Dim lValore As Object
			lValore = getCampo("Approssima_Euro").GetControlValueValido
			If IsBoolean(lValore) Then
				Return lValore
			Else
				Return lValore = "S"
			End If
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Approssima_Euro").AsBoolean = Value
		End Set
	End Property

	''' <summary>
	''' Read once by CalcolaRate into lAccontiScalaNelPreventivo, where it decides whether acconti
	''' reduce the amount before or after the split.
	''' </summary>
	Public Property SottraiAccontiPoiRipartisci() As Boolean
		Get
			Dim lValore As Object
			lValore = getCampo("Sottrai_Acconti_Poi_Ripartisci").GetControlValueValido
			If IsBoolean(lValore) Then
				Return lValore
			Else
				Return lValore = "S"
			End If
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Sottrai_Acconti_Poi_Ripartisci").AsBoolean = Value
		End Set
	End Property

	''' <summary>
	''' When true, CalcolaRate sends rounding differences to the rata of the first valid normal
	''' scadenza.
	''' </summary>
	Public Property RaccogliDecimali() As Boolean
		Get
			Dim lValore As Object
			lValore = getCampo("Raccogli_Decimali").GetControlValueValido
			If IsBoolean(lValore) Then
				Return lValore
			Else
				Return lValore = "S"
			End If
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Raccogli_Decimali").AsBoolean = Value
		End Set
	End Property

	''' <summary>
	''' Reuses or creates the anagrafica row and then the quota persona row, and appends a new rata
	''' under that quota; every rata added by the calculation goes through here.
	''' </summary>
	Public Function AggiungiRata(ByVal pQuotaPersona As TalleRio.CQuotaPersona) As TalleRio.CRata
		Return AggiungiAnagrafica(pQuotaPersona.LinkAnagrafica).AggiungiQuotaPersona(pQuotaPersona).AggiungiRata()
	End Function

	''' <summary>
	''' Puts the quota's SaldoIniziale into the rata of the given saldo scadenza. An existing
	''' non-annulled rata with that scadenza's Codice is increased; otherwise a new rata is created
	''' with the balance. In both cases the rata's codice, data, causale, tipo, numero and scadenza
	''' link are then copied from pScadenzaSaldo.
	''' </summary>
	Private Sub AggiornaRataConSaldoIniziale(ByRef pGruppoRate_QuotaPersona As CGruppoRate_QuotaPersona, ByVal pScadenzaSaldo As CGruppoRate_Scadenza, ByRef pScadenze As CPerCollection)

		' Ho un saldo negativo e sono in presenza di una scadenza di saldo negativo,
		' verifico se la rata di saldo è già presente.
		' In caso affermativo aggiorno il valore di questa, altrimenti la aggiungo
		Dim lRata As CRata = Nothing
		Dim lColl As CPerCollection
		Dim lTrovato As Boolean = False
		lColl = pGruppoRate_QuotaPersona.Rate.TrovaDalValoreDelCampo("Codice", pScadenzaSaldo.Codice)
		' Only a non-annulled rata counts as found; annulled rate with the same Codice are
		' ignored, and a new rata is added.
		For Each lRata In lColl
			If Not lRata.Annullata Then
				lTrovato = True
				Exit For
			End If
		Next
		If Not lTrovato Then
			lRata = pGruppoRate_QuotaPersona.AggiungiRata()
			lRata.Importo = pGruppoRate_QuotaPersona.SaldoIniziale
		Else
			' For example, an existing rata of 50 and a saldo of -30 leave 20.
			lRata.Importo += pGruppoRate_QuotaPersona.SaldoIniziale
		End If
		lRata.Codice = pScadenzaSaldo.Codice
		lRata.Data = pScadenzaSaldo.Data
		lRata.Causale = pScadenzaSaldo.Causale
		lRata.Tipo = pScadenzaSaldo.Tipo
		lRata.Numero = pScadenzaSaldo.Numero
		lRata.LinkGruppoRate_Scadenza = pScadenzaSaldo
	End Sub

	''' <summary>
	''' Finds the group's row for pAnagrafica by Id or adds a new one, and always clears Annullata,
	''' so a row annulled at the start of CalcolaRate becomes active again as soon as it receives
	''' amounts.
	''' </summary>
	Public Function AggiungiAnagrafica(ByRef pAnagrafica As CAnagrafica) As TalleRio.CGruppoRate_Anagrafica
		Dim lColl As TalleRio.CPerCollection
		Dim lGrAnagrafica As TalleRio.CGruppoRate_Anagrafica

		lColl = Me.Anagrafiche.TrovaDalValoreDelCampo("Id_Anagrafica", pAnagrafica.Id, "", True)
		If lColl.Count = 0 Then
			lGrAnagrafica = Me.Anagrafiche.AggiungiNuovo()
			lGrAnagrafica.LinkAnagrafica = pAnagrafica
		Else
			lGrAnagrafica = lColl(0)
		End If
		lGrAnagrafica.Annullata = False

		Return lGrAnagrafica
	End Function

	''' <summary>
	''' Linear search by Id over pQuoteValide; an empty collection gives False.
	''' </summary>
	Private Function IsQuotaPersonaValida(ByVal pQuotaPersona As TalleRio.CQuotaPersona _
																 , ByRef pQuoteValide As TalleRio.CPerCollection) As Boolean
		Dim lQuotaPersona As TalleRio.CQuotaPersona

		For Each lQuotaPersona In pQuoteValide
			If lQuotaPersona.Id = pQuotaPersona.Id Then
				Return True
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' Removes from memory the annulled items that were never saved (Id 0); annulled items that
	''' already exist on the database stay in the collection.
	''' </summary>
	Public Sub RimuoviElementiAnnullati(ByRef pCollection As TalleRio.CPerCollection)
		' 31/12/2012 Nelle anagrafiche a volte ci sono elementi che vado ad annullare anagraficamente in fase di persistenza
		'di gruppo rate, se non esistono sul db li tolgo
		Dim lIndex As Integer

		' Walking backwards keeps RemoveAt from shifting the items not yet visited.
		For lIndex = pCollection.Count - 1 To 0 Step -1
			If pCollection.Item(lIndex).getCampo("Annullata").AsBoolean AndAlso pCollection.Item(lIndex).Id = 0 Then
				pCollection.RemoveAt(lIndex)
			End If
		Next
	End Sub

	''' <summary>
	''' Adds pImporto to the normal rate in pRate, either in equal shares or in proportion to each
	''' rata's scadenza Percentuale. Whatever the shares did not cover, passed through
	''' FormattaValuta, goes to pRataRaccoltaDecimali when one is given.
	''' </summary>
	Private Sub SpalmaImportoSuRate(ByVal pTipo As eTipoSpalmaImportoSuRate _
								  , ByVal pGruppoRate_QuotaPersona As CGruppoRate_QuotaPersona _
								  , ByRef pRate As TalleRio.CPerCollection _
								  , ByVal pImporto As Decimal _
								  , ByRef pRataRaccoltaDecimali As CRata)
		Dim lRata As CRata
		Dim lImporto As Decimal
		Dim lImportoDecimali As Decimal = 0.0
		Dim lRagioneSociale As String = Nothing
		Dim lDescrizione As String
		Dim lTipo As String

		pGruppoRate_QuotaPersona.LinkQuotaPersona.CalcolaRagioneSocialeConInternoCompleto(lRagioneSociale)
		lDescrizione = "Spalma importo su rate: " & lRagioneSociale & " " & FormattaValuta(pImporto, True)
		lTipo = Enum_GetNomeItem(GetType(eTipoSpalmaImportoSuRate), pTipo)

		Dim lTotale As Decimal = 0.0
		' When pRate is empty or holds no normal rata, lTotale stays 0, so the whole pImporto goes
		' to pRataRaccoltaDecimali if it is assigned.
		If pRate.Count <> 0 Then
			Dim lSomma As Decimal = 0.0
			' Conto le scadenze normali e salvo in lSomma le percentuali
			Dim lConta As Integer = 0
			' lSomma is the total percentage of the normal rate found; the proportional split
			' divides by it, so the shares add up to pImporto before rounding.
			For Each lRata In pRate.TrovaDalValoreDelCampo("Tipo", eTipoScadenzaRata.eTSR_Normale, "And")
				lSomma += lRata.LinkGruppoRate_Scadenza.Percentuale
				lConta += 1
			Next
			If lConta = 0 Then
				MainController.ScriviLog(TipoLog.Errore, lDescrizione, lTipo, "Nessuna rata verifica i filtri", Nothing)
			Else
				Dim lQuota As Decimal = 0.0
				If pTipo = eTipoSpalmaImportoSuRate.eTSISR_Equamente Then
					' In equal mode every rata receives the same lQuota; for example 90 over 3
					' rate gives 30 each, and nothing is left for the collecting rata.
					lQuota = FormattaValuta(CDec(pImporto / lConta))
				End If
				For Each lRata In pRate.TrovaDalValoreDelCampo("Tipo", eTipoScadenzaRata.eTSR_Normale, "And")
					If pTipo = eTipoSpalmaImportoSuRate.eTSISR_Equamente Then
						lTotale += lQuota
						lRata.Importo += lQuota
					ElseIf pTipo = eTipoSpalmaImportoSuRate.eTSISR_InPercentuale Then
						lImporto = pImporto * lRata.LinkGruppoRate_Scadenza.Percentuale / lSomma
						lTotale += lImporto
						lRata.Importo += lImporto
					Else
						' An unexpected mode adds nothing to any rata and only breaks into the
						' debugger while debugging.
						If MainController.IsDebugging Then
							Debugger.Break()
						End If
					End If
				Next
			End If
		End If

		If Assigned(pRataRaccoltaDecimali) Then
			' The remainder is pImporto minus what was actually added. For example, 90 split
			' proportionally over rate at 50 and 25 percent adds 60 and 30, leaving 0.
			lImportoDecimali = FormattaValuta(pImporto - lTotale)
			pRataRaccoltaDecimali.Importo += lImportoDecimali
		End If
	End Sub

	''' <summary>
	''' Regenerates the rate of this group. It annuls the existing quote and rate (all of them, or
	''' only those in pQuoteDaCalcolare) and gets one amount per quota: from the esercizio's
	''' preventivo, from the group's ripartizioni, or from the origin scadenza's rate. It then adds
	''' acconti and initial balances, creates one rata per normal scadenza and quota, and adjusts
	''' each quota's rate for rounding, minimum amount, negative amounts, partial periods and kept
	''' old rate.
	''' </summary>
	Public Sub CalcolaRate(ByVal pDataMantieniRateAl As Date _
						  , ByVal pQuoteDaCalcolare As TalleRio.CPerCollection _
						  , ByVal pTipoSpalmaImportiRateMantenuti As eTipoSpalmaImportoSuRate)
		Dim lVecchiaRata As CGruppoRate_VecchiaRata
		Dim lRataDecimali As CRata
		Dim lRatap As CRata
		Dim lContatore As Integer
		Dim lIndex As Integer
		Dim lIndex2 As Integer
		Dim lRata As New CRata
		Dim lAnagrafica As New CAnagrafica
		Dim lRateNonAnnullate As TalleRio.CPerCollection
		Dim lScadenza As CGruppoRate_Scadenza
		Dim lRateNormali As TalleRio.CPerCollection
		Dim llQuote As TalleRio.CPerCollection
		Dim lDescrizione As String
		Dim lScadenzaSaldoPositivo As CGruppoRate_Scadenza
		Dim lScadenzaSaldoNegativo As CGruppoRate_Scadenza
		Dim lColl As New TalleRio.CPerCollection(False, Nothing, MainDB)
		Dim lMessaggio As CMessaggio
		Dim lMess As New List(Of CMessaggio)
		Dim llRataCredD As New TalleRio.CPerCollection(True, Me, GestoreDb)
		Dim llRataCredC As New TalleRio.CPerCollection(True, Me, GestoreDb)
		Dim lQuotaLontanaDallEspercizio As Double
		Dim lDifferenza As Double
		Dim lImporto2 As Double
		Dim lQuotaPers As TalleRio.CQuotaPersona
		Dim lRipartizione As TalleRio.CRipartizione
		Dim lGrAnagrafica As CGruppoRate_Anagrafica
		Dim lGrQuotaPersona As CGruppoRate_QuotaPersona
		Dim lRegistrazioniDett As TalleRio.CRegistrazioneContabile_Dettaglio
		Dim lScadenzaRaccoltaDecimali As CGruppoRate_Scadenza = Nothing
		Dim lQuotaSalto As Boolean
		Dim llImportiDecimali As TalleRio.CPerCollection
		' The group's flags and the program parameters are read once into locals, so the whole
		' calculation runs on one consistent set of options.
		Dim lStrapotere As Boolean = Me.Straordinarie
		Dim lApprossima As Boolean = Me.ApprossimaEuro
		Dim lAccontiScalaNelPreventivo As Boolean = Me.SottraiAccontiPoiRipartisci
		Dim lDataScalaAcconti As Date = Me.DataScalaAcconti
		Dim lImportoMinimo As Double = Me.ImportoMinimo
		Dim lCodiceSaldoNegativo As String = Me.Codice
		Dim lPermettiCreazioneRateNulle As Boolean = GetParametroProgramma("Rate", "PermettiCreazioneRateNulle").ValoreBooleano
		Dim lRaccogliDecimali As Boolean = Me.RaccogliDecimali
		Dim lCreditoScalatoSuPrima As Boolean = FunzioniFrameWorkMS.GlobParametriComuniProgramma.InvertiSegno
		Dim lListaVariazioni As New List(Of String)
		' Contiene gli acconti o gli incassi e non varia quindi lo carico una sola volta
		Dim lCollIncassi As CPerCollection = Nothing
		Dim l2010_ApprossimaConTroncamento As Boolean = GetParametroProgramma("Rate", "ApprossimaConTroncamento").ValoreBooleano
		Dim lCriterioCambioPrimaRata As eCriterioSceltaRata = GetParametroProgramma("Rate", "SceltaRataPerSubentroVenditore").ValoreStringa
		Dim lCriterioCambioSecondaRata As eCriterioSceltaRata = GetParametroProgramma("Rate", "SceltaRataPerSubentroAcquirente").ValoreStringa
		' True when a subset of quote persona was passed; every later step then skips the quote
		' that are not in that list.
		Dim lSceltaQuoteDaCalcolare As Boolean = Assigned(pQuoteDaCalcolare) AndAlso pQuoteDaCalcolare.Count > 0
		' Negative rate are moved onto other rate unless the NonRaccogliereRateNegative parameter
		' is on.
		Dim lEliminaRate As Boolean = Not GetParametroProgramma("Rate", "NonRaccogliereRateNegative").ValoreBooleano
		Dim lEsistonoErroriNelleRipartizioni As Boolean = False

		' In straordinarie mode every valid ripartizione must point to a quota persona or a
		' sottocapitolo. Any row that does not produces an error message, and the whole
		' calculation is skipped, leaving the existing rate untouched.
		If lStrapotere Then
			Dim lRip As CGruppoRate_Ripartizione
			For Each lRip In Me.Ripartizioni.Validi(True)
				If Not AssignedAndSet(lRip.LinkQuotaPersona) AndAlso Not AssignedAndSet(lRip.LinkSottoCapitolo) Then
					lMessaggio = New CMessaggio(My.Resources.Lvw_Errore16 _
										, "Importo di " & FormattaValuta(CDec(lRip.Importo)) & " non collegato a persone o sottoconti" _
										, "Verifica" _
										, "" _
										, False)
					lMess.Add(lMessaggio)
					lEsistonoErroriNelleRipartizioni = True
				End If
			Next
		End If

		If Not lEsistonoErroriNelleRipartizioni Then

			' The cache is emptied and reloaded with the date and quota filter only when a keep
			' date is given; otherwise it stays empty, and the kept-rate step below does nothing.
			VecchieRate.Clear()
			If pDataMantieniRateAl <> Nothing Then
				GetVecchieRate(True, pDataMantieniRateAl, pQuoteDaCalcolare)
			End If

			' Existing rows are annulled rather than deleted, so AggiungiAnagrafica can revive
			' them when they receive amounts again; unsaved rate are dropped at once by
			' RimuoviNonSalvati.
			For Each lGrAnagrafica In Anagrafiche
				Dim lAnagraficaValida As Boolean = True
				For Each lGrQuotaPersona In lGrAnagrafica.QuotePersona
					Dim lQuotaPersonaValida As Boolean = True
					' An anagrafica with any quota outside the selection stays active, because it
					' still owns rate that are not recalculated.
					If lSceltaQuoteDaCalcolare AndAlso Not Assigned(pQuoteDaCalcolare.TrovaIlPrimoDalValoreDelCampo("id", lGrQuotaPersona.LinkQuotaPersona.Id)) Then
						lQuotaPersonaValida = False
						lAnagraficaValida = False
					End If
					If lQuotaPersonaValida Then
						lGrQuotaPersona.Annullata = True
						lGrQuotaPersona.Rate.RimuoviNonSalvati()
						For Each lRata In lGrQuotaPersona.Rate
							lRata.Annullata = True
						Next
					End If
				Next

				If lAnagraficaValida Then
					lGrAnagrafica.Annullata = True
				End If

				' Annulled quote that were never saved are dropped per anagrafica, and then
				' unsaved annulled anagrafiche are dropped from the group.
				RimuoviElementiAnnullati(lGrAnagrafica.QuotePersona)
			Next
			RimuoviElementiAnnullati(Anagrafiche)

			' Only valid scadenze drive the calculation. Each receives a freshly built Codice,
			' which is how rate are matched back to their scadenza later on.
			lRateNonAnnullate = Me.Scadenze.Validi(True)
			If lRateNonAnnullate.Count > 0 Then
				' Solo tra le rate non annullate le date vanno bene
				For Each lScadenza In lRateNonAnnullate
					lScadenza.Codice = lScadenza.CostruisciCodice()
				Next
				If lRaccogliDecimali Then
					' The first valid normal scadenza collects rounding differences when
					' RaccogliDecimali is on, while the first scadenze with the saldo credito and
					' saldo debito tipi receive negative and positive initial balances.
					lScadenzaRaccoltaDecimali = lRateNonAnnullate.TrovaIlPrimoDalValoreDelCampo("Tipo", eTipoScadenzaRata.eTSR_Normale, , "And")
				End If
				lScadenzaSaldoNegativo = lRateNonAnnullate.TrovaIlPrimoDalValoreDelCampo("Tipo", eTipoScadenzaRata.eTSR_SaldoPrecCredito, , "And")
				lScadenzaSaldoPositivo = lRateNonAnnullate.TrovaIlPrimoDalValoreDelCampo("Tipo", eTipoScadenzaRata.eTSR_SaldoPrecDebito, , "And")

				If Not lStrapotere Then
					' Ordinary groups split the esercizio's preventivo grouped per quota persona,
					' and those amounts feed the rata creation below.
					lCollIncassi = Me.LinkEsercizio.CreaRipartoPreventivo(eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona, eEvidenziaRipartizione.eER_Nessuno, Nothing, Date.MinValue, Nothing, False, Nothing, 0, False).ImportiRipartiti
				Else
					' Straordinarie groups split their own ripartizioni as
					' GetRipartizioneStraordinaria does, without the capitolo argument, and allow
					' zero amounts when PermettiCreazioneRateNulle is on.
					lCollIncassi = New CPerCollection(True, Me, MainDB)
					lCollIncassi.ClasseElementi = GetType(CRipartizione)
					If Me.Ripartizioni.Validi(True).Count > 0 Then
						Dim lRipart As New CRipartizioni
						lRipart.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona
						lRipart.Evidenzia = eEvidenziaRipartizione.eER_Nessuno
						lRipart.PermettiImportiNulli = lPermettiCreazioneRateNulle

						Dim lGrRip As CGruppoRate_Ripartizione
						For Each lGrRip In Me.Ripartizioni.Validi(True)
							If lGrRip.LinkSottoCapitolo.Id <> 0 Then
								Dim lSottoCapitolo As TalleRio.CSottocapitolo
								lSottoCapitolo = lGrRip.LinkSottoCapitolo
								lRipart.AggiungiImportoDaRipartire(lGrRip.Importo, lSottoCapitolo.LinkTabellaMillesimale, lGrRip.GetDataInizio, lGrRip.GetDataFine, "")
							Else
								lRipart.AggiungiImportoDaRipartire(lGrRip.Importo, Nothing, CDate("01/01/0001"), CDate("01/01/0001"), "Personali", Nothing, Nothing, Nothing, lGrRip.LinkQuotaPersona)
							End If
						Next
						lRipart.Ripartisci(True)
						lCollIncassi = lRipart.ImportiRipartiti

					Else
						' Gestione dello scarico di debito dalla scadenza di origine
						If Assigned(Me.LinkScadenzaOrigine) AndAlso Me.LinkScadenzaOrigine.Id > 0 Then
							' Origin-scadenza fallback: unlike GetRipartizioneStraordinaria, it
							' takes the date from the first valid scadenza, resets the divisor for
							' each rata, skips zero shares, and reports a rata whose owner has no
							' quota with non-zero percentage instead of assigning it.
							Dim lDataCalcRip As Date = lRateNonAnnullate(0).getCampo("Data").AsDate
							Dim lCollQuote As TalleRio.CPerCollection
							Dim lDivisore As Double
							For Each lRata In Me.LinkScadenzaOrigine.GetRate()
								lRipartizione = New CRipartizione
								lDivisore = 0.0
								lCollQuote = GetQuotaPersonaDaQuotaPersona(lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona, Me.LinkEsercizio, lDataCalcRip, True, True)
								If lCollQuote.Count > 0 Then
									lDivisore = lCollQuote.SommaDiCampo("Percentuale")
								End If
								If lDivisore <> 0.0 Then
									For Each lQuotaPers In lCollQuote
										lRipartizione = New CRipartizione
										lRipartizione.LinkQuotaPersona = lQuotaPers
										lRipartizione.Importo = Convert.ToDouble(lRata.Importo) * lQuotaPers.Percentuale / lDivisore

										' Gestione dei nominativi senza percentuale bilancio:
										' vengono create solo le quote con importo diverso da zero
										If lRipartizione.Importo = 0.0 Then Continue For
										lCollIncassi.AggiungiNuovo(lRipartizione)
									Next
								Else
									Dim lMsg As String = ""
									lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.CalcolaEdificioScalaInterno(lMsg)
									lMsg = lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkAnagrafica.RagioneSociale _
												& " non è presente nell'esercizio attuale oppure " _
												& " ha percentuale bilancio uguale a 0" & vbCrLf _
												& lMsg & vbCrLf
									lMsg &= "- la rata del " & FormattaData(lRata.Data, eTipoFormatoData.eTFD_Italiano) _
										 & " di " & FormattaValuta(lRata.Importo, True) & " non è stata assegnata"

									lMessaggio = New CMessaggio(My.Resources.Lvw_Warning16 _
															   , lMsg _
															   , "Rate non assegnate" _
															   , "" _
															   , False)
									LOG_AggiungiMessaggio(lMess, lMessaggio, 999, StringSplitOptions.RemoveEmptyEntries, -1)
								End If
							Next
						End If
					End If
				End If

				' Makes sure every quota that has an amount has its anagrafica and quota rows in
				' the group before any rata is added.
				For Each lRipartizione In lCollIncassi
					If lSceltaQuoteDaCalcolare AndAlso Not Assigned(pQuoteDaCalcolare.TrovaIlPrimoDalValoreDelCampo("id", lRipartizione.LinkQuotaPersona.Id)) Then
						Continue For
					End If
					lGrAnagrafica = AggiungiAnagrafica(lRipartizione.LinkAnagrafica)
					lGrAnagrafica.AggiungiQuotaPersona(lRipartizione.LinkQuotaPersona)
				Next

				' For ordinary groups every quota of the esercizio gets a row, even one without a
				' preventivo amount, carrying its SaldoIniziale for the balance handling below.
				If Not lStrapotere Then
					For Each lQuotaPers In LinkEsercizio.QuotePersona
						If lSceltaQuoteDaCalcolare AndAlso Not Assigned(pQuoteDaCalcolare.TrovaIlPrimoDalValoreDelCampo("id", lQuotaPers.Id)) Then
							Continue For
						End If
						lGrAnagrafica = AggiungiAnagrafica(lQuotaPers.LinkAnagrafica)
						lGrQuotaPersona = lGrAnagrafica.AggiungiQuotaPersona(lQuotaPers)
						lGrQuotaPersona.SaldoIniziale = lQuotaPers.SaldoIniziale
					Next
				End If

				Dim lGrRateAcconto As CGruppoRate_RateAcconto
				Dim llRateAcconto As CPerCollection = Me.RateAcconto.Validi(True)
				' Acconti come from the linked acconto groups when there are any; otherwise, when
				' DataScalaAcconti is set, from incassi up to that date; with neither, no acconti
				' are loaded here.
				If llRateAcconto.Count > 0 Then
					Dim lGrAnagraficaAcconto As TalleRio.CGruppoRate_Anagrafica
					Dim lGrQuotaPersonaAcconto As TalleRio.CGruppoRate_QuotaPersona

					For Each lGrRateAcconto In llRateAcconto
						' For each anagrafica present in both groups, each acconto quota is mapped
						' to its quota in this esercizio at the esercizio start, and the sum of
						' its rate is added to Acconti.
						For Each lGrAnagraficaAcconto In lGrRateAcconto.LinkGruppoRateAcconto.Anagrafiche
							For Each lGrAnagrafica In Anagrafiche
								If lGrAnagraficaAcconto.LinkAnagrafica.Id = lGrAnagrafica.LinkAnagrafica.Id Then
									For Each lGrQuotaPersonaAcconto In lGrAnagraficaAcconto.QuotePersona
										If lSceltaQuoteDaCalcolare AndAlso Not Assigned(pQuoteDaCalcolare.TrovaIlPrimoDalValoreDelCampo("id", lGrQuotaPersonaAcconto.LinkQuotaPersona.Id)) Then
											Continue For
										End If
										' Per rivalutare al primo gennaio del pre-bilancio bisogna considerare la data di inizio esercizio dell'esercizio attuale
										llQuote = GetQuotaPersonaDaQuotaPersona(lGrQuotaPersonaAcconto.LinkQuotaPersona, Me.LinkEsercizio, Me.LinkEsercizio.DataInizio, False, False)
										If llQuote.Count > 0 Then
											lQuotaPers = llQuote(0)
											lGrAnagrafica = AggiungiAnagrafica(lQuotaPers.LinkAnagrafica)
											lGrQuotaPersona = lGrAnagrafica.AggiungiQuotaPersona(lQuotaPers)
											lGrQuotaPersona.Acconti += lGrQuotaPersonaAcconto.Rate.SommaDiCampo("Importo")
										End If
									Next
								End If
							Next
						Next
					Next
				ElseIf lDataScalaAcconti <> Nothing Then
					Dim lTipoIncasso As TalleRio.CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Incasso, "")(0)
					Dim lQuery As String = "Select Id_Quota_Persona,"
					lQuery = lQuery & " Sum(RegistrazioniContabiliDettagli.Importo) as Importo"
					lQuery = lQuery & " From RegistrazioniContabiliDettagli,"
					lQuery = lQuery & " RegistrazioniContabili"
					lQuery = lQuery & " WHERE (RegistrazioniContabiliDettagli.Id_Registrazione_Contabile = RegistrazioniContabili.Id)"
					lQuery = lQuery & " And (RegistrazioniContabili.Id_Esercizio = " & Me.LinkEsercizio.Id & ")"
					lQuery = lQuery & " And (RegistrazioniContabili.Id_Tipo = " & lTipoIncasso.Id & ")"
					lQuery = lQuery & " And (RegistrazioniContabili.Data <= " & MainDB.SqlDate(lDataScalaAcconti) & ")"
					lQuery = lQuery & " Group By Id_Quota_Persona"
					llQuote = New TalleRio.CPerCollection(True, Nothing, MainDB)
					llQuote.CaricaDaQuery(lQuery, False, MainDB, GetType(CRegistrazioneContabile_Dettaglio))
					' Here Acconti is assigned rather than added, because the query already
					' returns one total per quota.
					For Each lRegistrazioniDett In llQuote
						lGrAnagrafica = AggiungiAnagrafica(lRegistrazioniDett.LinkQuota.LinkAnagrafica)
						lGrQuotaPersona = lGrAnagrafica.AggiungiQuotaPersona(lRegistrazioniDett.LinkQuota)
						lGrQuotaPersona.Acconti = Convert.ToDouble(lRegistrazioniDett.Importo)
					Next
				End If

				' In acconti-first mode each quota's amount is reduced before the split; for
				' example a preventivo of 1000 and acconti of 300 leave 700 to spread. A quota
				' with acconti but no amount gets a new negative entry labelled Acconti.
				If lAccontiScalaNelPreventivo Then
					For Each lGrAnagrafica In Me.Anagrafiche
						If lGrAnagrafica.Annullata Then Continue For
						For Each lGrQuotaPersona In lGrAnagrafica.QuotePersona
							If lGrQuotaPersona.Annullata OrElse lGrQuotaPersona.Acconti = 0 Then Continue For
							Dim lCollRipart As TalleRio.CPerCollection
							lCollRipart = lCollIncassi.TrovaDalValoreDelCampo("Id_Quota", lGrQuotaPersona.LinkQuotaPersona.Id)
							If lCollRipart.Count = 0 Then
								lRipartizione = New TalleRio.CRipartizione
								lRipartizione.LinkQuotaPersona = lGrQuotaPersona.LinkQuotaPersona
								lRipartizione.Importo = -lGrQuotaPersona.Acconti
								lRipartizione.Descrizione = "Acconti"
								lCollIncassi.AggiungiNuovo(lRipartizione)
							Else
								lRipartizione = lCollRipart(0)
								lRipartizione.Importo -= lGrQuotaPersona.Acconti
							End If
						Next
					Next
				End If

				' lRatePAccarezzate counts the normal scadenze only when SpalmaSaldoEquamente is
				' on; SpalmaSaldoIniziale then splits a balance equally over that many rate
				' instead of by percentage.
				Dim lRatePAccarezzate As Integer = 0
				Dim lSpalmaSaldoInizialeEquamente As TalleRio.CParametroSistema = GetParametroProgramma("Rate", "SpalmaSaldoEquamente")

				lContatore = 0
				For Each lScadenza In lRateNonAnnullate
					' One rata per normal scadenza and quota: the amount is the quota's ripartito
					' amount times Percentuale / 100, so 1200 at 25 percent gives 300, and each
					' rata is also added to the quota's Preventivo.
					If (lScadenza.Tipo And eTipoScadenzaRata.eTSR_Normale) <> 0 Then
						If lSpalmaSaldoInizialeEquamente.ValoreBooleano Then lRatePAccarezzate += 1

						Dim lCausale As String = lScadenza.Causale
						For Each lRipartizione In lCollIncassi
							If lSceltaQuoteDaCalcolare AndAlso Not Assigned(pQuoteDaCalcolare.TrovaIlPrimoDalValoreDelCampo("id", lRipartizione.LinkQuotaPersona.Id)) Then
								Continue For
							End If
							lContatore += 1
							lRata = New CRata
							lRata = AggiungiRata(lRipartizione.LinkQuotaPersona)
							With lRata
								.LinkGruppoRate_Scadenza = lScadenza
								.Codice = lScadenza.Codice
								.Data = lScadenza.Data
								.Causale = lCausale
								lImporto2 = lRipartizione.Importo * lScadenza.Percentuale / 100
								.Importo = lImporto2
								.LinkGruppoRate_QuotaPersona.Preventivo += .Importo
								.Tipo = lScadenza.Tipo
								.Numero = lScadenza.Numero
							End With
						Next
					End If
				Next
				For Each lGrAnagrafica In Anagrafiche
					For Each lGrQuotaPersona In lGrAnagrafica.QuotePersona
						If lSceltaQuoteDaCalcolare AndAlso Not Assigned(pQuoteDaCalcolare.TrovaIlPrimoDalValoreDelCampo("id", lGrQuotaPersona.LinkQuotaPersona.Id)) Then
							Continue For
						End If
						' In acconti-first mode the acconti are added back, so Preventivo holds
						' the amount before acconti; for example 700 in rate plus 300 gives 1000.
						If lGrQuotaPersona.Acconti <> 0 And lAccontiScalaNelPreventivo Then
							lGrQuotaPersona.Preventivo += lGrQuotaPersona.Acconti
						End If

						' Initial balances apply only to ordinary groups. A negative saldo goes to
						' the saldo credito scadenza and a positive one to the saldo debito
						' scadenza when such a scadenza exists; otherwise the saldo is spread over
						' the quota's rate.
						If Not lStrapotere Then
							If lGrQuotaPersona.SaldoIniziale <> 0 Then
								If lGrQuotaPersona.SaldoIniziale < 0 Then
									If lScadenzaSaldoNegativo Is Nothing Then
										SpalmaSaldoIniziale(lGrQuotaPersona, lScadenzaRaccoltaDecimali, lRatePAccarezzate)
									Else
										AggiornaRataConSaldoIniziale(lGrQuotaPersona, lScadenzaSaldoNegativo, pScadenze:=lRateNonAnnullate)
									End If
								ElseIf lGrQuotaPersona.SaldoIniziale > 0 Then
									' Anche il saldo positivo mantiene la causale
									If lScadenzaSaldoPositivo Is Nothing Then
										SpalmaSaldoIniziale(lGrQuotaPersona, lScadenzaRaccoltaDecimali, lRatePAccarezzate)
									Else
										AggiornaRataConSaldoIniziale(lGrQuotaPersona, lScadenzaSaldoPositivo, pScadenze:=lRateNonAnnullate)
									End If
								End If
							ElseIf lPermettiCreazioneRateNulle Then
								' With a zero saldo and null rate allowed, a zero rata is still
								' created, but only for a saldo scadenza whose Numero is 0.
								If Assigned(lScadenzaSaldoNegativo) AndAlso lScadenzaSaldoNegativo.Numero = 0 Then
									AggiornaRataConSaldoIniziale(lGrQuotaPersona, lScadenzaSaldoNegativo, pScadenze:=lRateNonAnnullate)
								ElseIf Assigned(lScadenzaSaldoPositivo) AndAlso lScadenzaSaldoPositivo.Numero = 0 Then
									AggiornaRataConSaldoIniziale(lGrQuotaPersona, lScadenzaSaldoPositivo, pScadenze:=lRateNonAnnullate)
								End If
							End If
						End If

						' lRateNormali is the working list for every adjustment that follows: the
						' quota's non-annulled rate with the normal tipo.
						lRateNormali = lGrQuotaPersona.RateNonAnnullate().TrovaDalValoreDelCampo("Tipo", eTipoScadenzaRata.eTSR_Normale, "And")
						' In deduct-after mode the acconti come off a single rata: the first
						' normal one, or else the first non-annulled rata of any tipo. With no
						' rate at all, a message is collected and nothing is deducted.
						If lGrQuotaPersona.Acconti <> 0 And Not lAccontiScalaNelPreventivo Then
							If lRateNormali.Count = 0 Then
								If lGrQuotaPersona.RateNonAnnullate().Count = 0 Then
									' Messaggio per avvisare che non ci sono le rate della quota da cui scalare gli acconti
									lDescrizione = lGrAnagrafica.LinkAnagrafica.RagioneSociale & " int." & lGrQuotaPersona.LinkQuotaPersona.LinkUI.Interno & " non ha rate:"
									lDescrizione = lDescrizione & " impossibile scalare gli acconti versati o già richiesti"
									lMessaggio = New CMessaggio(Nothing, "", "", "", False)
									lMessaggio.Testo = lDescrizione
									lMess.Add(lMessaggio)

									lRata = Nothing
								Else
									lRata = lGrQuotaPersona.RateNonAnnullate()(0)

								End If
							Else
								lRata = lRateNormali(0)
							End If

							If Assigned(lRata) Then lRata.Importo -= lGrQuotaPersona.Acconti
						End If

						Dim lDividiImportoScadenzaRaccoltaDecimali As Integer = 0
						Dim lUltimoContatore As Integer = lRateNormali.Count - 1

						' Gestione arrotondamenti
						If lRaccogliDecimali And Assigned(lScadenzaRaccoltaDecimali) Then
							' The rounding rata is the quota's first non-annulled rata carrying
							' the collecting scadenza's Codice, and it stays Nothing when there is
							' none.
							lRataDecimali = Nothing
							llImportiDecimali = lGrQuotaPersona.RateNonAnnullate().TrovaDalValoreDelCampo("Codice", lScadenzaRaccoltaDecimali.Codice)
							If llImportiDecimali.Count > 0 Then
								lRataDecimali = llImportiDecimali(0)
							End If
						End If

						' Arrotondo l'importo delle rate per riuscire ad eliminare anche gli acconti solo con quelle
						If lApprossima Then
							' Each normal rata is cut to a whole amount, by truncation or by
							' Math.Round, and the difference goes to the rounding rata, so the
							' quota total is preserved when that rata exists; 333.60 becomes 333
							' (0.60 moved) or 334 (-0.40 moved).
							For Each lRata In lRateNormali
								lImporto2 = CDbl(lRata.Importo)
								If l2010_ApprossimaConTroncamento Then
									lDifferenza = lImporto2 - Math.Truncate(lImporto2)
								Else
									lDifferenza = lImporto2 - Math.Round(lImporto2)
								End If
								If lDifferenza <> 0 Then
									lRata.Importo = CDec(lImporto2 - lDifferenza)
									If lRaccogliDecimali And Assigned(lRataDecimali) Then
										lRataDecimali.Importo += lDifferenza
									End If
								End If
							Next
						End If

						' A rata below lImportoMinimo takes the shortfall from the following rate
						' in order, emptying any that are too small. For example, with a minimum
						' of 100, rate of 40 and 200 become 100 and 140.
						If lImportoMinimo > 0 Then
							For lIndex = 0 To lRateNormali.Count - 1
								lRata = lRateNormali.Item(lIndex)
								Dim lResto As Double = lImportoMinimo - CDbl(lRata.Importo)
								If lResto > 0 Then
									lRatap = lRata
									' Dalla lIndex+1 all'ultima
									For lIndex2 = lIndex + 1 To lRateNormali.Count - 1
										lRatap = lRateNormali.Item(lIndex2)
										If CDbl(lRatap.Importo) > lResto Then
											lRatap.Importo = CDbl(lRatap.Importo) - lResto
											lRata.Importo = CDbl(lRata.Importo) + lResto
											lResto = 0
											Exit For
										Else
											lResto = lResto - CDbl(lRatap.Importo)
											lRata.Importo += lRatap.Importo
											lRatap.Importo = 0
										End If
									Next

									' If the following rate could not cover the shortfall, the
									' last rata reached is emptied into the previous one when
									' lIndex is above 0; for example, a minimum of 100 with rate
									' 150 and 60 gives 210 and 0.
									If lResto > 0 Then
										If lIndex > lDividiImportoScadenzaRaccoltaDecimali Then
											Dim lRataPrecedente As CRata = lRateNormali.Item(lIndex - 1)
											lRataPrecedente.Importo += lRatap.Importo
											lRatap.Importo = 0
										End If
									End If
								End If
							Next

						End If

						' A negative rata is zeroed and its amount is taken from the next normal
						' rata, or, for the last rata, from the rounding rata, or else from the
						' first rata. Moving forward lets a deficit cascade: -50, 30, 100 becomes
						' 0, 0, 80.
						If lEliminaRate Then

							For lIndex = 0 To lRateNormali.Count - 1
								lRata = lRateNormali.Item(lIndex)
								If lRata.Importo < 0 Then
									' il check di errore viene spostato su indice + 1 e l'indice viene aumentato di 1
									' se indice+1 non va bene si considera indice+2 ecc.
									If lIndex < lRateNormali.Count - 1 Then
										lRatap = lRateNormali.Item(lIndex + 1)
										lImporto2 = Math.Abs(lRata.Importo)
										lRata.Importo = 0
										lRatap.Importo = CDbl(lRatap.Importo) - lImporto2
									ElseIf lRataDecimali IsNot Nothing Then
										lImporto2 = Math.Abs(lRata.Importo)
										lRata.Importo = 0
										lRataDecimali.Importo = CDbl(lRataDecimali.Importo) - lImporto2
									ElseIf lIndex > 0 Then
										lRatap = lRateNormali.Item(0)
										lImporto2 = Math.Abs(lRata.Importo)
										lRata.Importo = 0
										lRatap.Importo = CDbl(lRatap.Importo) - lImporto2
									End If
								End If
							Next
						End If

						' Se la quota è compresa tutto l'esercizio, la ignoro
						If (lGrQuotaPersona.LinkQuotaPersona.DataInizio <> LinkEsercizio.DataInizio _
								   Or lGrQuotaPersona.LinkQuotaPersona.DataFine <> LinkEsercizio.DataFine) Then
							' A quota that starts or ends inside the esercizio has the amounts of
							' rate outside its period removed and reassigned to rate within it; a
							' quota that covers the whole esercizio skips this block.
							lColl.Clear()
							lQuotaLontanaDallEspercizio = 0
							' Qua elimino tutti i valori del periodo prima dell'entrata
							For lContatore = 0 To lRateNormali.Count - 1
								lRata = lRateNormali(lContatore)
								If lRata.Importo <> 0 Then
									' A rata dated before a mid-year entry is emptied, and its
									' amount is accumulated in lQuotaLontanaDallEspercizio for
									' redistribution.
									If lRata.Data < lGrQuotaPersona.LinkQuotaPersona.DataInizio _
										  And lGrQuotaPersona.LinkQuotaPersona.DataInizio <> LinkEsercizio.DataInizio Then
										lQuotaLontanaDallEspercizio += lRata.Importo

										lRata.Importo = 0

										' With the UltimaRataPrimaData criterion, the emptied rata
										' dated from the last rata before the entry date onwards
										' is also collected, so it can take back a share of the
										' redistributed amount.
										If lGrQuotaPersona.GetSceltaRataSubentro(lCriterioCambioPrimaRata, lCriterioCambioSecondaRata) = eCriterioSceltaRata.UltimaRataPrimaData Then
											With lGrQuotaPersona.LinkQuotaPersona
												Dim lData As Date = lRata.Data
												Dim lRataPiccola As CRata = GetPrimaRataDisponibileQuotaPersona(lRateNormali, .DataInizio, eCriterioSceltaRata.UltimaRataPrimaData)
												If lData >= lRataPiccola.Data AndAlso lQuotaLontanaDallEspercizio <> 0 AndAlso Not lColl.Contains(lRata) Then
													lColl.AggiungiNuovo(lRata)
												End If
											End With
										End If
									ElseIf lRata.Data > lGrQuotaPersona.LinkQuotaPersona.DataFine _
											And lGrQuotaPersona.LinkQuotaPersona.DataFine <> LinkEsercizio.DataFine Then
										' la data di fine della quota persona si riferisce ad un'esercizio successivo
										' sommo il valore di tutte le rate escluse
										lQuotaLontanaDallEspercizio += lRata.Importo
										' A rata dated after a mid-year exit is emptied in the
										' same way, and its amount is accumulated.
										lRata.Importo = 0
									ElseIf lQuotaLontanaDallEspercizio <> 0 Then
										' Rate inside the period are collected only once some
										' amount has already been removed, that is, after the
										' first emptied rata.
										lColl.AggiungiNuovo(lRata)
									End If
								End If
							Next

							If lQuotaLontanaDallEspercizio <> 0 Then
								' When no rata inside the period was collected, as for a quota
								' that only ends early, the whole removed amount goes to the one
								' rata chosen around the quota's end date.
								If lColl.Count = 0 Then

									With lGrQuotaPersona.LinkQuotaPersona
										lRata = GetPrimaRataDisponibileQuotaPersona(lRateNormali, .DataFine, _
																					lGrQuotaPersona.GetSceltaRataSubentro( _
																											lCriterioCambioPrimaRata, lCriterioCambioSecondaRata))
									End With
									' Aggiungo l'importo alla rata
									lRata.Importo += lQuotaLontanaDallEspercizio

								Else

									' Otherwise the amount is spread equally over the collected
									' rate, the rata chosen around the entry date receives the
									' remainder, and the collected rate are rounded again with
									' their differences sent to that rata.
									With lGrQuotaPersona.LinkQuotaPersona
										lRata = GetPrimaRataDisponibileQuotaPersona(lRateNormali, .DataInizio, _
																					  lGrQuotaPersona.GetSceltaRataSubentro(
																						 lCriterioCambioPrimaRata, lCriterioCambioSecondaRata))
									End With
									SpalmaImportoSuRate(eTipoSpalmaImportoSuRate.eTSISR_Equamente, lGrQuotaPersona, lColl, lQuotaLontanaDallEspercizio, lRata)

									' Devo differenziare i due codici di arrotondamento
									lRataDecimali = Nothing
									If lRaccogliDecimali Then lRataDecimali = lRata
									If lApprossima Then
										For Each lRata In lColl
											lImporto2 = CDbl(lRata.Importo)
											If l2010_ApprossimaConTroncamento Then
												lDifferenza = lImporto2 - Math.Truncate(lImporto2)
											Else
												lDifferenza = lImporto2 - Math.Round(lImporto2)
											End If
											If lDifferenza <> 0 Then
												lRata.Importo = CDec(lImporto2 - lDifferenza)
												If lRaccogliDecimali And Assigned(lRataDecimali) Then
													lRataDecimali.Importo += lDifferenza
												End If
											End If
										Next
									End If
								End If
							End If

						End If

						' Kept old rate: each old row of this quota whose Numero matches a new
						' normal rata gives that rata back its old amount, and the difference is
						' accumulated. Matched rows leave the cache, so each is used once.
						If pDataMantieniRateAl <> Nothing AndAlso VecchieRate.Count > 0 Then
							lQuotaLontanaDallEspercizio = 0
							lQuotaSalto = False

							' Legge dal fondo e, fino a che le rate appartengono
							' alla quota, ne cerca le rate normali. Quando lIdQuotaPersona <> lGrQuotaPersona.LinkQuotaPersona.Id
							' non c'è più bisogno di cercare.
							For lContatore = VecchieRate.Count - 1 To 0 Step -1
								' The scan runs from the end and stops at the first row of another
								' quota once this quota's block has been met, which relies on the
								' GetVecchieRate ordering.
								lVecchiaRata = VecchieRate.Item(lContatore)
								If lVecchiaRata.IdQuotaPersona = lGrQuotaPersona.LinkQuotaPersona.Id Then
									lQuotaSalto = True
									lRata = lRateNormali.TrovaIlPrimoDalValoreDelCampo("Numero", lVecchiaRata.Numero)
									If Assigned(lRata) Then
										' For example, a new rata of 300 and an old one of 250:
										' the rata goes back to 250, and 50 is accumulated for
										' redistribution.
										lQuotaLontanaDallEspercizio += lRata.Importo - lVecchiaRata.Importo
										lRata.Importo = lVecchiaRata.Importo
										VecchieRate.RemoveAt(lContatore)
									End If
								Else
									If lQuotaSalto Then Exit For
								End If
							Next

							If lQuotaLontanaDallEspercizio <> 0 Then
								lColl.Clear()
								' The difference goes to normal rate dated on or after the keep
								' date and within the quota's period, using
								' pTipoSpalmaImportiRateMantenuti; the first rata on or after the
								' keep date takes the remainder and the rounding differences.
								For Each lRata In lRateNormali
									If lRata.Data >= pDataMantieniRateAl _
									  AndAlso (lRata.Data >= lGrQuotaPersona.LinkQuotaPersona.DataInizio And lRata.Data <= lGrQuotaPersona.LinkQuotaPersona.DataFine) Then
										lColl.AggiungiNuovo(lRata)
									End If
								Next

								lRata = GetPrimaRataDisponibileQuotaPersona(lRateNormali, pDataMantieniRateAl, eCriterioSceltaRata.PrimaRataDopoData)
								SpalmaImportoSuRate(pTipoSpalmaImportiRateMantenuti, lGrQuotaPersona, lColl, lQuotaLontanaDallEspercizio, lRata)

								' Devo differenziare i due codici di arrotondamento
								lRataDecimali = Nothing
								If lRaccogliDecimali Then lRataDecimali = lRata
								If lApprossima Then
									For Each lRata In lColl
										lImporto2 = CDbl(lRata.Importo)
										If l2010_ApprossimaConTroncamento Then
											lDifferenza = lImporto2 - Math.Truncate(lImporto2)
										Else
											lDifferenza = lImporto2 - Math.Round(lImporto2)
										End If
										If lDifferenza <> 0 Then
											lRata.Importo = CDec(lImporto2 - lDifferenza)
											If lRaccogliDecimali And Assigned(lRataDecimali) Then
												lRataDecimali.Importo += lDifferenza
											End If
										End If

									Next
								End If
							End If

						End If

						' Negative amounts are moved forward again after the reallocations, but
						' only for rate not protected by the keep date.
						If lEliminaRate Then
							For lIndex = 0 To lRateNormali.Count - 1
								lRata = lRateNormali.Item(lIndex)
								If lRata.Importo < 0 Then
									If pDataMantieniRateAl = Nothing OrElse lRata.Data >= pDataMantieniRateAl Then
										If lIndex < lRateNormali.Count - 1 Then
											lRatap = lRateNormali.Item(lIndex + 1)
											lImporto2 = Math.Abs(lRata.Importo)
											lRata.Importo = 0
											lRatap.Importo = CDbl(lRatap.Importo) - lImporto2
										ElseIf lRataDecimali IsNot Nothing Then
											lImporto2 = Math.Abs(lRata.Importo)
											lRata.Importo = 0
											lRataDecimali.Importo = CDbl(lRataDecimali.Importo) - lImporto2
										ElseIf lIndex > 0 Then
											lRatap = lRateNormali.Item(0)
											lImporto2 = Math.Abs(lRata.Importo)
											lRata.Importo = 0
											lRatap.Importo = CDbl(lRatap.Importo) - lImporto2
										End If
									End If
								End If
							Next
						End If


					Next
				Next
			End If

			' Final pass: a quota with no non-annulled rata is annulled, and an anagrafica is
			' annulled when none of its quote kept a rata.
			For Each lGrAnagrafica In Anagrafiche
				Dim lQuotaValida As Boolean = False
				For Each lGrQuotaPersona In lGrAnagrafica.QuotePersona
					Dim lOltreSaldoIniziale As Boolean = False
					For Each lRata In lGrQuotaPersona.RateNonAnnullate()
						If Not lRata.Annullata Then
							lOltreSaldoIniziale = True
							lRata.Importo = FormattaValuta(lRata.Importo)
							Exit For
						End If
					Next
					If lOltreSaldoIniziale = False Then
						lGrQuotaPersona.Annullata = True
					Else
						lQuotaValida = True
					End If
				Next
				If lQuotaValida = False Then
					lGrAnagrafica.Annullata = True
				End If
			Next
		End If

		' The collected errors, warnings and acconti notes are shown together in one window,
		' including when the calculation was skipped because of invalid ripartizioni.
		If lMess.Count > 0 Then
			Dim lFrmMessaggio As New frmMessaggio
			lFrmMessaggio.Carica(eTipoFrmMessaggio.eTFM_Errore, lMess _
					 , "CREAZIONE RATE" _
					 , "" _
					 , "Risultato calcolo rate" _
					 , "Dettagli" _
					 , Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
		End If


	End Sub

	''' <summary>
	''' Picks a rata relative to pData. PrimaRataDopoData returns the first rata dated on or after
	''' pData in collection order, falling back to the last rata; any other criterion returns the
	''' latest rata dated on or before pData, falling back to the first. pRate must not be empty, or
	''' the fallback index fails.
	''' </summary>
	Private Function GetPrimaRataDisponibileQuotaPersona(ByRef pRate As CPerCollection, ByRef pData As Date, ByVal pCriterio As TalleRio.eCriterioSceltaRata) As TalleRio.CRata
		Dim lRataUltimaData As TalleRio.CRata
		Dim lRata As TalleRio.CRata

		For Each lRata In pRate
			If pCriterio = eCriterioSceltaRata.PrimaRataDopoData Then
				If lRata.Data < pData Then Continue For
				lRataUltimaData = lRata
				Exit For
			Else
				' Nel caso del check della fine, devo verificare l'ultima rata ANTECEDENTE la data
				If lRata.Data <= pData Then
					' Using <= lets a later rata with the same date replace an earlier one. For
					' rate on days 10, 20 and 30 and pData on day 25, this branch returns day 20,
					' while PrimaRataDopoData returns day 30.
					If Not Assigned(lRataUltimaData) OrElse lRataUltimaData.Data <= lRata.Data Then
						lRataUltimaData = lRata
					End If
				End If
			End If
		Next

		If Assigned(lRataUltimaData) Then
			GetPrimaRataDisponibileQuotaPersona = lRataUltimaData
		Else
			If pCriterio = eCriterioSceltaRata.PrimaRataDopoData Then
				GetPrimaRataDisponibileQuotaPersona = pRate(pRate.Count - 1)
			Else
				GetPrimaRataDisponibileQuotaPersona = pRate(0)
			End If
		End If

	End Function

	' Metodo che utilizzo per aggiornare il gruppo rata anche in base al saldo iniziale
	Private Sub SpalmaSaldoIniziale(ByVal pGruppoRate_QuotaPersona As CGruppoRate_QuotaPersona _
								   , ByVal pScadenzaRaccoltaDecimali As CGruppoRate_Scadenza _
								   , ByVal pDividiEquamenteSuNRate As Integer)
		' Spreads SaldoIniziale over the scadenze. Without existing rate, one rata is created for
		' each scadenza in Scadenze; otherwise each share is added to the existing normal rate.
		' Each share is the saldo times the scadenza's Percentuale, or times 100 /
		' pDividiEquamenteSuNRate, divided by 100.
		Dim lRata As TalleRio.CRata
		Dim lRate As TalleRio.CPerCollection
		Dim lRataSaldoC As TalleRio.CRata
		Dim lScadenzaDacc As TalleRio.CGruppoRate_Scadenza
		Dim lDecimali As Double
		Dim lImporto As Double = 0.0
		Dim lImportoDecimali As Double = 0.0
		Dim lDividiImportoScadenza As Decimal

		' In questo metodo divido il saldo nelle varie rate collegate alle scadenze

		If pDividiEquamenteSuNRate <> 0 Then
			' For example, 4 rate give 25, so a saldo of -400 puts -100 on each rata whatever the
			' scadenze's percentages.
			lDividiImportoScadenza = 100 / pDividiEquamenteSuNRate
		End If

		lRate = pGruppoRate_QuotaPersona.RateNonAnnullate()

		If lRate.Count = 0 Then
			For Each lScadenzaDacc In Me.Scadenze
				lRata = Me.AggiungiRata(pGruppoRate_QuotaPersona.LinkQuotaPersona)
				lDecimali = FormattaValuta((pGruppoRate_QuotaPersona.SaldoIniziale * (IIf(lDividiImportoScadenza = 0, lScadenzaDacc.Percentuale, lDividiImportoScadenza))) / 100)
				lImporto += lDecimali
				lRata.Importo = lDecimali
				lRata.Codice = lScadenzaDacc.Codice
				lRata.Data = lScadenzaDacc.Data
				lRata.Causale = lScadenzaDacc.Causale
				lRata.Tipo = lScadenzaDacc.Tipo
				lRata.Numero = lScadenzaDacc.Numero
				lRata.LinkGruppoRate_Scadenza = lScadenzaDacc
			Next
			lRate = pGruppoRate_QuotaPersona.RateNonAnnullate()
		Else
			' Solo le normali
			For Each lRata In lRate.TrovaDalValoreDelCampo("Tipo", eTipoScadenzaRata.eTSR_Normale, "And")
				' Each rata finds its scadenza through its Codice, so every normal rata must carry
				' the Codice of an existing scadenza for element (0) to exist.
				lScadenzaDacc = Me.Scadenze.TrovaDalValoreDelCampo("Codice", lRata.Codice)(0)
				lDecimali = FormattaValuta((pGruppoRate_QuotaPersona.SaldoIniziale * (IIf(lDividiImportoScadenza = 0, lScadenzaDacc.Percentuale, lDividiImportoScadenza))) / 100)
				lImporto += lDecimali
				lRata.Importo += lDecimali
			Next
		End If


		' Raccolgo gli eventuali decimali in un'unica rata
		If Assigned(pScadenzaRaccoltaDecimali) And lRate.Count > 0 Then
			' The residue left by passing each share through FormattaValuta is added to the rata
			' of the collecting scadenza, so the shares and the residue together equal
			' SaldoIniziale.
			lRataSaldoC = lRate.TrovaDalValoreDelCampo("Codice", pScadenzaRaccoltaDecimali.Codice)(0)
			lImportoDecimali = FormattaValuta(New Decimal(pGruppoRate_QuotaPersona.SaldoIniziale - lImporto))
			lRataSaldoC.Importo += lImportoDecimali
		End If
	End Sub

	Public Sub CalcolaNumeroScadenzeNormali(ByRef Sender As Object)
		' Counts only valid scadenze whose Tipo includes the normal bit, through ScadenzePerTipo.
		Sender = Me.ScadenzePerTipo(eTipoScadenzaRata.eTSR_Normale).Count
	End Sub

	''' <summary>
	''' Shows the number of scadenze and, unless the studio's IsAssidata is set, the total rate
	''' count over all quote, joined through Txt_ConcatenaStringa.
	''' </summary>
	Public Sub CalcolaNumeroScadenze(ByRef Sender As Object)
		Dim lScadenze As Integer
		Dim lRate As Integer
		Dim lGrAnagrafica As CGruppoRate_Anagrafica
		Dim lGrQuotaPersona As CGruppoRate_QuotaPersona
		Dim lStrTotale As String

		lScadenze = 0
		lRate = 0
		lScadenze = Me.Scadenze.Count
		' Verifico se sono assidato
		If Not MainInstaller.AnagraficaStudio.IsAssidata Then
			For Each lGrAnagrafica In Anagrafiche
				For Each lGrQuotaPersona In lGrAnagrafica.QuotePersona
					lRate += lGrQuotaPersona.Rate.Count
				Next
			Next
		End If

		lStrTotale = lScadenze & " scadenze"
		If lRate > 0 Then
			lStrTotale = Txt_ConcatenaStringa(lStrTotale, lRate & " rate")
		End If
		Sender = lStrTotale
	End Sub

	''' <summary>
	''' Adds up the total that each valid scadenza returns through its ByRef argument.
	''' </summary>
	Public Function CalcolaTotaleImportoRate() As Double
		Dim lScadenza As TalleRio.CGruppoRate_Scadenza
		Dim lTotInScadenza As Double
		Dim lTotComplessivo As Double

		For Each lScadenza In Me.Scadenze.Validi
			lScadenza.CalcolaTotale(lTotInScadenza)
			lTotComplessivo += lTotInScadenza
		Next

		Return lTotComplessivo
	End Function

	''' <summary>
	''' Totals preventivo, saldo precedente and acconti over the active quote of the active
	''' anagrafiche. With pRecuperaDatiDaRate the preventivo is rebuilt from the non-annulled rate
	''' minus the acconti, and minus the saldo when ApprossimaEuro is on: rate of 1100, saldo 200
	''' and acconti 300 give 600, or 800 without ApprossimaEuro.
	''' </summary>
	Public Sub GetTotaliGruppoRate(ByRef pTotalePreventivo As Decimal, ByRef pTotaleSaldoPrecedente As Decimal, ByRef pTotaleAcconti As Decimal, ByVal pRecuperaDatiDaRate As Boolean)
		Dim lGrAnagrafica As CGruppoRate_Anagrafica
		Dim lGrQuotaPersona As CGruppoRate_QuotaPersona
		Dim lVal As Double
		Dim lRata As CRata
		Dim lApprossimaConTroncamento As Boolean

		lApprossimaConTroncamento = FunzioniFrameWorkMS.GetParametroProgramma("Rate", "ApprossimaConTroncamento").ValoreBooleano

		' The ByRef totals start from zero (Nothing for Decimal), so the values the caller passes
		' in are discarded.
		pTotalePreventivo = Nothing
		pTotaleAcconti = Nothing
		pTotaleSaldoPrecedente = Nothing

		For Each lGrAnagrafica In Me.Anagrafiche.Validi
			If Not lGrAnagrafica.Annullata Then
				For Each lGrQuotaPersona In lGrAnagrafica.QuotePersona.Validi
					If Not lGrQuotaPersona.Annullata Then

						If pRecuperaDatiDaRate Then
							For Each lRata In lGrQuotaPersona.Rate
								If Not lRata.Annullata Then
									pTotalePreventivo += lRata.Importo
								End If
							Next
						Else
							pTotalePreventivo += lGrQuotaPersona.Preventivo
						End If

						pTotaleSaldoPrecedente += lGrQuotaPersona.SaldoIniziale
						pTotaleAcconti += lGrQuotaPersona.Acconti
					End If
				Next
			End If
		Next

		If ApprossimaEuro Then lVal = pTotaleSaldoPrecedente

		If pRecuperaDatiDaRate Then
			pTotalePreventivo = (pTotalePreventivo - lVal - pTotaleAcconti)
		End If

	End Sub

	''' <summary>
	''' Returns a new collection of the valid scadenze whose Tipo shares at least one bit with
	''' pTipo, so combined tipi can be matched with a single call.
	''' </summary>
	Public Function ScadenzePerTipo(ByVal pTipo As Integer) As TalleRio.CPerCollection
		Dim lCollScadenze As TalleRio.CPerCollection
		Dim lScadenza As TalleRio.CGruppoRate_Scadenza
		lCollScadenze = New TalleRio.CPerCollection(True, Me, Me.GestoreDb)
		For Each lScadenza In Scadenze.Validi(False)
			If lScadenza.Tipo And pTipo Then lCollScadenze.Add(lScadenza)
		Next
		Return lCollScadenze
	End Function

	Public Sub CalcolaEsercizio(ByRef Sender As Object)
		Sender = Me.LinkEsercizio.NomeEsteso
	End Sub

	''' <summary>
	''' Builds SQL whose single column joins Nome_Esteso and Id_Condominio=id with |, ordered by
	''' condominio position and esercizio start. The FiltroEsercizio Valore is inserted as it is
	''' after IN, so it must already be a parenthesised list such as (3,5).
	''' </summary>
	Public Sub SelectDistinctEsercizio(ByRef vOutString As String, ByVal VFiltri As TalleRio.CPerListaFiltriSql)
		Dim lFiltro As TalleRio.CPerFiltro
		Dim lStr As String

		lStr = "SELECT Esercizi.Nome_Esteso " _
				& Me.GestoreDb.SqlConcat() _
				& "'|' " _
				& Me.GestoreDb.SqlConcat() _
				& " 'Id_Condominio=' " _
				& Me.GestoreDb.SqlConcat() _
				& " Condomini.Id"
		lStr = lStr & " FROM Esercizi, Condomini"
		lStr = lStr & " Where (Esercizi.Id_Condominio = Condomini.Id)"

		lFiltro = VFiltri.TrovaPerNome("FiltroEsercizio")
		If Assigned(lFiltro) Then
			lStr = lStr & " And (Esercizi.Id in " & lFiltro.Valore & ")"
		End If

		lStr = lStr & " Order By Condomini.Posizione, Esercizi.Data_Inizio, Esercizi.Nome"

		vOutString = lStr

	End Sub

	''' <summary>
	''' Returns two concatenated columns: the condominio description with its Id_Condominio, and the
	''' esercizio description marked Aperto or Chiuso with its Id_Esercizio. SqlConcat and SqlIF
	''' supply the database-specific syntax.
	''' </summary>
	Public Sub SelectDistinctCondominio(ByRef vOutString As String, ByVal VFiltri As TalleRio.CPerListaFiltriSql)
		Dim lFiltro As TalleRio.CPerFiltro
		Dim lStr As String

		lStr = "SELECT Condomini.Sys_Short_Desc " _
				& Me.GestoreDb.SqlConcat() _
				& "'|' " _
				& Me.GestoreDb.SqlConcat() _
				& " 'Id_Condominio=' " _
				& Me.GestoreDb.SqlConcat() _
				& " Condomini.Id, "

		lStr &= " Esercizi.Sys_Short_Desc " _
				& Me.GestoreDb.SqlConcat() _
				& Me.GestoreDb.SqlIF("Esercizi.Attivo = 'S'", "' (Aperto)'", "' (Chiuso)'") _
				& Me.GestoreDb.SqlConcat() _
				& " '|Id_Esercizio=' " _
				& Me.GestoreDb.SqlConcat() _
				& " Esercizi.Id"

		lStr = lStr & " FROM Condomini INNER JOIN Esercizi ON (Esercizi.Id_Condominio "
		lStr = lStr & " = Condomini.Id)"
		lFiltro = VFiltri.TrovaPerNome("FiltroEsercizio")
		If Assigned(lFiltro) Then
			lStr = lStr & " WHERE Esercizi.Id in " & lFiltro.Valore
		End If

		lStr = lStr & " Order By Condomini.Posizione"

		vOutString = lStr

	End Sub

	''' <summary>
	''' Display text made of the condominio Codice, the condominio short description and the
	''' esercizio long description, followed by Aperto or Chiuso according to Attivo.
	''' </summary>
	Public Sub CalcolaCondominio(ByRef Sender As Object)
		Dim lTesto As String = ""
		Dim lEsercizio As TalleRio.CEsercizio

		lEsercizio = Me.LinkEsercizio
		If lEsercizio.Attivo = True Then
			lTesto = " (Aperto)"
		Else
			lTesto = " (Chiuso)"
		End If
		Sender = lEsercizio.LinkCondominio.getCampo("Codice").AsString & " - " _
				   & lEsercizio.LinkCondominio.CreaDescrizioneBreve & " - " _
				   & lEsercizio.CreaDescrizioneLunga & lTesto
	End Sub

	''' <summary>
	''' Registers the four detail sets the accessors load: scadenze joined on Id_Gruppo_Rate and
	''' ordered by Data and then Numero, ripartizioni joined on both the group and Id_Esercizio, and
	''' anagrafiche and rate di acconto joined on the group only.
	''' </summary>
	Public Overrides Sub DoLoadDetails(ByVal vSender As Object)

		MyBase.DoLoadDetails(vSender)

		Dim lDS As TalleRio.CPerCollDetails
		Dim lJoins As TalleRio.CPerListaJoins
		Dim lDett As TalleRio.CPerDetails

		lDS = CType(vSender, TalleRio.CPerCollDetails)

		'Scadenze
		lJoins = New TalleRio.CPerListaJoins
		lJoins.Add(New TalleRio.CPerJoin("Id_Gruppo_Rate", Me.getCampo("Id")))

		lDett = lDS.AggiungiDettagli(0, 0, GetType(TalleRio.CGruppoRate_Scadenza), lJoins, "Scadenze")

		lDett.ListaOrdinamenti.Add("Data")
		lDett.ListaOrdinamenti.Add("Numero")

		lJoins = New TalleRio.CPerListaJoins
		lJoins.Add(New TalleRio.CPerJoin("Id_Gruppo_Rate", Me.getCampo("Id")))
		lJoins.Add(New TalleRio.CPerJoin("Id_Esercizio", Me.getCampo("Id_Esercizio")))

		lDS.AggiungiDettagli(0, 0, GetType(TalleRio.CGruppoRate_Ripartizione), lJoins, "Ripartizioni")

		'Anagrafiche e quote persona
		lJoins = New TalleRio.CPerListaJoins
		lJoins.Add(New TalleRio.CPerJoin("Id_Gruppo_Rate", Me.getCampo("Id")))
		lDS.AggiungiDettagli(0, 0, GetType(TalleRio.CGruppoRate_Anagrafica), lJoins, "Anagrafiche")

		'Rate di Acconto
		lJoins = New TalleRio.CPerListaJoins
		lJoins.Add(New TalleRio.CPerJoin("Id_Gruppo_Rate", Me.getCampo("Id")))
		lDS.AggiungiDettagli(0, 0, GetType(TalleRio.CGruppoRate_RateAcconto), lJoins, "Rate di acconto")

	End Sub

	''' <summary>
	''' Adds the ElencoStampe and EliminaRate procedures; both are enabled only while the group has
	''' no unsaved changes, as checked by the two Possibile callbacks.
	''' </summary>
	Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
		MyBase.DoLoadProcedure(Sender)

		Dim lElencoProcedure As TalleRio.CPerProcedureList
		Dim lProcedure As TalleRio.CPerProcedura

		lElencoProcedure = Sender
		lProcedure = New TalleRio.CPerProcedura(Me)

		With lProcedure
			.Nome = "ElencoStampe"
			.EventManager.OnEvent = AddressOf ElencoStampe
			.EventManager.OnEnabled = AddressOf ElencoStampePossibile
		End With
		lElencoProcedure.Add(lProcedure)

		lProcedure = New TalleRio.CPerProcedura(Me)
		With lProcedure
			.Nome = "EliminaRate"
			.EventManager.OnEvent = AddressOf EliminaRate
			.EventManager.OnEnabled = AddressOf EliminaRatePossibile
		End With
		lElencoProcedure.Add(lProcedure)

	End Sub

	''' <summary>
	''' Prints the slips of the group's instalments through CR_InizializzaBollettini (one a person and due date, with
	''' its barcode; the barcodes are saved, so the slips can be collected by barcode) and shows them in the preview,
	''' from which they are exported or printed.
	''' </summary>
	Public Sub ElencoStampe(ByVal vSender As Object)
		Dim lCondominio As CCondominio = Me.LinkEsercizio.LinkCondominio
		Dim lReport As New rptProspettoRateTriplo
		Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, lCondominio, Me.LinkEsercizio, "BOLLETTINI RATE")
		Dim lBollettini As New List(Of CCR_Anagrafica)
		Dim lRate As New List(Of CCR_Item1)
		Dim lBarCode As CPerCollection = Nothing
		lOpzioni.SetTitoloEsportazione(lCondominio.Codice & " - Bollettini " & Me.CreaDescrizioneBreve())
		CR_InizializzaBollettini(lOpzioni, lReport, lCondominio, Me.LinkEsercizio.LinkAmministratore, Me.LinkEsercizio.QuotePersona, Nothing, Me.Scadenze, lBollettini, lRate, lBarCode, eTipoDescrizioneInterniBollettiniRate.BollettinoTriplo)
		' Nothing is shown when no bollettini were produced; the message is the only feedback.
		If lBollettini.Count = 0 Then
			MSMsgBox("Nessun bollettino da stampare...", Me, MsgBoxStyle.Exclamation)
			Exit Sub
		End If
		' The report's bollettini and rate tables are bound to the two lists filled above before
		' the options are applied.
		lReport.Database.Tables("bollettini").SetDataSource(lBollettini)
		lReport.Database.Tables("rate").SetDataSource(lRate)
		lOpzioni.ApplicaAlReport(lReport)
		Dim lViewer As New frmCRViewer
		lViewer.MostraReport(lReport, lOpzioni)
	End Sub

	''' <summary>Deletes the group's instalments, once confirmed, and saves the group.</summary>
	Public Sub EliminaRate(ByVal vSender As Object)
		Dim lAna As CGruppoRate_Anagrafica
		Dim lQP As CGruppoRate_QuotaPersona
		Dim lIndex As Integer
		If MSMsgBox("Eliminare le rate del gruppo " & Me.CreaDescrizioneBreve() & "?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
		For Each lAna In Me.Anagrafiche
			For Each lQP In lAna.QuotePersona
				' Every rata is invalidated from the last to the first, and each quota and
				' anagrafica is set to psDettagliModificati before the group is saved.
				For lIndex = lQP.Rate.Count - 1 To 0 Step -1
					lQP.Rate.Invalida(lIndex)
				Next
				lQP.SetState(PerState.psDettagliModificati)
			Next
			lAna.SetState(PerState.psDettagliModificati)
		Next
		' On failure the last database error message is shown, and the controls are refreshed in
		' either case.
		If Me.Persisti(True, False, False, vSender) <> SqlRisultato.srOk Then
			MSMsgBox("Errore nell'eliminazione delle rate" & vbCrLf & GestoreDb.UltimoMessaggioErrore, Me, MsgBoxStyle.Exclamation)
		End If
		FunzioniEStampeBralaTix.MainController.RefreshControls(Me, vSender, True, True)
	End Sub

	Public Sub ElencoStampePossibile(ByVal vSender As Object)
		DirectCast(vSender, TalleRio.CPerProcedura).Enabled = (State = PerState.psNoModificato)
	End Sub

	Public Sub EliminaRatePossibile(ByVal vSender As Object)
		DirectCast(vSender, TalleRio.CPerProcedura).Enabled = (State = PerState.psNoModificato)
	End Sub

	''' <summary>
	''' Loads the Scadenze detail through ElencoDettagli.Carica and returns fCollScadenze;
	''' RateAcconto, Ripartizioni and Anagrafiche follow the same pattern with their own fields.
	''' </summary>
	Public Function Scadenze() As TalleRio.CPerDetails
		ElencoDettagli.Carica(Me.fCollScadenze, GetType(TalleRio.CGruppoRate_Scadenza), True)

		Return fCollScadenze
	End Function

	Public Function RateAcconto() As TalleRio.CPerDetails
		ElencoDettagli.Carica(Me.fCollRateAcconto, GetType(TalleRio.CGruppoRate_RateAcconto), True)

		Return fCollRateAcconto
	End Function

	Public Function Ripartizioni() As TalleRio.CPerDetails
		ElencoDettagli.Carica(Me.fCollRipartizioni, GetType(TalleRio.CGruppoRate_Ripartizione), True)

		Return fCollRipartizioni
	End Function

	Public ReadOnly Property Anagrafiche() As TalleRio.CPerDetails
		Get
			ElencoDettagli.Carica(Me.fCollAnagrafiche, GetType(TalleRio.CGruppoRate_Anagrafica), True)

			Return fCollAnagrafiche
		End Get
	End Property

	''' <summary>
	''' Reads and writes the element linked by the Id_Esercizio link field.
	''' </summary>
	Public Property LinkEsercizio() As TalleRio.CEsercizio
		Get
			Return CType(getCampo("Id_Esercizio"), TalleRio.CPerLinkField).LinkedElement
		End Get
		Set(ByVal Value As TalleRio.CEsercizio)
			CType(getCampo("Id_Esercizio"), TalleRio.CPerLinkField).LinkedElement = Value
		End Set
	End Property

	Public Property LinkScadenzaOrigine() As TalleRio.CGruppoRate_Scadenza
		Get
			Return CType(getCampo("Id_Scadenza_Origine"), TalleRio.CPerLinkField).LinkedElement
		End Get
		Set(ByVal Value As TalleRio.CGruppoRate_Scadenza)
			CType(getCampo("Id_Scadenza_Origine"), TalleRio.CPerLinkField).LinkedElement = Value
		End Set
	End Property

	Public Overrides Function CreaDescrizioneLunga(Optional ByVal vFromEditor As Boolean = False) As String
		Return Me.LinkEsercizio.SysDescrizioneBreve & " - " & Me.CreaDescrizioneBreve()
	End Function

	''' <summary>
	''' Builds the text from the Descrizione field and the number of scadenze, for example Ordinarie
	''' (4 scadenze); calling it loads Scadenze.
	''' </summary>
	Public Overrides Function CreaDescrizioneBreve(Optional ByVal vFromEditor As Boolean = False) As String
		Return Me.getCampo("Descrizione").AsString & " (" & Me.Scadenze().Count & " scadenze)"
	End Function

	''' <summary>
	''' Returns the distinct CAnagrafica objects, compared by Id, of the active group anagrafiche.
	''' With pIgnoraPersoneConRateNulle set, an anagrafica is left out when its rate, grouped and
	''' limited to pScadenze, sum to zero; rate of +50 and -50 also count as zero.
	''' </summary>
	Public Function GetCollCAnagrafiche(Optional ByRef pScadenze As TalleRio.CPerCollection = Nothing, Optional ByVal pIgnoraPersoneConRateNulle As Boolean = False) As TalleRio.CPerCollection
		Dim lColl As TalleRio.CPerCollection
		Dim lGrAnagrafica As TalleRio.CGruppoRate_Anagrafica
		Dim lRate As CPerCollection
		Dim lSkippo As Boolean

		lColl = New TalleRio.CPerCollection(False, Me, MainDB)

		For Each lGrAnagrafica In Anagrafiche
			lSkippo = False
			If Not lGrAnagrafica.Annullata Then
				If pIgnoraPersoneConRateNulle Then
					lRate = lGrAnagrafica.GetRate(True, Nothing, pScadenze)
					If lRate.SommaDiCampo("Importo") = 0 Then lSkippo = True
				End If
				If Not lSkippo Then
					If lColl.TrovaDalValoreDelCampo("Id", lGrAnagrafica.LinkAnagrafica.Id, "", True).Count = 0 Then
						lColl.AggiungiNuovo(lGrAnagrafica.LinkAnagrafica)
					End If
				End If
			End If

		Next
		Return lColl
	End Function

	''' <summary>
	''' In-memory row for the GetVecchieRate query, with one field for each selected column other
	''' than Id.
	''' </summary>
	Private Class CGruppoRate_VecchiaRata
		Inherits CVirtualElement

		Public Sub New()
			With ElencoCampi
				.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, "null")
				.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0).ValoreCampoVuoto = ""
				.CreaEAggiungiCampo("Causale", PerFieldType.ftString, 255, False, True, "")
				.CreaEAggiungiCampo("Numero", PerFieldType.ftInteger, 0, False, True, 0).ValoreCampoVuoto = ""
				.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 255, False, True, "")
				' Tipo defaults to the normal tipo only until the query loads the actual value.
				.CreaEAggiungiCampo("Tipo", PerFieldType.ftInteger, 0, False, False, Global.TalleRio.eTipoScadenzaRata.eTSR_Normale)

				' Serve per reintrodurre la quota persona corretta
				.CreaEAggiungiCampo("Id_Quota_Persona", PerFieldType.ftInteger, 0, False, False, 0)
			End With
		End Sub

		Public Property Tipo() As TalleRio.eTipoScadenzaRata
			Get
				Return CType(Me.getCampo("Tipo").AsInteger, TalleRio.eTipoScadenzaRata)
			End Get
			Set(ByVal Value As TalleRio.eTipoScadenzaRata)
				Me.getCampo("Tipo").AsInteger = Value
			End Set
		End Property

		Public Property Data() As Date
			Get
				Return Me.getCampo("Data").AsDateTime
			End Get
			Set(ByVal Value As Date)
				Me.getCampo("Data").AsDateTime = Value
			End Set
		End Property

		Public Property Numero() As Integer
			Get
				Return Me.getCampo("Numero").AsInteger
			End Get
			Set(ByVal Value As Integer)
				Me.getCampo("Numero").AsInteger = Value
			End Set
		End Property

		Public Property Codice() As String
			Get
				Return Me.getCampo("Codice").AsString
			End Get
			Set(ByVal Value As String)
				Me.getCampo("Codice").AsString = Value
			End Set
		End Property

		Public Property Causale() As String
			Get
				Return Me.getCampo("Causale").AsString
			End Get
			Set(ByVal Value As String)
				Me.getCampo("Causale").AsString = Value
			End Set
		End Property

		Public Property Importo() As Decimal
			Get
				Return Me.getCampo("Importo").AsCurrency
			End Get
			Set(ByVal Value As Decimal)
				Me.getCampo("Importo").AsCurrency = Value
			End Set
		End Property

		''' <summary>
		''' CalcolaRate compares this value with the quota being recalculated to find that quota's
		''' block of old rate.
		''' </summary>
		Public Property IdQuotaPersona() As Integer
			Get
				Return Me.getCampo("Id_Quota_Persona").AsInteger
			End Get
			Set(ByVal Value As Integer)
				Me.getCampo("Id_Quota_Persona").AsInteger = Value
			End Set
		End Property

	End Class

End Class
