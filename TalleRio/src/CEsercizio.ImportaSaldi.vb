' Carries person quotas and their balances from one accounting period (CEsercizio) of a
' condominium into another. Matching a quota from another period to one in this period is done by
' a series of narrowing searches: unit, registry entry and role first, then unit and registry
' entry only, then either creating a new quota flagged Residuo or falling back to other roles on
' the unit. ImportaSaldiPersone first zeroes every opening balance here. It then adds each
' non-zero closing balance of the source period to its match, or splits it among the unit's owners
' through AssegnaResiduoAiProprietari, and collects CMessaggio entries that a frmMessaggio shows
' at the end. DoImportaQuotePersona fills an empty period from the units' bridge quotas or from a
' chosen period, and ImportaQuotePersona validates the period dates before driving it.
' AggiungiQuotaPersona is the common way new quotas enter Me.QuotePersona.
Imports TalleRio.FunzioniGlobali

Partial Public Class CEsercizio
    Inherits CPerElement

    ''' <summary>
    ''' Searches only the valid quotas already held in Me.QuotePersona, with no query of its own.
    ''' The result is a quota of this period, a newly created one when pCreaSeMancante is set, or
    ''' Nothing.
    ''' </summary>
    Public Function GetQuotaPersonaCorrispondente2(ByVal pQuotaPersonaDiAltroEsercizio As CQuotaPersona, ByVal pCreaSeMancante As Boolean) As CQuotaPersona
        Dim lSQL As String
        Dim lLista As CPerCollection
        Dim lAQuotaPersona As CQuotaPersona

        GetQuotaPersonaCorrispondente2 = Nothing
        ' The start date is read through the field's control value. It becomes both the start and
        ' the end of any quota created below.
        Dim lDataInizio As Date = Me.getCampo("Data_Inizio").GetControlValueValido(True, True)
        Dim lDataFine As Date = Me.getCampo("Data_Fine").GetControlValueValido(True, True)

        'Cerco tra le quote con gli stessi ruoli
        lSQL = "Id_UI = " & pQuotaPersonaDiAltroEsercizio.LinkUI.Id & ";Id_Anagrafica = " & pQuotaPersonaDiAltroEsercizio.LinkAnagrafica.Id & ";Id_Tipo_Ruolo = " & pQuotaPersonaDiAltroEsercizio.LinkTipoRuolo.Id
        lLista = Me.QuotePersona.Validi(True).TrovaDalValoreDeiCampi(lSQL, True, True, True)

        If lLista.Count = 0 Then
            ' Second attempt without the role, so the same person on the same unit still matches
            ' after their role has changed between periods.
            lSQL = "Id_UI = " & pQuotaPersonaDiAltroEsercizio.LinkUI.Id & ";Id_Anagrafica = " & pQuotaPersonaDiAltroEsercizio.LinkAnagrafica.Id
            lLista = Me.QuotePersona.Validi(True).TrovaDalValoreDeiCampi(lSQL, True, True, True)
        End If

        ' Three outcomes follow: no match creates a quota only when asked, one match is returned
        ' as is, and with several matches the last one in the list is taken.
        If lLista.Count = 0 Then
            'Non abbiamo alcuna quota corrispondente
            If pCreaSeMancante Then
                'Non abbiamo trovato quote corrispondenti, ne creiamo una nuova
                Dim lPonteUI As CPonteQuotaUI = Nothing
                ' The new quota has no bridge, a start and end on the period start, zero
                ' percentage and zero opening balance. Setting Residuo below marks it as a holder
                ' of a carried-over balance rather than a real share.
                lAQuotaPersona = Me.AggiungiQuotaPersona(lPonteUI, lDataInizio, lDataInizio, pQuotaPersonaDiAltroEsercizio.LinkTipoRuolo, pQuotaPersonaDiAltroEsercizio.LinkAnagrafica, pQuotaPersonaDiAltroEsercizio.LinkUI, 0, 0, False)

                GetQuotaPersonaCorrispondente2 = lAQuotaPersona
                GetQuotaPersonaCorrispondente2.Residuo = True
            End If
        ElseIf lLista.Count = 1 Then
            'Siamo sion un caso normale, con una sola quota corrispondente
            GetQuotaPersonaCorrispondente2 = lLista.Item(0)
        Else
            '2 o più quote:  se abbiamo due quote, prendiamo quella giusta in base adl ruolo
            GetQuotaPersonaCorrispondente2 = lLista.Item(lLista.Count - 1)
        End If

    End Function
    ''' <summary>
    ''' Builds the filters and ordering on pColl before its Carica. It always restricts to this
    ''' period's Id, and each optional argument adds one more equality or range condition only when
    ''' it is supplied.
    ''' </summary>
    Private Sub AssegnaFiltriGetQuotePersonaCorrispondenti(ByRef pColl As CPerCollection, ByRef pEsercizio As CEsercizio, Optional ByVal pData As Date = #0:00:00#, Optional ByRef pUI As CUnitàImmobiliare = Nothing, Optional ByRef pAnagrafica As CAnagrafica = Nothing, Optional ByRef pRuolo As CCatalogo = Nothing, Optional ByVal pSoloPercentualiDiverseDa0 As Boolean = False)

        pColl.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", Me.Id)

        ' The default #0:00:00# is the same value as Nothing for a Date, so leaving pData out adds
        ' no date filter.
        If pData <> Nothing Then
            ' Two inclusive bounds keep only quotas whose interval contains pData. A quota ending
            ' exactly on pData still qualifies.
            pColl.ListaCondizioni.AggiungiFiltro("", "Data_Inizio", " <= ", FunzioniEStampeBralaTix.MainDB.SqlDate(pData))
            pColl.ListaCondizioni.AggiungiFiltro("", "Data_fine", " >= ", FunzioniEStampeBralaTix.MainDB.SqlDate(pData))
        End If
        If AssignedAndSet(pUI) Then
            pColl.ListaCondizioni.AggiungiFiltro("", "Id_UI", " = ", pUI.Id)
        End If
        If AssignedAndSet(pAnagrafica) Then
            pColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", pAnagrafica.Id)
        End If
        If AssignedAndSet(pRuolo) Then
            pColl.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Ruolo", " = ", pRuolo.Id)
        End If
        If pSoloPercentualiDiverseDa0 Then
            pColl.ListaCondizioni.AggiungiFiltro("", "Percentuale", " <> ", 0)
        End If

        '
        '   Ordina le quote per la posizione del ruolo
        '
        pColl.ListaCondizioni.AggiungiFiltro("Catalogo", "Id", " = ", "QuotePersona.Id_Tipo_Ruolo")

        ' Callers take Item(0), so the quota with the latest end date wins. Among equal end dates,
        ' the role with the lowest catalogue Posizione wins, through the Catalogo join added just
        ' above.
        pColl.ListaOrdinamenti.Add("Data_Fine DESC")
        pColl.ListaOrdinamenti.Add("Catalogo.Posizione")

    End Sub

    ''' <summary>
    ''' Thin wrapper that returns the first quota found by GetQuoteCorrispondenti, or Nothing when
    ''' the collection comes back empty.
    ''' </summary>
    Public Function GetQuotaCorrispondente(ByRef pQuotaPersonaOriginale As CQuotaPersona, Optional ByVal pData As Date = #0:00:00#, Optional ByRef pAssegnaAQuestoRuoloSeMancante_PrimaScelta As CCatalogo = Nothing, Optional ByRef pAssegnaAQuestoRuoloSeMancante_SecondaScelta As CCatalogo = Nothing, Optional ByVal pCreaSeMancante As Boolean = False, Optional ByVal pSalvaSubitoQuotaSeCreata As Boolean = False) As CQuotaPersona
        Dim lColl As CPerCollection = Me.GetQuoteCorrispondenti(pQuotaPersonaOriginale, pData, pAssegnaAQuestoRuoloSeMancante_PrimaScelta, pAssegnaAQuestoRuoloSeMancante_SecondaScelta, pCreaSeMancante, pSalvaSubitoQuotaSeCreata)

        If lColl.Count > 0 Then
            GetQuotaCorrispondente = lColl.Item(0)
        Else
            GetQuotaCorrispondente = Nothing
        End If
    End Function
    ''' <summary>
    ''' The searches run in this order: the original itself, an exact role match, any role for the
    ''' same person and unit, then either creation or role fallbacks. Each step runs only when the
    ''' previous one found nothing.
    ''' </summary>
    Public Function GetQuoteCorrispondenti(ByRef pQuotaPersonaOriginale As CQuotaPersona, Optional ByVal pData As Date = #0:00:00#, Optional ByRef pAssegnaAQuestoRuoloSeMancante_PrimaScelta As CCatalogo = Nothing, Optional ByRef pAssegnaAQuestoRuoloSeMancante_SecondaScelta As CCatalogo = Nothing, Optional ByVal pCreaSeMancante As Boolean = False, Optional ByVal pSalvaSubitoQuotaSeCreata As Boolean = False) As CPerCollection

        '
        '   Restituisce le quote corrispondenti alla quota originale cercando nell'esercizio in cui la quota si trova.
        '   Dà priorità alle quote attive alla data pData
        '   
        ' ***
        ' *** ATTENZIONE: Se abbiamo già raggruppato le quote persona per ruolo, ci potrebbero essere tuple doppioni,
        ' ***             cioè  con lo stesso ruolo, unità immobiliare e anagrafica
        ' *** 

        Dim lNuovaQuota As CQuotaPersona

        ' Start from an empty collection, so every path that adds nothing returns an empty result
        ' rather than Nothing.
        GetQuoteCorrispondenti = New CPerCollection(GetType(CQuotaPersona))

        ' When the original already belongs to this period and is active at pData, or no date was
        ' given, it is its own match and no query runs.
        If pQuotaPersonaOriginale.LinkEsercizio.Id = Me.Id Then
            If pData = Nothing OrElse (pQuotaPersonaOriginale.DataInizio <= pData And pData <= pQuotaPersonaOriginale.DataFine) Then
                GetQuoteCorrispondenti.AggiungiNuovo(pQuotaPersonaOriginale)
                Exit Function
            End If
        End If

        Dim lQuotePersona As New CPerCollection(GetType(CQuotaPersona))

        ' First query: same unit, registry entry and role, active at pData when a date is given.
        Me.AssegnaFiltriGetQuotePersonaCorrispondenti(lQuotePersona, Me, pData, pQuotaPersonaOriginale.LinkUI, pQuotaPersonaOriginale.LinkAnagrafica, pQuotaPersonaOriginale.LinkTipoRuolo)
        lQuotePersona.Carica()

        If lQuotePersona.Count > 0 Then
            GetQuoteCorrispondenti.AggiungiNuovo(lQuotePersona.Item(0))
        Else
            'Cerchiamo un nominativo senza calcolare il ruolo; spesso quando il condominio ha 2 presidenti succede che un'unità immobiliare
            'abbia per errore gli stessi ruoli
            '                       *** ATTENZIONE***
            ' I criteri per l'assegnazione somo fragili. Cambiamenti successivi possono
            ' facilmente farli saltare. Se modificati, occore rianalizzare il processo di assegnazione
            ' del residuo attuato da funzioneCalcoloConguagli.AssegnaResiduiAQuote 
            lQuotePersona = New CPerCollection(GetType(CQuotaPersona))

            ' Second query drops the role condition. A person still matches here when their role
            ' on the unit differs from the original's.
            Me.AssegnaFiltriGetQuotePersonaCorrispondenti(lQuotePersona, Me, pData, pQuotaPersonaOriginale.LinkUI, pQuotaPersonaOriginale.LinkAnagrafica)
            lQuotePersona.Carica()

            If lQuotePersona.Count > 0 Then
                GetQuoteCorrispondenti.AggiungiNuovo(lQuotePersona.Item(0))
            Else
                ' Creation takes precedence: the role fallbacks further down are tried only when
                ' pCreaSeMancante is False.
                If pCreaSeMancante Then
                    If FunzioniEStampeBralaTix.MainController.IsDebugging Then Debugger.Break()
                    'Non abbiamo trovato quote corrispondenti, ne creiamo una nuova
                    If pCreaSeMancante Then
                        Dim lPonteUI As CPonteQuotaUI = Nothing
                        ' Uses this period's DataInizio as both the start and the end, with zero
                        ' percentage and zero balance, like GetQuotaPersonaCorrispondente2.
                        lNuovaQuota = Me.AggiungiQuotaPersona(lPonteUI, Me.DataInizio, Me.DataInizio, pQuotaPersonaOriginale.LinkTipoRuolo, pQuotaPersonaOriginale.LinkAnagrafica, pQuotaPersonaOriginale.LinkUI, 0, 0, False)

                        lNuovaQuota.Residuo = True
                        If pSalvaSubitoQuotaSeCreata Then
                            ' The new quota enters the result only when Persisti returns 0. Any
                            ' other result leaves the returned collection empty, although the
                            ' quota stays in Me.QuotePersona.
                            Select Case lNuovaQuota.Persisti(True, True, False, Nothing, False, True)
                                Case 0
                                    GetQuoteCorrispondenti.AggiungiNuovo(lNuovaQuota)
                            End Select
                        Else
                            GetQuoteCorrispondenti.AggiungiNuovo(lNuovaQuota)
                        End If
                    End If
                ElseIf AssignedAndSet(pAssegnaAQuestoRuoloSeMancante_PrimaScelta) Then
                    lQuotePersona = New CPerCollection(GetType(CQuotaPersona))
                    'Cerchiamo le quote di un ruolo il 1° inquilino alla data scelta
                    Dim lData As Date = pData
                    ' With no date given, the fallback looks at who holds the role on the unit at
                    ' the period's end.
                    If lData = Nothing Then lData = Me.DataFine
                    ' The registry entry is left out, so this finds whoever holds the first-choice
                    ' role on the same unit, not the original person.
                    Me.AssegnaFiltriGetQuotePersonaCorrispondenti(lQuotePersona, Me, lData, pQuotaPersonaOriginale.LinkUI, Nothing, pAssegnaAQuestoRuoloSeMancante_PrimaScelta)
                    lQuotePersona.Carica()
                    ' The second-choice role is tried only when the first-choice search returns
                    ' nothing.
                    If lQuotePersona.Count = 0 AndAlso AssignedAndSet(pAssegnaAQuestoRuoloSeMancante_SecondaScelta) Then
                        'Se non riusciamo neanche a trovare a chi attribuire il residuo, cerchiamo un altro inquilino
                        lQuotePersona = New CPerCollection(GetType(CQuotaPersona))
                        Me.AssegnaFiltriGetQuotePersonaCorrispondenti(lQuotePersona, Me, lData, pQuotaPersonaOriginale.LinkUI, Nothing, pAssegnaAQuestoRuoloSeMancante_SecondaScelta)
                        lQuotePersona.Carica()
                        ' These branches return the whole loaded collection, so unlike the earlier
                        ' steps they may return more than one quota.
                        GetQuoteCorrispondenti = lQuotePersona
                    Else
                        GetQuoteCorrispondenti = lQuotePersona

                    End If

                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Finds the owner quotas of a unit: the role is the TipiRuoli entry whose Valore is "PR", and
    ''' Data_Inizio must equal this period's start in Italian date format. Quotas starting later in
    ''' the period are therefore not found.
    ''' </summary>
    Public Function GetQuotePersoneProprietariCorrispondenti(ByVal pUI As CUnitàImmobiliare, ByVal pDataDiRiferimento As Date) As CPerCollection

        Dim lSQL As String
        Dim lTipoRuoloPR As CCatalogo
        Dim lPerc As Double

        lTipoRuoloPR = FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", "PR")

        lSQL = "Id_UI = " & pUI.Id & ";Id_Tipo_Ruolo = " & lTipoRuoloPR.Id & ";Data_Inizio = " & FormattaData(Me.DataInizio, eTipoFormatoData.eTFD_Italiano)

        Return Me.QuotePersona.TrovaDalValoreDeiCampi(lSQL, True, True, True)

    End Function

    ''' <summary>
    ''' Splits the origin quota's closing balance among the unit's owners in proportion to their
    ''' percentages and logs each transfer. It returns True when the shares add up to the whole
    ''' balance within 0.1.
    ''' </summary>
    Public Function AssegnaResiduoAiProprietari(ByVal pQuotaPersonaOrigine As CQuotaPersona, ByRef pLog As List(Of CMessaggio), ByVal pDataDiRiferimento As Date, ByVal pGruppoLog As String) As Boolean
        '
        ' Ritorna True se l'assegnazione è andata a buon fine, cioè se in origine c'era un residuo attivo.
        '
        Dim lQuotaPersonaProprietario As CQuotaPersona
        Dim lSaldoInizialeAttribuito As Double
        Dim lResiduoDaAttribuire As Double
        Dim lInvertiSegno As Boolean = FunzioniFrameWorkMS.GlobParametriComuniProgramma.InvertiSegno
        Dim lMsg As CMessaggio
        Dim lTestoIdentificativoUI As String = ""

        ' The amount to distribute is the origin's closing balance, held as Decimal.
        Dim lResiduoInizialeDaAttribuire As Decimal = pQuotaPersonaOrigine.SaldoFinale
        If FunzioniEStampeBralaTix.MainController.IsDebugging AndAlso pQuotaPersonaOrigine.Id = 549 Then Debugger.Break()
        ' Running total of what has actually been given to owners, compared with the whole balance
        ' at the end.
        lResiduoDaAttribuire = 0.0#

        For Each lQuotaPersonaProprietario In Me.GetQuotePersoneProprietariCorrispondenti(pQuotaPersonaOrigine.LinkUI, pDataDiRiferimento)
            ' Owners with zero percentage receive nothing and produce no log lines.
            If lQuotaPersonaProprietario.Percentuale <> 0.0# Then
                'ha percentuale 100% sul precedente esercizio, vuol dire che è il proprietario che riceve tutto il saldo
                lSaldoInizialeAttribuito = FunzioniEStampeBralaTix.FormattaValuta(CDec(lResiduoInizialeDaAttribuire * (lQuotaPersonaProprietario.Percentuale / 100)), 0)

                lResiduoDaAttribuire += lSaldoInizialeAttribuito

                ' The share is added to any opening balance the owner already has, so several
                ' origin quotas of the same unit accumulate on the same owner.
                lQuotaPersonaProprietario.SaldoIniziale += lSaldoInizialeAttribuito
                ' Saldo_Inizio_Input holds the entered value, which is the opposite sign of
                ' SaldoIniziale when InvertiSegno is on. For example, 150 is shown as -150.
                lQuotaPersonaProprietario.getCampo("Saldo_Inizio_Input").AsDouble = lQuotaPersonaProprietario.SaldoIniziale * IIf(lInvertiSegno, -1, 1)

                ' Fills lTestoIdentificativoUI, passed ByRef, with the unit's identifying text
                ' used as the log heading.
                pQuotaPersonaOrigine.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(lTestoIdentificativoUI)
                lMsg = New CMessaggio(My.Resources.Lvw_Info16, lTestoIdentificativoUI, pGruppoLog)
                pLog.Add(lMsg)

                lMsg = New CMessaggio(Nothing, "  " & FunzioniEStampeBralaTix.FormattaValuta(lSaldoInizialeAttribuito, True) & " trasferiti da " & pQuotaPersonaOrigine.LinkAnagrafica.RagioneSociale & " (" & pQuotaPersonaOrigine.LinkTipoRuolo.DescrizioneBreve & ") a " & lQuotaPersonaProprietario.LinkAnagrafica.RagioneSociale & " (" & lQuotaPersonaProprietario.LinkTipoRuolo.DescrizioneBreve & ")", pGruppoLog)
                pLog.Add(lMsg)

            End If
        Next

        ' The tolerance absorbs rounding: a balance of 100 split 33.33% three times gives 99.99 in
        ' total, a difference of 0.01, which passes. With no owner holding a non-zero percentage
        ' nothing is assigned, so only a balance of 0.1 or less passes.
        If CDec(Math.Abs(lResiduoInizialeDaAttribuire - lResiduoDaAttribuire)) <= 0.1 Then
            'Ha passato tutto
            Return True
        Else
            pQuotaPersonaOrigine.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(lTestoIdentificativoUI)
            lMsg = New CMessaggio(My.Resources.Lvw_Warning16, lTestoIdentificativoUI, pGruppoLog)
            pLog.Add(lMsg)
            ' The leftover is reported with the same sign inversion used for the entered values.
            lMsg = New CMessaggio(Nothing, lTestoIdentificativoUI & "  Sono rimasti da assegnare " & FunzioniEStampeBralaTix.FormattaValuta((lResiduoInizialeDaAttribuire - lResiduoDaAttribuire) * IIf(lInvertiSegno, -1, 1), True), pGruppoLog)
            pLog.Add(lMsg)


            Return False
        End If

    End Function

    ''' <summary>
    ''' Adds up the opening balances of this period's quotas. The collection is reloaded first when
    ''' pRicarica is set, and when pScale is given only quotas for which UsaConQuesteScale returns
    ''' True are counted.
    ''' </summary>
    Public Function GetTotaleSaldoPrecedente(Optional ByVal pRicarica As Boolean = False, Optional ByRef pScale As CPerCollection = Nothing) As Double
        Dim lAQuotaPersona As CQuotaPersona

        GetTotaleSaldoPrecedente = 0.0#

        If pRicarica Then Me.QuotePersona.Ricarica(Me, True)

        For Each lAQuotaPersona In Me.QuotePersona
            If pScale Is Nothing OrElse lAQuotaPersona.UsaConQuesteScale(pScale) Then
                GetTotaleSaldoPrecedente += lAQuotaPersona.SaldoIniziale
            End If
        Next lAQuotaPersona

    End Function

    ''' <summary>
    ''' Copies closing balances of pEsercizioOrigine into opening balances here.
    ''' pSaldiAlProprietario chooses between creating missing quotas and giving unmatched balances
    ''' to the unit's owners.
    ''' </summary>
    Public Function ImportaSaldiPersone(ByVal pEsercizioOrigine As CEsercizio, ByVal pSaldiAlProprietario As Boolean) As Boolean
        Dim lAQuotaPersonaOriginale As CQuotaPersona
        Dim lAQuotaPersonaDestinazione As CQuotaPersona
        Dim lInvertiSegno As Boolean = FunzioniFrameWorkMS.GlobParametriComuniProgramma.InvertiSegno
        Dim lMsg As CMessaggio
        Dim lTestoIdentificativoUI As String = ""
        Dim lLog As New List(Of CMessaggio)

        Dim lFlagTuttoOK As Boolean

        Const GRP_ERRORI As String = "Errori di importazione"
        Const GRP_END As String = "Importazione saldi"
        Const GRP_UI As String = "Variazioni nei saldi"

        Dim LOG_GO As String = "Importazione saldi da """ & pEsercizioOrigine.NomeEsteso & """ a """ & Me.NomeEsteso & """"

        lFlagTuttoOK = True

        ' Every destination balance is zeroed first because balances are added with += below.
        ' Without this, running the import twice would double them, and several source quotas that
        ' map to one destination would not sum from zero.
        For Each lAQuotaPersonaDestinazione In Me.QuotePersona
            lAQuotaPersonaDestinazione.SaldoIniziale = 0
            lAQuotaPersonaDestinazione.getCampo("Saldo_Inizio_Input").AsDouble = 0
            ' Quotas in one of the database's resting states are switched to editing, so the
            ' changed balances are treated as modified.
            If FunzioniEStampeBralaTix.MainDB.StatiDiStasiDeiDati.Contains(lAQuotaPersonaDestinazione.State) Then
                lAQuotaPersonaDestinazione.State = PerState.psEditing
            End If
        Next lAQuotaPersonaDestinazione

        lMsg = New CMessaggio(My.Resources.Lvw_Info16, LOG_GO, GRP_END)
        lLog.Add(lMsg)

        'Per ora controllo solo dal vecchio al nuovo
        For Each lAQuotaPersonaOriginale In pEsercizioOrigine.QuotePersona
            ' Quotas with a zero closing balance have nothing to carry over and are skipped, so no
            ' quota is created for them.
            If lAQuotaPersonaOriginale.SaldoFinale <> 0 Then
                ' Creation is requested only when balances are not meant for the owners, so in
                ' owner mode an unmatched balance reaches the owner branch instead.
                lAQuotaPersonaDestinazione = Me.GetQuotaPersonaCorrispondente2(lAQuotaPersonaOriginale, Not pSaldiAlProprietario)


                If Assigned(lAQuotaPersonaDestinazione) Then
                    'Esiste una quota del nuovo esercizio corrispondente a quella dell'esercizio precedente
                    lAQuotaPersonaDestinazione.SaldoIniziale += lAQuotaPersonaOriginale.SaldoFinale
                    ' Keeps the entered field in step with SaldoIniziale, flipping the sign when
                    ' InvertiSegno is on.
                    lAQuotaPersonaDestinazione.getCampo("Saldo_Inizio_Input").AsDouble = lAQuotaPersonaDestinazione.SaldoIniziale * IIf(lInvertiSegno, -1, 1)

                    ' A quota with Id 0 has not been stored yet, which is the case for one just
                    ' created by GetQuotaPersonaCorrispondente2. Only such additions are logged as
                    ' new references.
                    If lAQuotaPersonaDestinazione.Id = 0 Then
                        'Solo se abbiamo effettivamente aggiunto la quota origine a qualcuno,  logghiamo
                        lAQuotaPersonaOriginale.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(lTestoIdentificativoUI)
                        lMsg = New CMessaggio(My.Resources.Lvw_Info16, "Unità " & lTestoIdentificativoUI, GRP_UI)
                        lLog.Add(lMsg)
                        lMsg = New CMessaggio(Nothing, "  Aggiunto riferimento a " & lAQuotaPersonaDestinazione.LinkAnagrafica.RagioneSociale & " per riportare " & FunzioniEStampeBralaTix.FormattaValuta((lAQuotaPersonaOriginale.SaldoFinale * IIf(lInvertiSegno, -1, 1)), True, , " ") & " dal precedente esercizio", GRP_UI)
                        lLog.Add(lMsg)
                    End If

                ElseIf Not Assigned(lAQuotaPersonaDestinazione) AndAlso pSaldiAlProprietario Then
                    ' AssegnaResiduoAiProprietari writes its own transfer lines into lLog. A False
                    ' result adds an error entry and clears the overall success flag.
                    If Not AssegnaResiduoAiProprietari(lAQuotaPersonaOriginale, lLog, Me.DataInizio, GRP_UI) Then
                        lMsg = New CMessaggio(My.Resources.Lvw_Errore16, GRP_ERRORI)
                        lLog.Add(lMsg)
                        lAQuotaPersonaOriginale.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(lTestoIdentificativoUI)
                        lMsg = New CMessaggio(Nothing, "  Unità " & lTestoIdentificativoUI & " - impossibile assegnare gli importi di " & lAQuotaPersonaOriginale.LinkAnagrafica.RagioneSociale, GRP_ERRORI)
                        lLog.Add(lMsg)
                        lFlagTuttoOK = False
                    End If
                Else
                    lMsg = New CMessaggio(My.Resources.Lvw_Errore16, GRP_ERRORI)
                    lLog.Add(lMsg)
                    lAQuotaPersonaOriginale.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(lTestoIdentificativoUI)
                    lMsg = New CMessaggio(Nothing, "  Unità " & lTestoIdentificativoUI & " - impossibile trovare nominativi nel nuovo esercizio", GRP_ERRORI)
                    lLog.Add(lMsg)
                    lFlagTuttoOK = False
                End If

            End If
        Next lAQuotaPersonaOriginale

        ' The success line is added only when no balance failed to find a destination.
        If lFlagTuttoOK Then
            lMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Importazione completata con successo", GRP_END)
            lLog.Add(lMsg)
        End If

        ' The log always holds at least the opening message, and the form shows all entries
        ' grouped by GRP_END, GRP_UI and GRP_ERRORI.
        If lLog.Count > 0 Then
            Dim lfrmMess As New frmMessaggio
            lfrmMess.Carica(eTipoFrmMessaggio.PennaBloc, lLog, "Importazione saldo iniziale", , LOG_GO, "Dettagli")
        End If

        Return True

    End Function

    ''' <summary>
    ''' Works only when this period has no valid quotas yet. It then returns True, and otherwise
    ''' returns the Boolean default False without touching anything.
    ''' </summary>
    Public Function DoImportaQuotePersona(ByVal vSender As Object, ByVal pImporta As CImportaQuote) As Boolean
        Dim lDataInizio As Date
        Dim lDataFine As Date
        Dim lAUI As CUnitàImmobiliare
        Dim lAPonteQuot As CPonteQuotaUI

        lDataInizio = Me.DataInizio
        lDataFine = Me.DataFine

        If Me.QuotePersona.Validi(True).Count = 0 Then
            ' The bridge-quota path goes through every unit of the condominium. The other path
            ' copies quotas from the period chosen in pImporta.
            If pImporta.ImportaDaUI Then
                'ASSERT: vSender qui, se non è nothing, dovrà essere un CUnitàImmobiliare
                'Cerchiamo per ogni unità immobiliare le quote correnti e quelle in conguaglio
                For Each lAUI In Me.LinkCondominio.UnitàImmobiliari(True)
                    ' Sentinels for the smallest start and largest end over the unit's non-zero
                    ' bridge quotas. An open-ended bridge sets the maximum to the period end, and
                    ' a later bridge can still raise it past that.
                    Dim lMin As Date = #2100/01/01#
                    Dim lMax As Date = #2000/01/01#
                    For Each lAPonteQuot In lAUI.QuotePonte
                        If lAPonteQuot.Percentuale = 0.0# Then Continue For
                        If lAPonteQuot.DataInizio <= lMin Then lMin = lAPonteQuot.DataInizio
                        If lAPonteQuot.DataFine = Nothing Then
                            lMax = lDataFine
                        ElseIf lAPonteQuot.DataFine > lMax Then
                            lMax = lAPonteQuot.DataFine
                        End If
                    Next lAPonteQuot
                    For Each lAPonteQuot In lAUI.QuotePonte
                        ' Bridges with zero percentage still become quotas when
                        ' IncludiInComunicazioni is set. Each gets the unit-wide minimum and
                        ' maximum computed above as its range.
                        If lAPonteQuot.Percentuale <> 0.0# OrElse lAPonteQuot.IncludiInComunicazioni Then
                            Me.CreaQuotaPersona(lAPonteQuot, lAPonteQuot.DataInizio, lAPonteQuot.DataFine, lAPonteQuot.Percentuale, lAPonteQuot.LinkTipoRuolo, lAPonteQuot.LinkUI, lAPonteQuot.LinkAnagrafica, lMin, lMax, 0)
                        End If
                    Next lAPonteQuot
                Next lAUI
            Else
                'ASSERT: vSender qui è un qualsiasi oggetto (di solito la tabella dell'esercizio selezionato della formEsercizio)
                For Each lQuotaPersona As CQuotaPersona In pImporta.LinkEsercizioScelto.QuotePersona
                    ' Each source quota is copied with its own bridge, dates, percentage, role,
                    ' unit and registry entry. The range passed is the dates of the condominium's
                    ' LinkEsercizioPrevisto, not this period's.
                    Dim lPonte As CPonteQuotaUI = lQuotaPersona.LinkPonteUI
                    Dim lDataInizio1 As Date = lQuotaPersona.DataInizio
                    Dim lDataFine1 As Date = lQuotaPersona.DataFine
                    Dim lPercentuale As Double = lQuotaPersona.Percentuale
                    Dim lRuolo As CCatalogo = lQuotaPersona.LinkTipoRuolo
                    Dim lUI As CUnitàImmobiliare = lQuotaPersona.LinkUI
                    Dim lAna As CAnagrafica = lQuotaPersona.LinkAnagrafica
                    Dim lEse = Me.LinkCondominio.LinkEsercizioPrevisto
                    Me.CreaQuotaPersona(lPonte, lDataInizio1, lDataFine1, lPercentuale, lRuolo, lUI, lAna, lEse.DataInizio, lEse.DataFine, 0)
                Next lQuotaPersona

            End If
            Return True
        End If

    End Function

    ''' <summary>
    ''' Proceeds only when both date fields pass CheckDato. Those fields and Nome_Esteso are
    ''' refreshed first because DoImportaQuotePersona reads the period's header values.
    ''' </summary>
    Public Sub ImportaQuotePersona(ByVal vSender As Object)
        Dim lImporta As CImportaQuote

        If Me.getCampo("data_inizio").CheckDato(True, True) AndAlso Me.getCampo("data_fine").CheckDato(True, True) Then
            'Poi i campi "di testata", che vengono usati nella funzione DoImportaQuota...
            Me.getCampo("data_inizio").RefreshDato(True)
            Me.getCampo("data_fine").RefreshDato(True)
            Me.getCampo("Nome_Esteso").RefreshDato(True)
            'Quindi esegue l'importazione
            lImporta = New CImportaQuote
            lImporta.LinkEsercizioChiamante = Me
            lImporta.getCampo("Id_Condominio").AsInteger = Me.LinkCondominio.Id
            ' ImportaDaUI makes DoImportaQuotePersona build the quotas from the units' bridge
            ' quotas.
            lImporta.ImportaDaUI = True
            If Me.DoImportaQuotePersona(vSender, lImporta) Then
                Dim lForm As System.Windows.Forms.Form = Nothing
                ' When the sender is a control, its containing form is passed to RefreshControls.
                ' Otherwise Nothing is passed.
                If TypeOf vSender Is System.Windows.Forms.Control Then
                    lForm = CType(vSender, System.Windows.Forms.Control).FindForm
                End If
                FunzioniEStampeBralaTix.MainController.RefreshControls(Me.QuotePersona, vSender, True, True, lForm)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Appends a new element through QuotePersona.AggiungiNuovo, so the quota belongs to this
    ''' period's collection before its fields are set. It is not saved here, and callers persist it
    ''' or leave it pending.
    ''' </summary>
    Public Function AggiungiQuotaPersona(ByRef pQuotaPonteUI As CPonteQuotaUI, ByRef pDataInizio As Date, ByRef pDataFine As Date, ByRef pTipoRuolo As CCatalogo, ByRef pAnagrafica As CAnagrafica, ByRef pUI As CUnitàImmobiliare, ByRef pPercentuale As Double, pSaldoIniziale As Double, pUsaDateEsercizio As Boolean) As CQuotaPersona
        Dim lQuotaPonteUI As New CQuotaPersona
        Dim labc As CPerElement
        labc = Me.QuotePersona.AggiungiNuovo()
        Dim lAPonteQuot As CQuotaPersona = labc

        lAPonteQuot.DataInizio = pDataInizio
        lAPonteQuot.DataFine = pDataFine
        lAPonteQuot.LinkPonteUI = pQuotaPonteUI
        lAPonteQuot.LinkTipoRuolo = pTipoRuolo
        lAPonteQuot.LinkAnagrafica = pAnagrafica
        lAPonteQuot.LinkUI = pUI
        lAPonteQuot.Percentuale = pPercentuale
        lAPonteQuot.SaldoIniziale = pSaldoIniziale
        lAPonteQuot.UsaDateEsercizio = pUsaDateEsercizio

        AggiungiQuotaPersona = lAPonteQuot

    End Function

End Class
