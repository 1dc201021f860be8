' Builds the data rows behind the personal budget statement report, one anagrafica row per
' statement card plus item rows for ripartizioni, rates and payments, each linked back to its card
' through Id2. CR_InizializzaSchedaPersonalePreventivo drives the process. It reads the print
' options, has the esercizio compute the preventivo split, loads the matching payments and rates,
' and then walks the anagrafiche, turning each matched record into a row through the
' CR_SR_Inizializza helpers. Matched rates, payments and quote persone are removed from their
' working collections as they are consumed, so each one lands on only one card. When internal
' units are grouped, the two Raggruppa helpers first merge rates and payment details by person,
' and then swap the caller's collection for the merged one.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Xml.Serialization
Imports ADODB

Partial Public Module FunzioniEStampeBralaTix

#Region "Nuova struttura"

#Region "Spesa Personale"

    ''' <summary>
    ''' Turns one ripartizione into a report row. PosizioneC1 and PosizioneC2 are sort keys,
    ''' Importo1 is the reference total for the evidenced level (capitolo, sottocapitolo or single
    ''' movement), and Importo2, set in every branch, is the share charged to this person.
    ''' </summary>
    Public Function CR_SR_InizializzaRipartizione( _
    pTipoRiferimenti As eTipoRiferimentoRipartizione, _
    ByVal oCRAnagrafica As CCR_Anagrafica, ByVal pRipartizione As CRipartizione, ByVal pTipoEvidenziazione As eEvidenziaRipartizione, _
    Optional ByVal pIncludiDateSePossibile As Boolean = False, Optional ByVal pEscludiIVA As Boolean = False, _
    Optional ByVal pDataI As Date = Nothing, Optional ByVal pDataF As Date = Nothing) As CCR_Item1
        Dim oCRItem As New CCR_Item1
        Dim oImporto As Double
        Dim oFattura As CFattura
        Dim oDataI As Date, oDataF As Date
        oCRItem.Id2 = oCRAnagrafica.Id1
        ' The position is padded to six digits so that text sorting follows numeric order. For
        ' example, position 7 of capitolo "Pulizie" gives "000007-Pulizie", which sorts before
        ' "000012-…".
        oCRItem.PosizioneC1 = Format(pRipartizione.LinkCapitolo.getCampo("Posizione").AsInteger, "000000") & "-" & pRipartizione.LinkCapitolo.Nome
        oCRItem.PosizioneC2 = Format(pRipartizione.LinkSottocapitolo.getCampo("Posizione").AsInteger, "000000") & " - " & pRipartizione.LinkSottocapitolo.Descrizione
        oCRItem.Double1 = pRipartizione.Millesimi
        ' Intero1 carries the decimal digits of the capitolo's millesimal table and Booleano1
        ' whether millesimi are hidden, so the report can format the Double1 value.
        oCRItem.Intero1 = pRipartizione.LinkCapitolo.LinkTabellaMillesimale.CifreDecimali
        oCRItem.Booleano1 = pRipartizione.LinkCapitolo.NascondiMillesimi
        If pTipoEvidenziazione = eEvidenziaRipartizione.eER_Capitolo Then
            ' At capitolo level, the preventivo total comes back through CalcolaImporto's output
            ' argument and the rendiconto total from TotaleConsuntivo. Any other reference type
            ' leaves Importo1 at zero.
            If pTipoRiferimenti = eTipoRiferimentoRipartizione.eTRR_Preventivo Then
                pRipartizione.LinkCapitolo.CalcolaImporto(oImporto)
                oCRItem.Importo1 = oImporto
            ElseIf pTipoRiferimenti = eTipoRiferimentoRipartizione.eTRR_Rendiconto Then
                oCRItem.Importo1 = pRipartizione.LinkCapitolo.TotaleConsuntivo(False, pEscludiIVA)
            End If
            oCRItem.Testo1 = ""
            oCRItem.Testo2 = ""
            oCRItem.Testo3 = pRipartizione.LinkCapitolo.Nome
            ' The occupancy period is appended only when it was requested, a quota persona is set,
            ' and its dates differ from the capitolo's. Data_GiorniSovrapposti writes the overlap
            ' into oDataI/oDataF, which becomes Italian text such as "dal … al …".
            If pIncludiDateSePossibile AndAlso AssignedAndSet(pRipartizione.LinkQuotaPersona) AndAlso _
            (pRipartizione.LinkCapitolo.DataInizio <> pRipartizione.LinkQuotaPersona.DataInizio Or pRipartizione.LinkCapitolo.DataFine <> pRipartizione.LinkQuotaPersona.DataFine) Then
                'Tenuto conto dell'occupazione
                Data_GiorniSovrapposti(pRipartizione.LinkCapitolo.DataInizio, pRipartizione.LinkCapitolo.DataFine, pRipartizione.LinkQuotaPersona.DataInizio, pRipartizione.LinkQuotaPersona.DataFine, oDataI, oDataF)
                oCRItem.Testo3 = oCRItem.Testo3 & " " & Data_TestoPeriodo(oDataI, oDataF, "dal ", " al ", "", eTipoFormatoData.eTFD_Italiano)
            End If

        ElseIf pTipoEvidenziazione = eEvidenziaRipartizione.eER_Sottocapitolo Then
            If pTipoRiferimenti = eTipoRiferimentoRipartizione.eTRR_Preventivo Then
                ' At sottocapitolo level the rendiconto total is limited to pDataI..pDataF. When
                ' these are not passed, they keep the Date default.
                oCRItem.Importo1 = pRipartizione.LinkSottocapitolo.ImportoPreventivo
            ElseIf pTipoRiferimenti = eTipoRiferimentoRipartizione.eTRR_Rendiconto Then
                oCRItem.Importo1 = pRipartizione.LinkSottocapitolo.TotaleImportoConsuntivo(pDataI, pDataF, False, pEscludiIVA)
            End If
            ' Testo1 holds the parent capitolo name here so the report can group sottocapitoli
            ' under it, while the capitolo branch leaves it empty.
            oCRItem.Testo1 = pRipartizione.LinkCapitolo.Nome
            oCRItem.Testo2 = ""
            oCRItem.Testo3 = pRipartizione.LinkSottocapitolo.Descrizione

            'Tenuto conto dell'occupazione
            If pRipartizione.LinkSottocapitolo.DataInizio <> pRipartizione.LinkQuotaPersona.DataInizio Or pRipartizione.LinkSottocapitolo.DataFine <> pRipartizione.LinkQuotaPersona.DataFine Then
                ' The period suffix is built the same way as for the capitolo, but from the
                ' sottocapitolo's own dates.
                If pIncludiDateSePossibile AndAlso AssignedAndSet(pRipartizione.LinkQuotaPersona) Then
                    Data_GiorniSovrapposti(pRipartizione.LinkSottocapitolo.DataInizio, pRipartizione.LinkSottocapitolo.DataFine, pRipartizione.LinkQuotaPersona.DataInizio, pRipartizione.LinkQuotaPersona.DataFine, oDataI, oDataF)
                    oCRItem.Testo3 = oCRItem.Testo3 & " " & Data_TestoPeriodo(oDataI, oDataF, "dal ", " al ", "", eTipoFormatoData.eTFD_Italiano)
                End If
            End If
        Else
            ' Single-movement rows exist only for rendiconto. The amount comes from the accounting
            ' detail, and VAT is removed only when the registration has an invoice.
            If pTipoRiferimenti = eTipoRiferimentoRipartizione.eTRR_Rendiconto Then
                oImporto = pRipartizione.LinkRegistrazioneContabileDettaglio.Importo
                If pEscludiIVA Then
                    oFattura = pRipartizione.LinkRegistrazioneContabileDettaglio.LinkRegistrazioneContabile.GetFattura(False)
                    If AssignedAndSet(oFattura) Then
                        ' The VAT share is removed by dividing the recorded amount by one plus the rate.
                        ' For example, 122 at 22 gives 122 / 1.22 = 100.
                        oImporto = oImporto / (1 + oFattura.PercentualeIVA / 100)
                    End If
                End If
                oCRItem.Importo1 = oImporto
                oCRItem.Testo1 = pRipartizione.LinkCapitolo.Nome
                oCRItem.Testo2 = pRipartizione.LinkSottocapitolo.Descrizione
                oCRItem.Testo3 = pRipartizione.Descrizione
                ' Intero2 carries the accounting registration number, so the report can show which
                ' movement produced the row.
                oCRItem.Intero2 = pRipartizione.LinkRegistrazioneContabileDettaglio.LinkRegistrazioneContabile.Numero
            Else
                ' Any other reference type at this level breaks into the debugger while debugging.
                ' Otherwise the row is returned with Importo1 at zero and empty texts.
                If MainController.IsDebugging Then Stop
            End If
        End If
        oCRItem.Importo2 = pRipartizione.Importo
        Return oCRItem
    End Function

    ''' <summary>
    ''' Builds a summary row for a rate group outside the preventivo. The fixed "xxx_" key follows
    ''' the zero-padded capitolo keys in text order, and PosizioneC2 appends the group Id so that
    ''' groups with equal descriptions stay distinct. Importo2 sums the rates. For example, rates of
    ''' 100 and 50 with saldi of 40 and 50 give 90 when pUsaSaldoRata is set and 150 otherwise.
    ''' </summary>
    Public Function CR_SR_InizializzaRipartizione_RateExtra( _
    ByRef oCRAnagrafica As CCR_Anagrafica, ByRef pGruppoRate As CGruppoRate, ByRef pRate As CPerCollection, _
   pUsaSaldoRata As Boolean, Optional ByRef pQuotaPersona As CQuotaPersona = Nothing) As CCR_Item1
        Dim oCRItem As New CCR_Item1
        Dim oImporto As Decimal
        Dim oRata As CRata
        oCRItem.Id2 = oCRAnagrafica.Id1
        oCRItem.PosizioneC1 = "xxx_Rate Extra-Preventivo"
        oCRItem.PosizioneC2 = pGruppoRate.Descrizione & "_" & pGruppoRate.Id
        oCRItem.Double1 = 0
        oCRItem.Intero1 = 0
        oCRItem.Importo1 = 0
        oCRItem.Testo1 = "Spese extra"
        oCRItem.Testo2 = ""
        oCRItem.Testo3 = "Extra - " & pGruppoRate.Descrizione
        oCRItem.Intero2 = 0
        ' Booleano1 True matches the hide-millesimi flag used by ripartizione rows, since extra
        ' rates have no millesimi.
        oCRItem.Booleano1 = True
        oImporto = 0
        For Each oRata In pRate
            If pUsaSaldoRata Then
                oImporto += oRata.SaldoRata
            Else
                oImporto += oRata.Importo
            End If
        Next
        oCRItem.Importo2 = oImporto
        Return oCRItem
    End Function

    ''' <summary>
    ''' Builds one rate row. Importo1 is the nominal amount and Importo2 is whatever the caller
    ''' passes, which is the saldo or the amount depending on the p_SaldoRate option. Testo2 reaches
    ''' the rate group description through the quota persona and anagrafica links.
    ''' </summary>
    Public Function CR_SR_InizializzaRataConSaldo(ByVal oCRAnagrafica As CCR_Anagrafica, ByVal pRata As CRata, Optional pSaldoRata As Double = 0) As CCR_Item1
        Dim oItem As New CCR_Item1
        oItem.Id2 = oCRAnagrafica.Id1
        oItem.Testo1 = pRata.Causale
        oItem.Testo2 = pRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate.Descrizione
        oItem.Data1 = pRata.Data
        oItem.Importo1 = pRata.Importo
        oItem.Importo2 = pSaldoRata
        Return oItem
    End Function

    ''' <summary>
    ''' Builds a personal-expense row. The description comes back through
    ''' CalcolaDescrizioneSpesaConDettaglio's output argument, and the date is that of the parent
    ''' registration.
    ''' </summary>
    Private Function CR_SR_InizializzaSpesaPersonale(ByVal oCRAnagrafica As CCR_Anagrafica, ByVal pDettaglioSpesaPersonale As CRegistrazioneContabile_Dettaglio) As CCR_Item1
        Dim oDescrizione As String = ""
        Dim oItem As New CCR_Item1
        oItem.Id2 = oCRAnagrafica.Id1
        pDettaglioSpesaPersonale.CalcolaDescrizioneSpesaConDettaglio(oDescrizione)
        oItem.Testo1 = oDescrizione
        oItem.Data1 = pDettaglioSpesaPersonale.LinkRegistrazioneContabile.Data
        oItem.Importo1 = pDettaglioSpesaPersonale.Importo
        Return oItem
    End Function

    ''' <summary>
    ''' Builds a payment row like the personal-expense one. PosizioneC4 prefixes the description
    ''' with the date in year-month-day form, so text sorting lists payments chronologically.
    ''' </summary>
    Public Function CR_SR_InizializzaVersamento(ByVal oCRAnagrafica As CCR_Anagrafica, ByVal pDettaglioVersamento As CRegistrazioneContabile_Dettaglio) As CCR_Item1
        Dim oCRItem As New CCR_Item1
        Dim oDescrizione As String = ""
        oCRItem.Id2 = oCRAnagrafica.Id1
        pDettaglioVersamento.CalcolaDescrizioneSpesaConDettaglio(oDescrizione)
        oCRItem.Testo1 = oDescrizione
        oCRItem.Data1 = pDettaglioVersamento.LinkRegistrazioneContabile.Data
        oCRItem.Importo1 = pDettaglioVersamento.Importo
        oCRItem.PosizioneC4 = FormattaData(oCRItem.Data1, eTipoFormatoData.eTFD_AnnoMeseGiorno) & "-" & oCRItem.Testo1
        Return oCRItem
    End Function

    ''' <summary>
    ''' Fills the four output lists with statement cards and their rows for the given quote persone.
    ''' It works either with one card per anagrafica (RaggruppaInterni) or with one card per quota
    ''' persona. The preventivo split is computed first, and the rates and payments are loaded once
    ''' and consumed card by card.
    ''' </summary>
    Public Sub CR_InizializzaSchedaPersonalePreventivo(ByVal pOpzioniStampa As COpzioniStampa, _
                                                                         ByRef pReport As ReportDocument, _
                                                                         ByRef pEsercizio As CEsercizio, _
                                                                         ByRef pAmministratore As CAmministratore, _
                                                                         ByRef pAnagrafiche As CPerCollection, _
                                                                         ByRef pQuotePersone As CPerCollection, _
                                                                         ByRef pCR_AnagraficheRestituite As List(Of CCR_Anagrafica), _
                                                                         ByRef pCR_RipartizioniRestituite As List(Of CCR_Item1), _
                                                                         ByRef pCR_RateRestituite As List(Of CCR_Item1), _
                                                                         ByRef pCR_VersamentiRestituiti As List(Of CCR_Item1))
        ' Each option is read as a string and converted with CType, so the stored value must be
        ' convertible to Boolean.
        Dim oRaggruppaInterni As Boolean = CType(pOpzioniStampa.TrovaParametroPerNomeProprietà("RaggruppaInterni", True, True, True).ValoreStringa, Boolean)
        Dim oMostraInterni As Boolean = CType(pOpzioniStampa.TrovaParametroPerNomeProprietà("MostraInterni", True, True, True).ValoreStringa, Boolean)
        Dim oMostraSottocapitoli As Boolean = CType(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_Sottocapitoli", True, False, True).ValoreStringa, Boolean)
        Dim oMostraRate As Boolean = CType(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_Rate", True, True, True).ValoreStringa, Boolean)
        Dim oMostraVersamenti As Boolean = CType(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_Versamenti", True, True, True).ValoreStringa, Boolean)
        Dim oSaldoRate As Boolean = CType(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_SaldoRate", True, False, True).ValoreStringa, Boolean)
        Dim oMostraPeriodiInTesto As Boolean = CType(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraPeriodiInTesto", True, False, True).ValoreStringa, Boolean)
        Dim oStampaSchedeVuote As Boolean = CType(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_StampaSchedeVuote", True, False, True).ValoreStringa, Boolean)
        Dim oCRAnagrafica As CCR_Anagrafica
        Dim oCRItem As CCR_Item1, oCRItemR As CCR_Item1, oCRItemV As CCR_Item1, oStrNumeroPosizione As String
        Dim oDettaglio As CRegistrazioneContabile_Dettaglio
        Dim oQ1 As CPerCollection
        Dim oPosizioni As CPerCollection
        Dim oQuotaPersona As CQuotaPersona
        Dim oTest As String
        Dim oInserito As Boolean, oSaldoRata As Double
        Dim oVersamenti As CPerCollection
        Dim oRate As CPerCollection
        Dim oRata As CRata
        Dim oListaQ As New List(Of Integer)
        Dim oImportoRata As Double
        Dim oTotaleRipartizioni As Double
        Dim oTotaleRate As Double
        Dim oTotaleVersamenti As Double
        ' The incasso registration type is looked up in the global catalog by its Valore. Indexing
        ' (0) requires at least one match.
        Dim oTipoIncasso As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Incasso, "", False)(0)
        Dim oStrListaQuote As String
        Dim oCollectionImportiRipartiti As CPerCollection

        ' Texts for the interni list longer than this are replaced by a count of positions.
        Dim LUNGHEZZA_MASSIMA_STRINGA_INTERNI As Integer = 255

        ' Grouping by anagrafica makes the split produce rows keyed by Id_Anagrafica, while
        ' grouping by quota keys them by Id_Quota. The loops below search with the matching field.
        Dim oTipoRaggruppamento As eTipoRaggruppamentoRipartizione = If(oRaggruppaInterni, eTipoRaggruppamentoRipartizione.eTRR_PerAnagrafica, eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona)

        Dim oTipoEvidenziazione As eEvidenziaRipartizione = If( _
                                                        oMostraSottocapitoli, _
                                                        eEvidenziaRipartizione.eER_Sottocapitolo, eEvidenziaRipartizione.eER_Capitolo _
                                                        )
        'Creo il ripartizione preventivo sulla base degli importi delle quote persone passate
        pEsercizio.CreaRipartoPreventivo(oTipoRaggruppamento, _
                                            oTipoEvidenziazione, Nothing, pEsercizio.DataFine, pQuotePersone, False, Nothing, 0, False)
        ' ImportiRipartiti holds the rows produced by CreaRipartoPreventivo. Each card filters
        ' them by anagrafica or by quota.
        oCollectionImportiRipartiti = pEsercizio.RipartizionePreventivo.ImportiRipartiti

        ' The Ids are joined as, for example, "3, 7, 12" and placed inside the IN (…) filters
        ' below.
        oStrListaQuote = pQuotePersone.ListaValoriSeparati("Id", False, "", "", False, ", ")

        'Versamenti e Rate
        oQ1 = New CPerCollection(True, Nothing, MainDB)
        ' oQ1 is an empty typed collection that is reused for each anagrafica to hold that
        ' person's quote persone.
        oQ1.CaricaElementi(GetType(CQuotaPersona), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        If oMostraVersamenti Then
            oVersamenti = New CPerCollection(True, Nothing, MainDB)
            oVersamenti.CaricaElementi(GetType(CRegistrazioneContabile_Dettaglio), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            ' Payments are details whose quota is in the list, joined to their registration, whose
            ' type must be incasso.
            oVersamenti.ListaCondizioni.AggiungiFiltro("", "Id_Quota_Persona", " IN ", "(" & oStrListaQuote & ")", "", True, " AND ", "ListaIdQuote", "", Nothing, Nothing)
            oVersamenti.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Id", " = ", "RegistrazioniContabiliDettagli.Id_Registrazione_Contabile", "", True, " AND ", "", "JoinRegistrazioneContabile", Nothing, Nothing)
            oVersamenti.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Id_Tipo", " = ", oTipoIncasso.Id, "", True, " AND ", "", "IdTipoIncasso", Nothing, Nothing)
            oVersamenti.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
            ' When grouping, details of the same registration and anagrafica are merged, giving
            ' one payment row per registration and person.
            If oRaggruppaInterni Then RegistrazioniContabili_RaggruppaDettagliPerPersona(oVersamenti)
        End If

        If oMostraRate Then
            oRate = New CPerCollection(True, Nothing, MainDB)
            oRate.CaricaElementi(GetType(CRata), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            ' The join chain runs from rate to group-quota, group-anagrafica and rate group. It
            ' keeps only the groups of this esercizio that are not marked Ignora_Nei_Solleciti.
            oRate.ListaCondizioni.AggiungiFiltro("GruppiRateQuotePersone", "Id", " = ", "Rate.Id_Gruppo_Rate_Quota_Persona", "", True, " AND ", "", "", Nothing, Nothing)
            oRate.ListaCondizioni.AggiungiFiltro("GruppiRateQuotePersone", "Id_Quota_Persona", " IN ", "(" & oStrListaQuote & ")", "", True, " AND ", "", "", Nothing, Nothing)
            oRate.ListaCondizioni.AggiungiFiltro("GruppiRateAnagrafica", "Id", " = ", "GruppiRateQuotePersone.Id_Gruppo_Rate_Anagrafica", "", True, " AND ", "", "", Nothing, Nothing)
            oRate.ListaCondizioni.AggiungiFiltro("GruppiRate", "Id", " = ", "GruppiRateAnagrafica.Id_Gruppo_Rate", "", True, " AND ", "", "", Nothing, Nothing)
            oRate.ListaCondizioni.AggiungiFiltro("GruppiRate", "Id_Esercizio", " = ", pEsercizio.Id, "", True, " AND ", "", "", Nothing, Nothing)
            oRate.ListaCondizioni.AggiungiFiltro("GruppiRate", "Ignora_Nei_Solleciti", " = ", "'N'", "", True, " AND ", "", "", Nothing, Nothing)
            oRate.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
            ' Rates of the same person with the same scadenza code are merged into one before
            ' being matched to cards.
            If oRaggruppaInterni Then RATE_RaggruppaPerPersona_CodiceScadenza(oRate)
        End If

        ' oPosizioni holds the passed quote persone. Entries are removed as they are assigned, so
        ' a quota persona is handled by the first matching anagrafica only.
        oPosizioni = New CPerCollection(True, Nothing, MainDB)
        oPosizioni.CaricaElementi(GetType(CQuotaPersona), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        oPosizioni.AggiungiSottoCollezione(pQuotePersone, True, False, False, True)

        'Per ogni Anagrafica
        For Each pAnagrafica As CAnagrafica In pAnagrafiche
            oQ1.Clear()
            oSaldoRata = 0

            ' The loop runs backwards so that RemoveAt does not shift entries not yet visited. As
            ' a result oQ1 receives the quote in reverse order.
            For I = oPosizioni.Count - 1 To 0 Step -1
                oQuotaPersona = oPosizioni(I)
                If oQuotaPersona.LinkAnagrafica.Id = pAnagrafica.Id Then
                    oQ1.AggiungiNuovo(oQuotaPersona, -1, Nothing, True, Nothing, True)
                    oPosizioni.RemoveAt(I)
                    If oRaggruppaInterni Then
                        ' In grouped mode the opening balances of all the person's quote add up
                        ' into the card's opening balance.
                        oSaldoRata = oSaldoRata + oQuotaPersona.SaldoIniziale
                    End If
                End If
            Next

            'Posso dividere per interni o includo mano a mano le posizioni
            If oQ1.Count > 0 Then

                ' Grouped mode gives one card for all the person's positions. The card counts as
                ' filled if the opening balance is non-zero or any non-zero ripartizione, rate or
                ' payment is attached.
                If oRaggruppaInterni Then

                    'Creo la scheda principale dell'anagrafica per tutte le posizioni
                    oInserito = oSaldoRata <> 0

                    oStrNumeroPosizione = ""

                    If oMostraInterni Then
                        oStrNumeroPosizione = pAnagrafica.GetStringaInterniDaQuotePersona(oQ1, oMostraPeriodiInTesto, True)
                        ' For example, a long list of units over 255 characters for 4 quote
                        ' becomes "Relativo a 4 posizioni contabili".
                        If oStrNumeroPosizione.Length > LUNGHEZZA_MASSIMA_STRINGA_INTERNI Then
                            oStrNumeroPosizione = "Relativo a " & oQ1.Count & " posizioni contabili"
                        End If
                    End If

                    ' The card uses the anagrafica Id as its Id and no unit, since it covers
                    ' several positions.
                    oCRAnagrafica = CR_CreaDettaglioAnagraficaV2(pAnagrafica.Id, pAnagrafica, pEsercizio.LinkCondominio, oStrNumeroPosizione, pAmministratore, Nothing)

                    oCRAnagrafica.Testo1 = pAnagrafica.RagioneSociale
                    oTotaleRipartizioni = 0
                    oTotaleRate = 0
                    oTotaleVersamenti = 0

                    ' Every ripartizione row of the person is added, including zero ones, but only
                    ' non-zero ones mark the card as filled.
                    For Each oRipartizione As CRipartizione In oCollectionImportiRipartiti.TrovaDalValoreDelCampo("Id_Anagrafica", pAnagrafica.Id, "", False)
                        If oRipartizione.Importo <> 0 Then
                            oInserito = True
                        End If
                        oCRItem = CR_SR_InizializzaRipartizione(eTipoRiferimentoRipartizione.eTRR_Preventivo, oCRAnagrafica, oRipartizione, oTipoEvidenziazione)
                        oTotaleRipartizioni += oRipartizione.Importo

                        pCR_RipartizioniRestituite.Add(oCRItem)
                    Next

                    'Ora mi inserisco le rate del periodo
                    If oMostraRate Then
                        ' Backward scan with removal. Rates already placed are dropped so later
                        ' anagrafiche scan fewer items. Zero-amount rates are skipped, and the
                        ' total adds Importo even when the row shows the saldo.
                        For iRate1 = oRate.Count - 1 To 0 Step -1
                            oRata = oRate(iRate1)
                            If oRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkAnagrafica.Id = pAnagrafica.Id AndAlso oRata.Importo <> 0 Then
                                If oSaldoRate Then
                                    oImportoRata = oRata.SaldoRata
                                Else
                                    oImportoRata = oRata.Importo
                                End If

                                oCRItemR = CR_SR_InizializzaRataConSaldo(oCRAnagrafica, oRata, oImportoRata)
                                oTotaleRate += oRata.Importo
                                pCR_RateRestituite.Add(oCRItemR)
                                If oRata.Importo <> 0 Then
                                    oInserito = True
                                End If
                                oRate.RemoveAt(iRate1)
                            End If
                        Next
                    End If

                    'Ora mi inserisco i versamenti del periodo
                    If oMostraVersamenti Then
                        ' Payments are matched through their quota's anagrafica, and zero payments
                        ' are skipped.
                        For iVersamenti = oVersamenti.Count - 1 To 0 Step -1
                            oDettaglio = oVersamenti(iVersamenti)
                            If oDettaglio.LinkQuota.LinkAnagrafica.Id = pAnagrafica.Id AndAlso oDettaglio.Importo <> 0 Then
                                oCRItemV = CR_SR_InizializzaVersamento(oCRAnagrafica, oDettaglio)
                                oTotaleVersamenti += oDettaglio.Importo
                                pCR_VersamentiRestituiti.Add(oCRItemV)
                                oInserito = True
                                oVersamenti.RemoveAt(iVersamenti)
                            End If
                        Next
                    End If

                    ' Card totals are the opening balance, the split total, and the rate and
                    ' payment totals, with the last two forced to zero when those sections are
                    ' hidden.
                    oCRAnagrafica.Importo1 = oSaldoRata
                    oCRAnagrafica.Importo2 = oTotaleRipartizioni
                    oCRAnagrafica.Importo3 = IIf(oMostraRate, oTotaleRate, 0)
                    oCRAnagrafica.Importo4 = IIf(oMostraVersamenti, oTotaleVersamenti, 0)
                    ' Cards with no content are left out unless printing empty statements is
                    ' enabled.
                    If oInserito Or oStampaSchedeVuote Then pCR_AnagraficheRestituite.Add(oCRAnagrafica)

                Else
                    ' Per-quota mode gives one card per quota persona, each with its own opening
                    ' balance.
                    For Each pQuotaPersona As CQuotaPersona In oQ1
                        oInserito = pQuotaPersona.SaldoIniziale <> 0
                        oListaQ.Clear()
                        oListaQ.Add(pQuotaPersona.Id)

                        oStrNumeroPosizione = ""
                        If oMostraInterni Then
                            ' The unit text is edificio/scala/interno, optionally followed by the
                            ' period in parentheses.
                            pQuotaPersona.CalcolaEdificioScalaInterno(oStrNumeroPosizione)
                            If oMostraPeriodiInTesto Then
                                oTest = pQuotaPersona.GetTestoPeriodo(True)
                                If oTest <> "" Then oTest = "(" & oTest & ")"
                                oStrNumeroPosizione = Txt_ConcatenaStringa(oStrNumeroPosizione, oTest, " ", False)
                            End If
                        End If
                        ' Commas are turned into spaces in the unit text.
                        oStrNumeroPosizione = oStrNumeroPosizione.Replace(",", " ")
                        ' The card is keyed by the quota Id and linked to its unit.
                        oCRAnagrafica = CR_CreaDettaglioAnagraficaV2(pQuotaPersona.Id, pAnagrafica, pEsercizio.LinkCondominio, oStrNumeroPosizione, pAmministratore, pQuotaPersona.LinkUI)
                        ' oTest is reused here as the output for the unit codes, so Testo1 reads
                        ' like "RagioneSociale-code".
                        pQuotaPersona.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(oTest)
                        oCRAnagrafica.Testo1 = pAnagrafica.RagioneSociale & "-" & oTest
                        ' Prefixing name and anagrafica Id keeps all cards of one person together
                        ' when sorted, in their original order.
                        oCRAnagrafica.PosizioneC1 = pAnagrafica.RagioneSociale & pAnagrafica.Id & oCRAnagrafica.PosizioneC1

                        oTotaleRipartizioni = 0
                        oTotaleRate = 0
                        oTotaleVersamenti = 0
                        ' Ripartizioni are matched by Id_Quota, since the split was grouped per
                        ' quota persona.
                        For Each oRipartizione As CRipartizione In oCollectionImportiRipartiti.TrovaDalValoreDelCampo("Id_Quota", pQuotaPersona.Id, "", False)
                            If oRipartizione.Importo <> 0 Then
                                oInserito = True
                            End If
                            oCRItem = CR_SR_InizializzaRipartizione(eTipoRiferimentoRipartizione.eTRR_Preventivo, oCRAnagrafica, oRipartizione, oTipoEvidenziazione)
                            oTotaleRipartizioni += oRipartizione.Importo
                            pCR_RipartizioniRestituite.Add(oCRItem)
                        Next

                        'Ora mi inserisco le rate del periodo
                        If oMostraRate Then
                            For iRate2 = oRate.Count - 1 To 0 Step -1
                                oRata = oRate(iRate2)
                                ' Rates are matched by quota persona. Here the card is marked
                                ' filled by the amount actually shown, not by Importo.
                                If oRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id = pQuotaPersona.Id AndAlso oRata.Importo <> 0 Then
                                    If oSaldoRate Then
                                        oImportoRata = oRata.SaldoRata
                                    Else
                                        oImportoRata = oRata.Importo
                                    End If
                                    oCRItemR = CR_SR_InizializzaRataConSaldo(oCRAnagrafica, oRata, oImportoRata)
                                    oTotaleRate += oRata.Importo
                                    If oImportoRata <> 0 Then oInserito = True
                                    pCR_RateRestituite.Add(oCRItemR)
                                    oRate.RemoveAt(iRate2)
                                End If
                            Next
                        End If

                        'Ora mi inserisco i versamenti del periodo
                        If oMostraVersamenti Then
                            For iVersamenti = oVersamenti.Count - 1 To 0 Step -1
                                oDettaglio = oVersamenti(iVersamenti)

                                ' Payments are matched by their own quota rather than by
                                ' anagrafica.
                                If oDettaglio.LinkQuota.Id = pQuotaPersona.Id AndAlso oDettaglio.Importo <> 0 Then
                                    oCRItemV = CR_SR_InizializzaVersamento(oCRAnagrafica, oDettaglio)
                                    oTotaleVersamenti += oDettaglio.Importo
                                    pCR_VersamentiRestituiti.Add(oCRItemV)
                                    oInserito = True
                                    oVersamenti.RemoveAt(iVersamenti)
                                End If
                            Next
                        End If


                        ' In this mode the opening balance is the single quota's own
                        ' SaldoIniziale.
                        oCRAnagrafica.Importo1 = pQuotaPersona.SaldoIniziale
                        oCRAnagrafica.Importo2 = oTotaleRipartizioni
                        oCRAnagrafica.Importo3 = IIf(oMostraRate, oTotaleRate, 0)
                        oCRAnagrafica.Importo4 = IIf(oMostraVersamenti, oTotaleVersamenti, 0)

                        If oInserito Or oStampaSchedeVuote Then pCR_AnagraficheRestituite.Add(oCRAnagrafica)
                    Next

                End If

            End If
        Next


    End Sub

    ''' <summary>
    ''' Merges rates that share a scadenza Codice and a group-anagrafica Id. Each surviving rate is
    ''' cloned into a new collection, and later matches fold their SaldoRata and Importo into the
    ''' clone, which is marked Raggruppata. Other fields come from the first rate. For example,
    ''' rates of 100 and 50 with the same code, plus 30 with another code, become 150 and 30.
    ''' </summary>
    Public Sub RATE_RaggruppaPerPersona_CodiceScadenza(ByRef pRate As CPerCollection)
        Dim cc As New CPerCollection(False, Nothing, MainDB)
        cc.CaricaElementi(GetType(CRata), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        Dim oNum As Integer, oNum2 As Integer, oUltimo As Integer
        oUltimo = pRate.Count - 1
        oNum = 0
        ' oUltimo shrinks as matches are removed from pRate. The inner index advances only on a
        ' mismatch, because RemoveAt moves the next rate into the same slot.
        While oNum <= oUltimo
            Dim oNuovaRata As New CRata
            pRate(oNum).Clona(False, oNuovaRata, "", True, False, False, Nothing)
            cc.AggiungiNuovo(oNuovaRata, -1, Nothing, True, Nothing, True)
            oNum2 = oNum + 1
            While oNum2 <= oUltimo
                Dim aRata As CRata = pRate(oNum2)
                If oNuovaRata.LinkGruppoRate_Scadenza.Codice = aRata.LinkGruppoRate_Scadenza.Codice AndAlso oNuovaRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.Id = aRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.Id Then
                    oNuovaRata.SaldoRata += aRata.SaldoRata
                    oNuovaRata.Importo += aRata.Importo
                    oNuovaRata.Raggruppata = True

                    pRate.RemoveAt(oNum2)
                    oUltimo -= 1
                Else
                    oNum2 += 1
                End If
            End While
            oNum += 1
        End While

        ' The caller's variable now refers to the merged collection. The original collection was
        ' left holding only the unmerged first occurrences.
        pRate = cc

    End Sub

    ''' <summary>
    ''' Merges payment details that belong to the same registration and to the same anagrafica
    ''' through their quota, adding their Importo into a clone of the first one. For example, two
    ''' details of 60 and 40 on one registration for one person become one of 100.
    ''' </summary>
    Public Sub RegistrazioniContabili_RaggruppaDettagliPerPersona(ByRef pDettagli As CPerCollection)
        Dim cc As New CPerCollection(False, Nothing, MainDB)
        cc.CaricaElementi(GetType(CRegistrazioneContabile_Dettaglio), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        Dim oNum As Integer, oNum2 As Integer, oUltimo As Integer
        oUltimo = pDettagli.Count - 1
        oNum = 0
        While oNum <= oUltimo
            Dim oDettNew As New CRegistrazioneContabile_Dettaglio
            pDettagli(oNum).Clona(False, oDettNew, "", True, False, False, Nothing)
            cc.AggiungiNuovo(oDettNew, -1, Nothing, True, Nothing, True)
            oNum2 = oNum + 1
            ' The same index-and-limit handling as for rates: matched details are removed in place
            ' and oUltimo decreases, so only mismatches advance oNum2.
            While oNum2 <= oUltimo
                Dim dettaglio As CRegistrazioneContabile_Dettaglio = pDettagli(oNum2)
                If oDettNew.LinkRegistrazioneContabile.Id = dettaglio.LinkRegistrazioneContabile.Id AndAlso oDettNew.LinkQuota.LinkAnagrafica.Id = dettaglio.LinkQuota.LinkAnagrafica.Id Then
                    oDettNew.Importo += dettaglio.Importo

                    pDettagli.RemoveAt(oNum2)
                    oUltimo -= 1
                Else
                    oNum2 += 1
                End If
            End While
            oNum += 1
        End While

        ' The caller's collection is replaced by the merged clones.
        pDettagli = cc

    End Sub

#End Region

#End Region

End Module
