' Builds barcode records for payment slips from instalments, and fills the row lists for a
' personal statement report. BARCODE_GeneraCollBarcodeDaRate walks each person, splits that
' person's instalments by merged due date and creates barcodes with detail lines; it then drops
' slips whose total is zero or negative. CR_InizializzaSchedaPersonaleRendiconto reads the print
' options and loads the expense distribution, payments and personal expenses for the period once.
' It then hands the rows out to one sheet per person or per share, removing matched rows as it
' goes. Both flows build each sheet header through CR_CreaDettaglioAnagraficaV2.
Partial Public Module FunzioniEStampeBralaTix

    ' -----------------------------------------------------
    ' Funzione: BARCODE_GeneraCollBarcodeDaRate
    '   Genera i barcode dei bollettini a partire dalle rate
    '
    ' Parametri:
    '   pOrigine (CCatalogo) = Catalogo origine
    '   pCondominio (CCondominio) = Condominio
    '   pContoCorrente (CContoCorrente) = Conto corrente
    '   pQuotePersona (CPerCollection) = Collezione quote persona filtrata
    '   pScadenze (CPerCollection) = Collezione scadenze
    '
    ' Ritorno:
    '   (CPerCollection) = collezione dei barcode generati
    ' -----------------------------------------------------
    Public Function BARCODE_GeneraCollBarcodeDaRate(ByRef pOrigine As CCatalogo, _
                                                    ByRef pCondominio As CCondominio, _
                                                    pContoCorrente As CContoCorrente, _
                                                    pRaggruppaInterni As Boolean, _
                                                    ByRef pQuotePersona As CPerCollection, _
                                                    pScadenze As CPerCollection, _
                                                    ByRef pStringaTemporaleInizialeBarcodeRata As String, _
                                                    Optional pScartaPersoneNoBollettinoTelematico As Boolean = True, _
                                                    Optional pUsaSaldoRata As Boolean = False, _
                                                    Optional pAccorpaScadenze As Boolean = False, _
                                                    Optional pTutteInQuestaData As Date = Nothing, _
                                                    Optional pIncludiDettagliUI As Boolean = False, _
                                                    Optional pScartaBollettiniNulli As Boolean = True, _
                                                    Optional pScartaBollettiniNegativi As Boolean = True, _
                                                    Optional pSeparatoreDettagliInterno As String = "<UI>", _
                                                    Optional pSeparaSaldoPrecedente As Boolean = False, _
                                                    Optional pDicituraSaldoPrecedente As String = "", _
                                                    Optional pNoEsercizioInSaldoPrecedente As Boolean = False) As CPerCollection
        ' The people come from the condominium, filtered by the given person-share collection;
        ' this list drives the outer loop and sets the size of the progress bar.
        Dim lCollAnagrafiche As CPerCollection = pCondominio.GetAnagraficheFiltrate(True, pQuotePersona)
        Dim lColl As CPerCollection
        Dim lAnagrafica As CAnagrafica
        Dim lCollRate As CPerCollection
        Dim lRata As CRata
        ' lIndice is one running counter across all people and due dates, so each barcode string
        ' made in one call gets its own sequence number after the caller's prefix.
        Dim lIndice As Integer = 0
        Dim lIndice2 As Integer
        Dim lScadenza As CAccorpamentoScadenze
        Dim lAccorpamenti As CAccorpamentiScadenze
        Dim lCollRateScadenza As CPerCollection
        Dim lCausale As String
        Dim lUI As CUnitàImmobiliare
        Dim lBarCode As CBarCodeRata
        Dim lBarCodeDettaglio As CBarCodeRata_Dettaglio
        Dim lBarCodeDettaglioSaldoPrecedente As CBarCodeRata_Dettaglio
        Dim lStringaDettagli As String
        Dim lStringaBarcode As String
        Dim lImporto As Decimal
        Dim lProgresso As CProgressoOperazione = Nothing
        Dim lIdAnagrafica As Integer = 0
        Dim lInvertiCausaleNomeBollettino As Boolean

        ' Inizializzazione
        lColl = New CPerCollection(GetType(CBarCodeRata))
        ' The parameter is read once and passed both to the causal and to every detail
        ' description, so all slips of one run use the same order of causal and name.
        lInvertiCausaleNomeBollettino = FunzioniFrameWorkMS.GetParametroProgramma("Rate", "InvertiCausaleNomeNeiBollettini").ValoreBooleano

        ' Inizializzazione progresso
        If lCollAnagrafiche.Count >= 10 Then
            lProgresso = New CProgressoOperazione
            lProgresso.Inizializza(True, 0, lCollAnagrafiche.Count, 3)
        End If

        ' Analisi
        lAccorpamenti = New CAccorpamentiScadenze
        ' A date in pTutteInQuestaData takes precedence over pAccorpaScadenze, so the due dates
        ' are merged onto that date. The comparison with Nothing tests against the default Date
        ' value, so when no date is passed, merging follows the flag.
        If pTutteInQuestaData <> Nothing Then
            lAccorpamenti.InizializzaDaScadenze(pScadenze, pTutteInQuestaData)
        Else
            lAccorpamenti.InizializzaDaScadenze(pScadenze, pAccorpaScadenze)
        End If
        For Each lAnagrafica In lCollAnagrafiche

            ' Aggiorna progresso
            lIdAnagrafica += 1
            ' lIdAnagrafica counts from 1 and also counts people who are skipped just below, so
            ' the progress bar still reaches the total.
            If lProgresso IsNot Nothing Then lProgresso.Aggiorna(lIdAnagrafica, "Elaborazione dati", "Creazione bollettini")

            ' Se richiesto, scarta le persone prive di predisposizione al bollettino online
            If pScartaPersoneNoBollettinoTelematico AndAlso lAnagrafica.DisabilitaBollettiniTelematici Then
                Continue For

            Else
                ' per ogni rata ....
                lCollRate = lAnagrafica.GetRateFiltrate(True, pScadenze, pQuotePersona)
                For Each lScadenza In lAccorpamenti.Dettagli

                    ' Trova le rate di questa scadenza
                    lCollRateScadenza = lScadenza.GetRate(lCollRate, pScartaBollettiniNulli, pUsaSaldoRata)
                    ' Sorting on the computed date/unit key fixes the order of the detail lines;
                    ' the causal is built after the sort, so it sees the same order.
                    lCollRateScadenza.Sort(New CPerElementItemComparer("Calc_OrdinamentoDataUI", SortOrder.Ascending, eCPerElementCompareType.Testo, True))
                    lCausale = lScadenza.GetCausale(lCollRateScadenza, lInvertiCausaleNomeBollettino)

                    ' Se ci sono rate, le inserisce
                    If lCollRateScadenza.Count > 0 Then
                        ' With pRaggruppaInterni, all of the person's units share one barcode per
                        ' due date; otherwise the old path makes one barcode per unit for each due
                        ' date.
                        If pRaggruppaInterni Then

                            ' NUOVA MODALITA
                            ' Aggiunge il barcode
                            lBarCode = lColl.AggiungiNuovo(, , , True)
                            ' The counter is raised before the string is built, so the first
                            ' barcode of a call gets index 1.
                            lIndice += 1 : lStringaBarcode = BARCODE_GeneraStringaBarcode(pOrigine, pStringaTemporaleInizialeBarcodeRata, lIndice)
                            ' The header gets the person, condominium, account, generated string,
                            ' merged due date and causal; the amount passed here is 0, and the
                            ' total tested at the end is read through GetImporto.
                            lBarCode.Inizializza(lAnagrafica, pCondominio, 0, Today, Now, pOrigine, pContoCorrente, lStringaBarcode, lScadenza.Data, lCausale)

                            ' .... rate e dettagli
                            For Each lRata In lCollRateScadenza
                                lStringaDettagli = BARCODE_GetDescrizioneDaRata(lRata, lInvertiCausaleNomeBollettino)
                                lBarCodeDettaglio = lBarCode.Dettagli.AggiungiNuovo(, , , True)
                                ' Each detail keeps the instalment group, the person share, the
                                ' amount (balance or full, as set by pUsaSaldoRata), code, date,
                                ' description and the instalment itself.
                                lBarCodeDettaglio.Inizializza(lRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate, lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona, lRata.GetImporto(pUsaSaldoRata), lRata.Codice, lRata.Data, lStringaDettagli, lRata)
                                If pSeparaSaldoPrecedente Then
                                    ' When the previous balance must appear on its own line, an
                                    ' extra detail may be derived from this one; Nothing means
                                    ' none is needed. The last argument is inverted, so
                                    ' pNoEsercizioInSaldoPrecedente = True passes False.
                                    lBarCodeDettaglioSaldoPrecedente = BARCODE_CreaDettaglioSaldoPrecedente(lBarCodeDettaglio, lRata, pUsaSaldoRata, pDicituraSaldoPrecedente, Not pNoEsercizioInSaldoPrecedente)
                                    If lBarCodeDettaglioSaldoPrecedente IsNot Nothing Then lBarCode.Dettagli.AggiungiNuovo(lBarCodeDettaglioSaldoPrecedente, , , True)
                                End If
                            Next

                            ' Aggiunge gli interni
                            If pIncludiDettagliUI Then
                                ' Unit references are appended to the causal with the given
                                ' separator; the multi-unit form is requested only when the
                                ' barcode holds more than one detail.
                                lBarCode.Causale = Txt_ConcatenaStringa(lBarCode.Causale, lBarCode.GetRiferimentiUI(lBarCode.Dettagli.Count > 1), pSeparatoreDettagliInterno)
                            End If

                        Else

                            ' VECCHIA MODALITA
                            ' Raggruppa le rate per interno
                            For Each lUI In UI_GetDaRate(lCollRateScadenza, False)

                                ' Aggiunge il barcode
                                lBarCode = Nothing
                                For Each lRata In lCollRateScadenza
                                    ' An instalment belongs to this unit when its person share
                                    ' points to a unit with the same Id.
                                    If lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkUI.Id = lUI.Id Then
                                        If lBarCode Is Nothing Then
                                            lBarCode = lColl.AggiungiNuovo(, , , True)
                                            lIndice += 1 : lStringaBarcode = BARCODE_GeneraStringaBarcode(pOrigine, pStringaTemporaleInizialeBarcodeRata, lIndice)
                                            lBarCode.Inizializza(lAnagrafica, pCondominio, 0, Today, Now, pOrigine, pContoCorrente, lStringaBarcode, lScadenza.Data, lCausale)
                                        End If
                                        lStringaDettagli = BARCODE_GetDescrizioneDaRata(lRata, lInvertiCausaleNomeBollettino)
                                        lBarCodeDettaglio = lBarCode.Dettagli.AggiungiNuovo(, , , True)
                                        lBarCodeDettaglio.Inizializza(lRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate, lRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona, lRata.GetImporto(pUsaSaldoRata), lRata.Codice, lRata.Data, lStringaDettagli, lRata)
                                        If pSeparaSaldoPrecedente Then
                                            lBarCodeDettaglioSaldoPrecedente = BARCODE_CreaDettaglioSaldoPrecedente(lBarCodeDettaglio, lRata, pUsaSaldoRata, pDicituraSaldoPrecedente, Not pNoEsercizioInSaldoPrecedente)
                                            If lBarCodeDettaglioSaldoPrecedente IsNot Nothing Then lBarCode.Dettagli.AggiungiNuovo(lBarCodeDettaglioSaldoPrecedente, , , True)
                                        End If
                                    End If
                                Next

                                ' Aggiunge gli interni
                                If lBarCode IsNot Nothing Then
                                    If pIncludiDettagliUI Then
                                        ' Each barcode here covers one unit, so the single-unit
                                        ' form (False) is always requested.
                                        lBarCode.Causale = Txt_ConcatenaStringa(lBarCode.Causale, lBarCode.GetRiferimentiUI(False), pSeparatoreDettagliInterno)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Next

        ' Scarta i bollettini nulli e negativi
        For lIndice2 = lColl.Count - 1 To 0 Step -1
            lBarCode = lColl(lIndice2)
            lImporto = lBarCode.GetImporto(True, True)
            ' With both flags at their default True, a slip totalling 0 or -12.50 is dropped and
            ' one of 30.00 is kept; with pScartaBollettiniNegativi False, the -12.50 slip stays.
            If (pScartaBollettiniNulli AndAlso lImporto = 0) OrElse (pScartaBollettiniNegativi AndAlso lImporto < 0) Then lColl.RemoveAt(lIndice2)
        Next

        ' Termina is called only when a progress bar was created.
        If lProgresso IsNot Nothing Then lProgresso.Termina()
        Return lColl

    End Function

    '' ----------------------------------------------------------------------------
    '' ------ Metodi della collezione per interrogazioni o reports (cr = crystal)
    '' ----------------------------------------------------------------------------
    '' ----------------------------------------------------------------------------
    '' Funzione: CR_InizializzaSchedaPersonaleRendiconto
    '' ----------------------------------------------------------------------------
    Public Sub CR_InizializzaSchedaPersonaleRendiconto(pOpzioniStampa As COpzioniStampa, _
                                                       ByRef pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, _
                                                       ByRef pEsercizio As CEsercizio, _
                                                       ByVal pMillesimiAllaData As Date, _
                                                       ByVal pDataI As Date, _
                                                       ByVal pDataF As Date, _
                                                       ByVal pMostraSaldoPrecedente As Boolean, _
                                                       ByRef pAmministratore As CAmministratore, _
                                                       ByRef pAnagrafiche As CPerCollection, _
                                                       ByRef pQuotePersone As CPerCollection, _
                                                       ByRef pCR_AnagraficheRestituite As List(Of CCR_Anagrafica), _
                                                       ByRef pCR_RipartizioniRestituite As List(Of CCR_Item1), _
                                                       ByRef pCR_VersamentiRestituiti As List(Of CCR_Item1), _
                                                       ByRef pCR_SpesePersonaliRestituite As List(Of CCR_Item1))
        Dim lCRAnagrafica As CCR_Anagrafica
        Dim lCR_Ripartizione As CCR_Item1
        Dim lCR_Versamento As CCR_Item1
        Dim lCR_SpesaPersonale As CCR_Item1
        Dim lAnagrafica As CAnagrafica
        Dim lCollAnagraficheA As CPerCollection
        Dim lCollQuoteP As CPerCollection
        Dim lQuotaP As CQuotaPersona
        Dim lStringaInterno As String
        Dim lInd2 As Integer
        Dim lCollVersamenti As CPerCollection = Nothing
        Dim lCollSpesePers As CPerCollection = Nothing
        Dim lRC_D1 As CRegistrazioneContabile_Dettaglio
        Dim lRC_D2 As CRegistrazioneContabile_Dettaglio
        Dim lTotaleRipartizione As Double
        Dim lTotaleVersamento As Double
        Dim lTotaleSpesePers As Double
        Dim lSaldoPrecedente As Double
        Dim lMostra As Boolean
        Dim lCollRipartizione As CPerCollection = Nothing
        Dim lRip As CRipartizione
        Dim lSoloAnagrafiche As Boolean
        Dim lMostraInterni As Boolean
        Dim lMostraVersamenti As Boolean
        Dim lMostraSpesePers As Boolean
        Dim lMostraSpeseRipartite As Boolean
        Dim lNoIVA As Boolean
        Dim lNotaUI As Boolean
        Dim lNotaPeriodo As Boolean
        Dim lMostraSchedeVuote As Boolean
        Dim lPeriodoQuoteP As String = ""
        Dim lIdQACollQuoteP As New List(Of Integer)
        ' The catalogue entries for the incasso and consuntivo registration types are looked up
        ' once and the first match is taken; their Ids filter the two queries below.
        Dim lCatVersamento As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Incasso)(0)
        Dim lCatSpese As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Consuntivo)(0)
        ' In per-person mode, a unit list longer than this many characters is replaced by a count
        ' text.
        Dim lMaxLanghezzaInterno As Integer = 255
        Dim lTipoRaggruppamento As eTipoRaggruppamentoRipartizione
        Dim lEvidenzia As eEvidenziaRipartizione

        ' Rif. ID 465 del 23/05/2024
        Dim lNoteDatiCatastali As Boolean

        ' Verifica il codice cliente dello studio
        lNoteDatiCatastali = (MainInstaller.AnagraficaStudio.CodiceCliente = "000165")

        ' Legge le opzioni di stampa
        lSoloAnagrafiche = pOpzioniStampa.TrovaParametroPerNomeProprietà("RaggruppaInterni", True, True, True).ValoreStringa
        lMostraInterni = pOpzioniStampa.TrovaParametroPerNomeProprietà("MostraInterni", True, True, True).ValoreStringa
        lMostraVersamenti = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_Versamenti", True, True, True).ValoreStringa
        lMostraSpesePers = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_SpesePersonali", True, True, True).ValoreStringa
        lMostraSpeseRipartite = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_SpeseCondominiali", True, True, True).ValoreStringa
        lNoIVA = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_EscludiIVA", True, False, True).ValoreStringa
        lNotaUI = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_NoteUI", True, False, True).ValoreStringa
        lNotaPeriodo = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraPeriodiInTesto", True, False, True).ValoreStringa
        lMostraSchedeVuote = pOpzioniStampa.TrovaParametroPerNomeProprietà("p_StampaSchedeVuote", True, False, True).ValoreStringa

        ' Tipo di raggruppamento della ripartizione
        If lSoloAnagrafiche Then
            lTipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerAnagrafica
        Else
            lTipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona
        End If

        ' Dettaglio evidenziato nella ripartizione
        If pOpzioniStampa.TrovaParametroPerNomeProprietà("p_Registrazioni", True, False, True).ValoreStringa Then
            lEvidenzia = eEvidenziaRipartizione.eER_Nessuno
        ElseIf pOpzioniStampa.TrovaParametroPerNomeProprietà("p_Sottocapitoli", True, False, True).ValoreStringa Then
            lEvidenzia = eEvidenziaRipartizione.eER_Sottocapitolo
        Else
            lEvidenzia = eEvidenziaRipartizione.eER_Capitolo
        End If

        ' Crea la collezione delle ripartizioni di spesa
        If lMostraSpeseRipartite Then lCollRipartizione = pEsercizio.CreaRipartoConsuntivo(lTipoRaggruppamento, lEvidenzia, , pMillesimiAllaData, pDataI, pDataF, lNoIVA, pQuotePersone).ImportiRipartiti

        ' Carica la collezione delle quote persona
        lStringaInterno = pQuotePersone.ListaValoriSeparati("Id", False, "", "", False, ", ")
        ' lCollQuoteP is a working collection that is cleared and refilled with each person's
        ' shares.
        lCollQuoteP = New CPerCollection(True, , MainDB)
        lCollQuoteP.CaricaElementi(GetType(CQuotaPersona))

        ' Carica le registrazioni contabili incasso (versamenti)
        If lMostraVersamenti Then
            lCollVersamenti = New CPerCollection(True, , MainDB)
            lCollVersamenti.CaricaElementi(GetType(CRegistrazioneContabile_Dettaglio))
            ' The payment details are filtered by share Id in the list, joined to their
            ' registration header, and restricted to the incasso type and to header dates from
            ' pDataI to pDataF inclusive.
            lCollVersamenti.ListaCondizioni.AggiungiFiltro("", "Id_Quota_Persona", " IN ", "(" & lStringaInterno & ")", , , , "ListaIdQuote")
            lCollVersamenti.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Id", " = ", "RegistrazioniContabiliDettagli.Id_Registrazione_Contabile", , , , , "JoinRegistrazioneContabile")
            lCollVersamenti.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Id_Tipo", " = ", lCatVersamento.Id, , , , , "IdTipoIncasso")
            lCollVersamenti.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Data", " >= ", MainDB.SqlDate(pDataI), , , , , "DataI")
            lCollVersamenti.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Data", " <= ", MainDB.SqlDate(pDataF), , , , , "DataF")
            lCollVersamenti.Carica()

            ' In per-person mode, payment details are grouped per person before matching, because
            ' the matching below is done per person rather than per share.
            If lSoloAnagrafiche Then Call RegistrazioniContabili_RaggruppaDettagliPerPersona(lCollVersamenti)
        End If

        ' Carica le registrazioni contabili spese personali
        If lMostraSpesePers Then
            lCollSpesePers = New CPerCollection(True, , MainDB)
            lCollSpesePers.CaricaElementi(GetType(CRegistrazioneContabile_Dettaglio))
            ' Same filters as for payments, but for the consuntivo type, which gives the personal
            ' expenses.
            lCollSpesePers.ListaCondizioni.AggiungiFiltro("", "Id_Quota_Persona", " IN ", "(" & lStringaInterno & ")", , , , "ListaIdQuote")
            lCollSpesePers.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Id", " = ", "RegistrazioniContabiliDettagli.Id_Registrazione_Contabile", , , , , "JoinRegistrazioneContabile")
            lCollSpesePers.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Id_Tipo", " = ", lCatSpese.Id, , , , , "IdTipoSpesaPersonale")
            lCollSpesePers.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Data", " >= ", MainDB.SqlDate(pDataI), , , , , "DataI")
            lCollSpesePers.ListaCondizioni.AggiungiFiltro("RegistrazioniContabili", "Data", " <= ", MainDB.SqlDate(pDataF), , , , , "DataF")
            lCollSpesePers.Carica()

            ' As with payments, personal expenses are grouped per person in per-person mode.
            If lSoloAnagrafiche Then Call RegistrazioniContabili_RaggruppaDettagliPerPersona(lCollSpesePers)
        End If

        ' Ad ogni giro imposta una anag. e le sue quote pers
        lCollAnagraficheA = New CPerCollection(True, , MainDB)
        lCollAnagraficheA.CaricaElementi(GetType(CQuotaPersona))
        ' lCollAnagraficheA starts with all given shares; each person takes its own shares out of
        ' it, so a share goes to at most one person and later people scan a shorter list.
        lCollAnagraficheA.AggiungiSottoCollezione(pQuotePersone, True)
        For Each lAnagrafica In pAnagrafiche
            ' Cleared for each person so that the previous person's shares do not carry over.
            lCollQuoteP.Clear()

            ' Carica le quote di questa anagrafica
            lSaldoPrecedente = 0
            ' The loop runs backward because matched shares are removed from the list while it is
            ' scanned.
            For lInd2 = lCollAnagraficheA.Count - 1 To 0 Step -1

                ' Sposta da una collezione all'altra
                lQuotaP = lCollAnagraficheA(lInd2)
                If lQuotaP.LinkAnagrafica.Id = lAnagrafica.Id Then
                    lCollQuoteP.AggiungiNuovo(lQuotaP)
                    lCollAnagraficheA.RemoveAt(lInd2)
                    If lSoloAnagrafiche Then
                        ' In per-person mode, the previous balance is the sum of the initial
                        ' balances of the person's shares; shares of 100 and -40 give 60.
                        ' Per-share mode uses each share's own SaldoIniziale instead.
                        lSaldoPrecedente += lQuotaP.SaldoIniziale
                    End If
                End If
            Next

            ' Se la collezione è vuota esce.
            If lCollQuoteP.Count > 0 Then

                ' Se si vogliono raggruppare le schede per anagrafica
                If lSoloAnagrafiche Then
                    ' lMostra starts True only when the previous balance is shown and is not zero;
                    ' any nonzero row found below also sets it.
                    lMostra = pMostraSaldoPrecedente AndAlso lSaldoPrecedente <> 0
                    lStringaInterno = ""
                    If lMostraInterni Then
                        lStringaInterno = lAnagrafica.GetStringaInterniDaQuotePersona(lCollQuoteP, lNotaPeriodo)
                        ' When the unit list exceeds the limit, it becomes "Relativo a N posizioni
                        ' contabili", with N equal to this person's share count.
                        If lStringaInterno.Length > lMaxLanghezzaInterno Then   ' Qtà eccessiva, lo scrive a mano
                            lStringaInterno = "Relativo a " & lCollQuoteP.Count & " posizioni contabili"
                        End If
                    End If
                    ' In this mode the sheet number is the person Id; in per-share mode it is the
                    ' share Id.
                    lCRAnagrafica = CR_CreaDettaglioAnagraficaV2(lAnagrafica.Id, lAnagrafica, pEsercizio.LinkCondominio, lStringaInterno, pAmministratore)
                    lCRAnagrafica.Testo1 = lAnagrafica.RagioneSociale
                    lTotaleRipartizione = 0
                    lTotaleVersamento = 0
                    lTotaleSpesePers = 0

                    ' Inizializza la ripartizione
                    If lMostraSpeseRipartite Then
                        ' Every distribution row of the person counts toward the total, but only
                        ' rows with a nonzero amount are returned and make the sheet visible.
                        For Each lRip In lCollRipartizione.TrovaDalValoreDelCampo("Id_Anagrafica", lAnagrafica.Id)
                            lCR_Ripartizione = CR_SR_InizializzaRipartizione(eTipoRiferimentoRipartizione.eTRR_Rendiconto, lCRAnagrafica, lRip, lEvidenzia, False, lNoIVA, pDataI, pDataF)
                            lTotaleRipartizione += lRip.Importo
                            If lRip.Importo <> 0 Then
                                lMostra = True
                                pCR_RipartizioniRestituite.Add(lCR_Ripartizione)
                            End If
                        Next
                    End If

                    ' Inizializza il versamento
                    If lMostraVersamenti Then
                        ' A payment belongs to this person through its share's person; each
                        ' matched row is removed so no other sheet picks it up. Rows with a zero
                        ' amount are neither counted nor removed.
                        For lInd2 = lCollVersamenti.Count - 1 To 0 Step -1
                            lRC_D1 = lCollVersamenti(lInd2)
                            If lRC_D1.LinkQuota.LinkAnagrafica.Id = lAnagrafica.Id AndAlso lRC_D1.Importo <> 0 Then
                                lCR_Versamento = CR_SR_InizializzaVersamento(lCRAnagrafica, lRC_D1)
                                lTotaleVersamento += lRC_D1.Importo
                                pCR_VersamentiRestituiti.Add(lCR_Versamento)
                                lMostra = True
                                lCollVersamenti.RemoveAt(lInd2)
                            End If
                        Next
                    End If

                    ' Inizializza la spesa personale
                    If lMostraSpesePers Then
                        ' Personal expenses follow the same matching and removal rule as the
                        ' payments above.
                        For lInd2 = lCollSpesePers.Count - 1 To 0 Step -1
                            lRC_D2 = lCollSpesePers(lInd2)
                            If lRC_D2.LinkQuota.LinkAnagrafica.Id = lAnagrafica.Id AndAlso lRC_D2.Importo <> 0 Then
                                lCR_SpesaPersonale = CR_SR_InizializzaSpesaPersonale(lCRAnagrafica, lRC_D2)
                                lTotaleSpesePers += lRC_D2.Importo
                                pCR_SpesePersonaliRestituite.Add(lCR_SpesaPersonale)
                                lMostra = True
                                lCollSpesePers.RemoveAt(lInd2)
                            End If
                        Next
                    End If

                    ' Totali
                    lCRAnagrafica.Importo1 = IIf(pMostraSaldoPrecedente = True, lSaldoPrecedente, 0)
                    lCRAnagrafica.Importo2 = IIf(lMostraSpeseRipartite = True, lTotaleRipartizione, 0)
                    lCRAnagrafica.Importo3 = IIf(lMostraSpesePers = True, lTotaleSpesePers, 0)
                    lCRAnagrafica.Importo4 = IIf(lMostraVersamenti = True, lTotaleVersamento, 0)

                    ' Aggiunge la scheda
                    If lMostra Or lMostraSchedeVuote Then
                        pCR_AnagraficheRestituite.Add(lCRAnagrafica)
                    Else
                        ' Debug
                        If MainController.IsDebugging Then Stop
                    End If

                Else

                    ' Per ogni quota persona della collezione....
                    For Each lQuotaP In lCollQuoteP
                        ' Per-share mode repeats the same steps, using the share as the key and
                        ' its own initial balance.
                        lMostra = pMostraSaldoPrecedente AndAlso lQuotaP.SaldoIniziale <> 0

                        ' Prepara l'array
                        lIdQACollQuoteP.Clear() : lIdQACollQuoteP.Add(lQuotaP.Id)

                        ' Aggiunge il numero dell'interno.....
                        lStringaInterno = ""
                        If lMostraInterni Then
                            ' The building, stair and unit text is written into lStringaInterno,
                            ' which is passed as the argument.
                            lQuotaP.CalcolaEdificioScalaInterno(lStringaInterno)
                            If lNotaPeriodo Then
                                lPeriodoQuoteP = lQuotaP.GetTestoPeriodo(True)
                                ' A non-empty period is wrapped in parentheses and joined with a
                                ' space; an empty period adds nothing.
                                If lPeriodoQuoteP <> "" Then lPeriodoQuoteP = "(" & lPeriodoQuoteP & ")"
                                lStringaInterno = Txt_ConcatenaStringa(lStringaInterno, lPeriodoQuoteP, " ")
                            End If
                        End If
                        lStringaInterno = lStringaInterno.Replace(",", " ")
                        ' Unit notes are added only when p_NoteUI is set and the unit has notes.
                        ' Cadastral parts come first, each only if not empty; the notes follow on
                        ' a new line, and a final line with a space is added in the cadastral
                        ' case.
                        If lNotaUI AndAlso lQuotaP.LinkUI.Annotazioni <> "" Then    ' Nota su L'UI
                            If lNoteDatiCatastali Then
                                If lQuotaP.LinkUI.GetSezione <> "" Then lStringaInterno &= "  sezione " & lQuotaP.LinkUI.GetSezione
                                If lQuotaP.LinkUI.GetFoglio <> "" Then lStringaInterno &= "  foglio " & lQuotaP.LinkUI.GetFoglio
                                If lQuotaP.LinkUI.GetMappale <> "" Then lStringaInterno &= "  mappale " & lQuotaP.LinkUI.GetMappale
                            End If
                            lStringaInterno = Txt_ConcatenaStringa(lStringaInterno, lQuotaP.LinkUI.Annotazioni, vbCrLf, False)
                            If lNoteDatiCatastali Then lStringaInterno &= vbCrLf & " "
                        End If

                        ' Carica i dati anagrafici.
                        lCRAnagrafica = CR_CreaDettaglioAnagraficaV2(lQuotaP.Id, lAnagrafica, pEsercizio.LinkCondominio, lStringaInterno, pAmministratore, lQuotaP.LinkUI)
                        lQuotaP.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(lPeriodoQuoteP)
                        ' Testo1 joins the name with lPeriodoQuoteP, which is passed to
                        ' CalcolaCodiceEdificioCodiceScalaInterno just before.
                        lCRAnagrafica.Testo1 = lAnagrafica.RagioneSociale & "-" & lPeriodoQuoteP
                        ' Prefixing PosizioneC1 with the name and the person Id keeps shares of
                        ' the same person together. For a person with Id 7 and a share with Id 31,
                        ' the result is name & "7" & the V1 value & "-31".
                        lCRAnagrafica.PosizioneC1 = lAnagrafica.RagioneSociale & lAnagrafica.Id & lCRAnagrafica.PosizioneC1
                        lTotaleRipartizione = 0
                        lTotaleVersamento = 0
                        lTotaleSpesePers = 0

                        ' Inizializza la ripartizione
                        If lMostraSpeseRipartite Then
                            ' Distribution rows are matched on the share Id here.
                            For Each lRip In lCollRipartizione.TrovaDalValoreDelCampo("Id_Quota", lQuotaP.Id)
                                lCR_Ripartizione = CR_SR_InizializzaRipartizione(eTipoRiferimentoRipartizione.eTRR_Rendiconto, lCRAnagrafica, lRip, lEvidenzia, False, lNoIVA, pDataI, pDataF)
                                lTotaleRipartizione += lRip.Importo
                                If lRip.Importo <> 0 Then
                                    lMostra = True
                                    pCR_RipartizioniRestituite.Add(lCR_Ripartizione)
                                End If
                            Next
                        End If

                        ' Inizializza il versamento
                        If lMostraVersamenti Then
                            ' Payments and personal expenses are matched on the share Id directly,
                            ' not through the person.
                            For lInd2 = lCollVersamenti.Count - 1 To 0 Step -1
                                lRC_D1 = lCollVersamenti(lInd2)
                                If lRC_D1.LinkQuota.Id = lQuotaP.Id AndAlso lRC_D1.Importo <> 0 Then
                                    lCR_Versamento = CR_SR_InizializzaVersamento(lCRAnagrafica, lRC_D1)
                                    lTotaleVersamento += lRC_D1.Importo
                                    pCR_VersamentiRestituiti.Add(lCR_Versamento)
                                    lMostra = True
                                    lCollVersamenti.RemoveAt(lInd2)
                                End If
                            Next
                        End If

                        ' Inizializza la spesa personale
                        If lMostraSpesePers Then
                            For lInd2 = lCollSpesePers.Count - 1 To 0 Step -1
                                lRC_D2 = lCollSpesePers(lInd2)
                                If lRC_D2.LinkQuota.Id = lQuotaP.Id AndAlso lRC_D2.Importo <> 0 Then
                                    lCR_SpesaPersonale = CR_SR_InizializzaSpesaPersonale(lCRAnagrafica, lRC_D2)
                                    lTotaleSpesePers += lRC_D2.Importo
                                    pCR_SpesePersonaliRestituite.Add(lCR_SpesaPersonale)
                                    lMostra = True
                                    lCollSpesePers.RemoveAt(lInd2)
                                End If
                            Next
                        End If

                        ' Totali
                        lCRAnagrafica.Importo1 = IIf(pMostraSaldoPrecedente = True, lQuotaP.SaldoIniziale, 0)
                        lCRAnagrafica.Importo2 = IIf(lMostraSpeseRipartite = True, lTotaleRipartizione, 0)
                        lCRAnagrafica.Importo3 = IIf(lMostraSpesePers = True, lTotaleSpesePers, 0)
                        lCRAnagrafica.Importo4 = IIf(lMostraVersamenti = True, lTotaleVersamento, 0)

                        ' Aggiunge la scheda
                        If lMostra Or lMostraSchedeVuote Then pCR_AnagraficheRestituite.Add(lCRAnagrafica)
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds a report header row for a person: CR_CreaDettaglioAnagraficaV1 supplies the
    ''' postal-address data, then pNumero becomes Id1 and is appended to PosizioneC1, and the unit
    ''' text is stored in both Testo3 and Interni.
    ''' </summary>
    Public Function CR_CreaDettaglioAnagraficaV2(pNumero As Integer, ByRef pAnagrafica As CAnagrafica, _
                                                 pCondominio As CCondominio, pInterni As String, _
                                                 Optional ByRef pAmministratore As CAmministratore = Nothing, _
                                                 Optional pUI As CUnitàImmobiliare = Nothing _
                                                 ) As CCR_Anagrafica
        Dim lCRAnagrafica As New CCR_Anagrafica

        lCRAnagrafica = CR_CreaDettaglioAnagraficaV1(pAnagrafica, eTipoIndirizzo.eTI_Postale, pCondominio, Nothing, Nothing, pAmministratore, pUI)
        lCRAnagrafica.Id1 = pNumero
        ' A PosizioneC1 of "ABC" with pNumero 31 becomes "ABC-31"; callers rely on this suffix to
        ' give each sheet its own key.
        lCRAnagrafica.PosizioneC1 &= "-" & lCRAnagrafica.Id1
        lCRAnagrafica.Testo3 = pInterni
        lCRAnagrafica.Interni = pInterni

        Return lCRAnagrafica

    End Function

End Module
