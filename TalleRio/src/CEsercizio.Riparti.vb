' Imports person shares into a fiscal year, checks them before the year is saved, and builds the
' budget and actual cost allocations for it. CreaQuotaPersona decides whether a bridged share
' overlaps a given period and clips its dates to fit. VerificaElemento runs VerificaQuotePersona,
' which can trigger ImportaQuotePersona and then checks each active unit and role against the
' year's shares. CreaRipartoPreventivo and CreaRipartoConsuntivo follow the same order of calls:
' set up a CRipartizioni, refresh the MainGarbage cache, load chapters and sub-chapters, add one
' amount per sub-chapter (or per period), call Ripartisci, and store the result in
' mRipartizionePreventivo or mRipartizioneRendiconto.
Imports GeCoInterfacceComuniAbstract

Partial Public Class CEsercizio
    Inherits CPerElement

#Region "VARIABILI DI ISTANZA"

#End Region

#Region "METODI PUBBLICI"

#Region "caricamento"

#Region "Importazione Quote Persona"
    ''' <summary>
    ''' Builds a share from the bridge's own Data_Inizio/Data_Fine fields, clipped against the
    ''' period pDataInizio..pDataFine, and returns Nothing when the bridge falls outside the period.
    ''' When a period bound equals its minimum or maximum (or the end is Nothing), that bound counts
    ''' as the default and does not clip. Example: bridge days 1–365, period days 60–180, neither
    ''' bound default: the share is created as days 60–180.
    ''' </summary>
    Private Function CreaQuotaPersona(ByRef pQuotaPonteUI As CPonteQuotaUI,
                                      ByRef pDataInizio As Date, ByRef pDataFine As Date,
                                      ByRef pPercentuale As Double,
                                      ByRef pTipoRuolo As CCatalogo, ByRef pUI As CUnitàImmobiliare, ByRef pAnagrafica As CAnagrafica,
                                      ByRef pDataMinima As Date, ByRef pDataMassima As Date,
                                      Optional ByVal pSaldoIniziale As Double = 0) As CQuotaPersona
        Dim vQuotaPersona As CQuotaPersona = Nothing
        Dim vDataInizioQP As Date
        Dim vDataFineQP As Date
        Dim vImportaConsiderata As Boolean = False
        ' A period that starts at pDataMinima is not a real start, so the bridge start is kept as
        ' it is rather than clipped.
        Dim vInizioDefault As Boolean = pDataInizio = pDataMinima
        ' A missing end is handled like the maximum end, so an open-ended period never clips the
        ' bridge end.
        Dim vFineDefault As Boolean = pDataFine = Nothing OrElse pDataFine = pDataMassima
        ' The start is read with GetControlValueValido and the end with GetControlValue, so the
        ' two fields go through different reads of the same bridge record.
        Dim vDataInizioPonteUI As Date = getCampo("Data_Inizio").GetControlValueValido(True, True)
        Dim vDataFinePonteUI As Date = getCampo("Data_Fine").GetControlValue(True)

        'Carico le date inizio e fine nelle variabili di appoggio per l'analisi
        vDataInizioQP = vDataInizioPonteUI
        vDataFineQP = vDataFinePonteUI

        ' Bridge starts on or before the period start: the three branches below handle an end
        ' before, inside or after the period.
        If vDataInizioQP <= pDataInizio Then
            ' Bridge ended before the period began; it is kept only when the period start is the
            ' default, and then keeps its own dates.
            If vDataFineQP < pDataInizio Then
                ' sottoperiodo in cui non è presente il condominio ma il DatiStorici ha dimensione sconosciuta !
                If vInizioDefault Then
                    vImportaConsiderata = True
                Else
                    'non deve essere ripresa questa quota persona
                End If
            ElseIf vDataFineQP <= pDataFine Then
                'il dato storico inizia prima dell'inizio condominio ma finisce all'interno del periodo
                vImportaConsiderata = True
                ' The period start wins over the earlier bridge start unless the period start is
                ' the default, in which case the bridge start stays.
                If Not vInizioDefault Then
                    'se non sono nel caso di default sostituisco per il filtro la data di inizio col valore originale proprietà che ha prevalenza 
                    vDataInizioQP = pDataInizio ' il Dati Storico diventa proprietà della precedente agenzia e quindi io non ne posso parlare
                End If
            Else    'vdatafineUI > pDatafineEs
                'il dato storico inizia prima dell'inizio condominio ma finisce oltre la fine della gestione condominio
                vImportaConsiderata = True
                ' Bridge covers the whole period; each bound is clipped separately, so a default
                ' end with a real start gives period start to bridge end.
                If Not vFineDefault Then
                    vDataFineQP = pDataFine 'sostituisco per il filtro la data di fine col valore originale proprietà che ha prevalenza 
                End If
                If Not vInizioDefault Then
                    'se non sono nel caso di default sostituisco per il filtro la data di inizio col valore originale proprietà che ha prevalenza 
                    vDataInizioQP = pDataInizio ' il Dati Storico diventa proprietà della precedente agenzia e quindi io non ne posso parlare
                End If
            End If
        ElseIf vDataFineQP >= pDataFine Then
            ' sottoperiodo in cui il nome è unchanged 
            If vDataInizioQP <= pDataFine Then
                'la proprietà inizia all'interno del periodo e prosegue nel successivo
                vImportaConsiderata = True
                ' Bridge starts inside the period and runs past it; only the end is clipped to the
                ' period end, and only when that end is not the default.
                If Not vFineDefault Then
                    'se non sono nel caso di default sostituisco per il filtro la data di fine col valore originale proprietà che ha prevalenza 
                    vDataFineQP = pDataFine
                End If
            ElseIf vFineDefault Then
                ' sottoperiodo in cui il nome è unchanged 
                vImportaConsiderata = True
            End If
        ElseIf pDataInizio <= vDataInizioQP And pDataFine >= vDataFineQP Then
            ' sottoperiodo in cui il nome è unchanged 
            vImportaConsiderata = True
        End If
        ' The last argument is True only when neither date was clipped, so the share still matches
        ' the bridge exactly.
        If vImportaConsiderata Then
            vQuotaPersona = Me.AggiungiQuotaPersona(pQuotaPonteUI,
                                                    vDataInizioQP, vDataFineQP,
                                                    pTipoRuolo, pAnagrafica, pUI, pPercentuale, pSaldoIniziale,
                                                    vDataInizioQP = vDataInizioPonteUI AndAlso vDataFineQP = vDataFinePonteUI)
        End If
        ' In debug sessions, stops when the created share ends up with an empty start or end date.
        If vImportaConsiderata Then
            If MainController.IsDebugging Then
                If vQuotaPersona.DataInizio = Nothing OrElse vQuotaPersona.DataFine = Nothing Then
                    'BREAK
                    System.Diagnostics.Debugger.Break()
                End If
            End If
        End If
        ' Nothing is returned when none of the branches marked the bridge for import.
        Return vQuotaPersona
    End Function
    ''' <summary>
    ''' Enables the sender procedure only for a year linked to a saved condominium (Id &gt; 0) that
    ''' has no shares yet or is itself unsaved. And/Or do not short-circuit, so every operand is
    ''' evaluated.
    ''' </summary>
    Public Sub ImportaQuotePersonaPossibile(vSender As Object)
        CType(vSender, CPerProcedura).fEnabled = CType(Me.LinkCondominio.Id > 0 And (Me.QuotePersona.Count = 0 Or Me.Id = 0), Boolean)
    End Sub
    ''' <summary>
    ''' Returns True only when all checks pass; the flag vTruccato collects every failure. With
    ''' pLog, messages are collected and, if pMostraLog is set, shown together in one detail window;
    ''' without pLog, the empty-share case shows a message box and the role loop stops at the first
    ''' failing role of a unit.
    ''' </summary>
    Public Function VerificaQuotePersona(ByVal vSender As Object,
                                         Optional ByRef pLog As List(Of CMessaggio) = Nothing,
                                         Optional ByVal pGruppoLog As String = "",
                                         Optional ByVal pMostraLog As Boolean = True) As Boolean
        Dim vOk As Boolean
        Dim vUnitàImmobiliari As New CPerCollection(False, Me, GestoreDb)
        Dim vQuotePersonaInterneEsercizio As New CPerCollection(False, Me, GestoreDb)
        Dim vQuotePersonaDallaScansioneUI As CPerCollection
        Dim vUI As CUnitàImmobiliare = Nothing
        Dim vQuotaPersona As CQuotaPersona
        Dim vTipiRuolo As CPerCollection
        Dim vTipoRuolo As CCatalogo
        Dim vQuotePersonaDallaUI As CPerCollection

        Dim vTruccato As Boolean = False
        Dim vMsg As String
        Dim vMessaggio As CMessaggio
        Dim vDataInizioEsercizio As Date = DataInizio
        Dim vDataFineEsercizio As Date = DataFine


        ' Default log group is the year's long name followed by the check label.
        If pGruppoLog = "" Then
            pGruppoLog = NomeEsteso & " - verifica unità immobiliari"
        End If

        ' Verifico se ho quote persona
        If Me.QuotePersona.Validi(True).Count = 0 Then
            ' With no valid shares, an import is tried first; the check fails only if the year is
            ' still empty after it.
            Me.ImportaQuotePersona(Me)
            If Me.QuotePersona.Validi(True).Count = 0 Then
                vMsg = "E' necessario indicare i nominativi (proprietari, inquilini, ecc.) presenti in questo esercizio..."
                If pLog IsNot Nothing Then
                    vMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, vMsg, pGruppoLog)
                    LOG_AggiungiMessaggio(pLog, vMessaggio)
                Else
                    MSMsgBox(vMsg, Me, MsgBoxStyle.Exclamation)
                End If
                ' The unit and role checks below are skipped once this is set.
                vTruccato = True
            End If
        Else
            For Each vQuotaPersona In Me.QuotePersona
                ' Shares marked to follow the year take the year's current start and end, so
                ' changes to the year dates reach them before the overlap step.
                If vQuotaPersona.UsaDateEsercizio Then
                    vQuotaPersona.DataInizio = vDataInizioEsercizio
                    vQuotaPersona.DataFine = vDataFineEsercizio
                End If
                ' Each share's dates are compared with the year's range, and the same two share
                ' dates are also passed as the routine's final two arguments.
                Data_GiorniSovrapposti(vQuotaPersona.DataInizio, vQuotaPersona.DataFine, vDataInizioEsercizio, vDataFineEsercizio,
                                       vQuotaPersona.DataInizio, vQuotaPersona.DataFine)
            Next
        End If
        If Not vTruccato Then
            ' Per verificare che tutte le persone a ruolo siano presenti anch'esse
            ' bisogna trovarle tutte
            Dim vCommittente As New CUnitàImmobiliari
            ' A unit collection holding only this year's condominium is used to list its units;
            ' the two False arguments ask for presence in the unit only, not detailed intervals.
            vCommittente.Condomini.AggiungiNuovo(Me.LinkCondominio)
            'non mi serve testo dettagliatamente gli intervalli ma solo la presenza in UI
            vUnitàImmobiliari = vCommittente.UnitàImmobiliari(False, False)
            ' Works on a copy of the valid shares, so removing matched shares below does not touch
            ' Me.QuotePersona.
            vQuotePersonaInterneEsercizio.AggiungiSottoCollezione(Me.QuotePersona.Validi(True), , , , True)
            ' Role types come from the global TipiRuoli collection, so every role is checked for
            ' every active unit.
            vTipiRuolo = MainDB().TrovaCollezioneGlobale("TipiRuoli")

            Dim Verificatore As New CVerificaCoerenzaDatiBilancio
            ' The balance coherence check is run with its unit/table filter on; a failure marks
            ' the result but does not stop the unit scan.
            Verificatore.Filtro_UI_Tabelle = True

            If Not Verificatore.VerificaCoerenzaDatiBilancio(pLog) Then
                vTruccato = True
            End If

            If Not Assigned(vUI) Then
                For Each vUI In vUnitàImmobiliari
                    If vUI.Attivo Then
                        ' Shares of this unit are found by matching the Id_UI field text, then
                        ' narrowed by role below.
                        vQuotePersonaDallaScansioneUI = vQuotePersonaInterneEsercizio.TrovaDalValoreDeiCampi("Id_UI = " & vUI.Id)
                        'dentro devono essere presenti tutti i nominativi che ho trovato tramite UI
                        For Each vTipoRuolo In vTipiRuolo
                            vQuotePersonaDallaUI = vQuotePersonaDallaScansioneUI.TrovaDalValoreDeiCampi("Id_Tipo_Ruolo = " & vTipoRuolo.Id)
                            ' Each role is checked for the unit with only the shares of that role
                            ' and unit, so a missing holder for a required role fails here.
                            If Not vUI.VerificaRuolo(vTipoRuolo, vQuotePersonaDallaUI, Me, True, pLog, pGruppoLog) Then
                                vTruccato = True
                                ' Without a log there is nowhere to collect more messages, so the
                                ' remaining roles of this unit are skipped; other units are still
                                ' scanned.
                                If pLog Is Nothing Then Exit For
                            End If
                        Next vTipoRuolo
                        ' Matched shares are removed only while no failure has been recorded, so
                        ' after the first failure later units keep theirs in the copy.
                        If Not vTruccato Then
                            For Each vQuotaPersona In vQuotePersonaDallaScansioneUI
                                vQuotePersonaInterneEsercizio.Remove(vQuotaPersona)
                            Next
                        End If
                    End If
                Next vUI
            Else
                If MainController.IsDebugging Then
                    'BREAK
                    System.Diagnostics.Debugger.Break()
                End If
            End If
        End If
        ' In every branch the result is Not vTruccato; the log case only adds the option of
        ' showing the collected messages.
        If pLog IsNot Nothing Then
            If vTruccato Then
                ' The detail window opens on the main form and lists all log messages under one
                ' title.
                If pMostraLog Then

                    Dim vFrmMsg As New frmMessaggio
                    vFrmMsg.Carica(eTipoFrmMessaggio.eFM_Dettagli, _
                                   pLog, _
                                   "VERIFICA DATI ESERCIZIO", "", _
                                   "Dettagli del messaggio", _
                                   "Dettagli", _
                                   MainController.MainForm, "", _
                                   False, False, _
                                   "---------------------" & vbCrLf)

                End If

                vOk = False
            Else
                vOk = True
            End If
        Else
            vOk = Not vTruccato
        End If

        Return vOk
    End Function
#End Region

    ''' <summary>
    ''' Passes only when the base check passes; for a CEsercizio sender it may also ask the user to
    ''' confirm a long new year or a failed share check, and a No answer leaves the function
    ''' returning False.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        Dim vOk As Boolean
        Dim vLog As New List(Of CMessaggio)
        If MyBase.VerificaElemento(vSender) Then
            If Assigned(vSender) Then
                If TypeOf vSender Is CEsercizio Then
                    ' The length prompt applies only to years not yet saved.
                    If Me.Id = 0 Then
                        ' The absolute day difference must exceed 365. Example: first to last day
                        ' of a leap year gives 365 and is accepted silently; one more day gives
                        ' 366 and asks.
                        If System.Math.Abs(DateDiff(DateInterval.Day, Me.DataInizio, Me.DataFine)) > 365 Then
                            If MSMsgBox("La durata dell'esercizio è superiore ad un anno, si conferma questa impostazione?",, _
                                        MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                                vOk = False
                                Exit Function
                            End If
                        End If
                    End If

                    ' A non-Nothing log is passed, so problems go to the detail window rather than
                    ' to separate message boxes, and the user can still choose to save.
                    If Not VerificaQuotePersona(vSender, vLog) Then
                        'BUG 0001030 - trovato problema inconsistenza UNITA e RUOLI
                        If MSMsgBox("Attenzione!" & vbCrLf & vbCrLf & _
                                  "Confermare il salvataggio dell'esercizio con questi errori potrebbe portare ad errore di calcolo nella ripartizione delle spese, " & _
                                  "si desidera salvare ugualmente l'esercizio?",, _
                                  MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                            vOk = False
                            Exit Function
                        End If

                    End If
                End If


            End If
            ' Reached when the user confirms, when the checks pass, or when the sender is not a
            ' CEsercizio.
            vOk = True
        Else
            vOk = False
        End If
        Return vOk
    End Function

#Region "lettura"

    ''' <summary>
    ''' Spreads each sub-chapter's budget amount through its allocation table over the sub-chapter
    ''' dates. A third of pValoreProgressoDaCoprire is spread evenly over the chapters while
    ''' reading; 66% of it goes to Ripartisci. Example: 300 with 4 chapters advances 24.75 per
    ''' chapter, then 198 to the allocation.
    ''' </summary>
    Public Function CreaRipartoPreventivo(Optional ByVal pTipoRaggruppamento As eTipoRaggruppamentoRipartizione = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona, _
                                 Optional ByVal pEvidenzia As eEvidenziaRipartizione = eEvidenziaRipartizione.eER_Capitolo, _
                                 Optional ByVal pScale As CPerCollection = Nothing, _
                                 Optional ByVal pIncludiMillesimiAllaData As Date = Nothing, _
                                 Optional ByRef pQuotePersona As CPerCollection = Nothing, _
                                 Optional ByVal pGruppoPersoneInterniComeGeCo2000 As Boolean = False, _
                                 Optional ByRef pProgressoOperazione As CProgressoOperazione = Nothing, _
                                 Optional ByVal pValoreProgressoDaCoprire As Integer = 0, _
                                 Optional ByVal pGruppoPersoneDettagli As Boolean = False) As CRipartizioni

        Dim vCapitolo As CCapitolo
        Dim vSottocapitolo As CSottocapitolo
        Dim vTabellaMillesimale As CTabellaMillesimale
        Dim vRipartizioni As New CRipartizioni
        Dim vIncMandF As Double = 0     'Ind.Progressivo
        Dim vIncInpC As Double = 0      'Ind.Progressivo
        Dim vCollEsercizio As CPerCollection

        ' These settings must be in place before amounts are added and Ripartisci is called.
        vRipartizioni.TipoRaggruppamento = pTipoRaggruppamento
        vRipartizioni.GruppoPersoneInterniComeGeCo2000 = pGruppoPersoneInterniComeGeCo2000
        vRipartizioni.Evidenzia = pEvidenzia
        vRipartizioni.IncludiMillesimiAllaData = pIncludiMillesimiAllaData
        vRipartizioni.GruppoPersoneConDettagli = pGruppoPersoneDettagli

        ' Only the given scales are copied in; sub-chapters not usable with them are skipped
        ' below.
        If Assigned(pScale) Then
            vRipartizioni.Scale.AggiungiSottoCollezione(pScale, , , , True)
        End If
        If Assigned(pQuotePersona) Then
            vRipartizioni.QuotePersona.AggiungiSottoCollezione(pQuotePersona, , , , True)
        End If

        ' The cache is filled for a one-item collection holding only this year; False selects the
        ' budget variant, where the actual-cost method passes True.
        vCollEsercizio = New CPerCollection(GetType(CEsercizio))
        vCollEsercizio.AggiungiNuovo(Me)

        ' The old cache is cleared first, so data from an earlier allocation is not mixed into
        ' this one.
        MainGarbage.Rimuovi()
        MainGarbage.CACHE_PerRiparto_DaEsercizi(vCollEsercizio, False)


        ' Chapters and sub-chapters are reloaded before the loop so the amounts and tables read
        ' are current.
        Me.Capitoli(True)
        Me.Sottocapitoli()
        For Each vCapitolo In Me.Capitoli(False)
            vCapitolo.Sottocapitoli.Carica(True)
        Next

        ' The Count > 0 guard also keeps the per-chapter progress share from dividing by zero.
        If Me.Capitoli(False).Count > 0 Then
            If Not pProgressoOperazione Is Nothing Then
                vIncInpC = pProgressoOperazione.ValoreAttuale
                vIncMandF = pValoreProgressoDaCoprire * 0.33 / Me.Capitoli(False).Count
            End If
            For Each vCapitolo In Me.Capitoli(False)
                If Not pProgressoOperazione Is Nothing Then
                    vIncInpC = vIncInpC + vIncMandF
                    pProgressoOperazione.Aggiorna(vIncInpC, , "Lettura importi preventivati " & vCapitolo.SysDescrizioneBreve)
                End If
                For Each vSottocapitolo In vCapitolo.Sottocapitoli
                    ' The chapter table is passed along only when the sub-chapter shares a start
                    ' or end with its chapter; otherwise Nothing is passed in that position.
                    If vSottocapitolo.DataInizio = vCapitolo.DataInizio OrElse vSottocapitolo.DataFine = vCapitolo.DataFine Then
                        vTabellaMillesimale = vCapitolo.LinkTabellaMillesimale
                    Else
                        vTabellaMillesimale = Nothing
                    End If
                    ' The sub-chapter's own dates go with its amount because the table can change
                    ' over time.
                    If vSottocapitolo.UsaConQuesteScale(vRipartizioni.Scale) Then
                        ' In questo caso la data inizio/fine del sottocapitolo deve essere passata al ripartitore 
                        ' perchè la tabella può variare nel tempo
                        If vSottocapitolo.ImportoPreventivo <> 0 Then


                            ' The choice decides how amounts are labelled: by chapter, by chapter
                            ' and sub-chapter, or with no label at all.
                            Select Case pEvidenzia
                                Case eEvidenziaRipartizione.eER_Capitolo
                                    vRipartizioni.AggiungiImportoDaRipartire(vSottocapitolo.ImportoPreventivo, vSottocapitolo.LinkTabellaMillesimale, vSottocapitolo.DataInizio, vSottocapitolo.DataFine, _
                                                                            vCapitolo.Nome, vTabellaMillesimale, vSottocapitolo.LinkCapitolo)
                                Case eEvidenziaRipartizione.eER_Sottocapitolo
                                    vRipartizioni.AggiungiImportoDaRipartire(vSottocapitolo.ImportoPreventivo, vSottocapitolo.LinkTabellaMillesimale, vSottocapitolo.DataInizio, vSottocapitolo.DataFine, _
                                                                            vCapitolo.Nome, vTabellaMillesimale, vSottocapitolo.LinkCapitolo, vSottocapitolo)
                                Case eEvidenziaRipartizione.eER_Tabella
                                    ' The table grouping adds no amount; in a debug session it
                                    ' stops here.
                                    System.Diagnostics.Debugger.Break()
                                ' Without grouping only the amount, table and dates are passed,
                                ' with an empty label.
                                Case eEvidenziaRipartizione.eER_Nessuno
                                    vRipartizioni.AggiungiImportoDaRipartire(vSottocapitolo.ImportoPreventivo, vSottocapitolo.LinkTabellaMillesimale, vSottocapitolo.DataInizio, vSottocapitolo.DataFine, _
                                                                                        "")
                            End Select
                        End If
                    End If
                Next
            Next

        End If


        ' The first argument is True, so the allocation is always run with it here, unlike the
        ' actual-cost method, which passes pMostraLog.
        vRipartizioni.Ripartisci(True, pProgressoOperazione, pValoreProgressoDaCoprire * 0.66)

        ' Kept on the instance as the current budget allocation as well as returned.
        mRipartizionePreventivo = vRipartizioni

        Return vRipartizioni
    End Function

    ''' <summary>
    ''' Same steps as the budget allocation, but amounts come from recorded costs between pDataI and
    ''' pDataF, optionally without VAT, and pCapitoli, when not empty, limits which chapters are
    ''' used. The timing lines write elapsed times for chapter checking and for the allocation.
    ''' </summary>
    Public Function CreaRipartoConsuntivo(Optional ByVal pTipoRaggruppamento As eTipoRaggruppamentoRipartizione = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona, _
                                          Optional ByVal pEvidenzia As eEvidenziaRipartizione = eEvidenziaRipartizione.eER_Capitolo, _
                                          Optional ByVal pScale As CPerCollection = Nothing, _
                                          Optional ByVal pIncludiMillesimiAllaData As Date = Nothing, _
                                          Optional ByVal pDataI As Date = #1/1/1800#, _
                                          Optional ByVal pDataF As Date = #12/31/9998#, _
                                          Optional ByVal pEscludiIVA As Boolean = False, _
                                          Optional ByRef pQuotePersona As CPerCollection = Nothing, _
                                          Optional ByVal pGruppoPersoneInterniComeGeCo2000 As Boolean = False, _
                                          Optional ByRef pProgressoOperazione As CProgressoOperazione = Nothing, _
                                          Optional ByVal pValoreProgressoDaCoprire As Integer = 0, _
                                          Optional ByVal pMostraLog As Boolean = True, _
                                          Optional ByVal pGruppoPersoneDettagli As Boolean = False, _
                                          Optional ByRef pCapitoli As CPerCollection = Nothing) As CRipartizioni

        Dim vRipartizioni As New CRipartizioni
        Dim vCapitolo As CCapitolo
        Dim vSottocapitolo As CSottocapitolo
        Dim vNonRipartemeLaSuaTabella As Boolean
        Dim vIncMandF As Double = 0
        Dim vIncInpC As Double = 0
        Dim vElencoCapitoliSenzaRendiconto As New List(Of String)

        vRipartizioni.TipoRaggruppamento = pTipoRaggruppamento
        vRipartizioni.Evidenzia = pEvidenzia
        vRipartizioni.GruppoPersoneInterniComeGeCo2000 = pGruppoPersoneInterniComeGeCo2000
        vRipartizioni.IncludiMillesimiAllaData = pIncludiMillesimiAllaData
        vRipartizioni.GruppoPersoneConDettagli = pGruppoPersoneDettagli

        If Assigned(pScale) Then
            vRipartizioni.Scale.AggiungiSottoCollezione(pScale, , , , True)
        End If

        If Assigned(pQuotePersona) Then
            vRipartizioni.QuotePersona.AggiungiSottoCollezione(pQuotePersona, , , , True)
        End If

        ' inserito il debug delle performance perchè sembra che la prima ripartizione sia sempre lenta
        Dim viDat As Date

        ' The start time is kept so Time_Intervallo can report how long chapter checking took.
        viDat = Now
        Console.WriteLine(vbCrLf & "Inizio ripartizione rendiconto")

        MainGarbage.Rimuovi()

        Dim vCollEsercizio = New CPerCollection(GetType(CEsercizio))
        vCollEsercizio.AggiungiNuovo(Me)

        ' True selects the actual-cost variant of the cache for this one year.
        MainGarbage.CACHE_PerRiparto_DaEsercizi(vCollEsercizio, True)


        ' The reload must happen after the cache refresh so chapters read from the new cache.
        Me.Capitoli(True)
        Me.Sottocapitoli()
        For Each vCapitolo In Me.Capitoli(False)
            vCapitolo.Sottocapitoli.Carica(True)
        Next

        If Me.Capitoli(False).Count > 0 Then
            If Not pProgressoOperazione Is Nothing Then
                vIncInpC = pProgressoOperazione.ValoreAttuale
                ' Same split as the budget: a third of the progress share is spread evenly over
                ' all chapters, including ones skipped by pCapitoli.
                vIncMandF = pValoreProgressoDaCoprire * 0.33 / Me.Capitoli(False).Count
            End If

            Dim vColRendicontoTotaleSottocapitolo As New CPerCollection(GetType(CTabellaMillesimale))

            Dim vTotRendSottocapitolo As CTotaleRendicontoSottocapitoloPerData

            Dim vDataI As Date
            Dim vDataF As Date

            ' Monthly reporting makes each period total carry its own dates instead of the
            ' sub-chapter dates.
            Dim vRendicontazioneMensile As Boolean = Me.IsRendicontoMensile

            For Each vCapitolo In Me.Capitoli(False)
                vNonRipartemeLaSuaTabella = False

                ' With pCapitoli empty or Nothing every chapter is used; otherwise only those it
                ' contains.
                If Not COLL_IsNotEmpty(pCapitoli) OrElse pCapitoli.Contains(vCapitolo) Then
                    Dim vRendicontoVerifica = vCapitolo.Rendiconto(True, pDataI, pDataF)
                    ' A chapter with no detail lines in the date range is not allocated; it is
                    ' only listed by Id, code and name.
                    If vRendicontoVerifica.Dettagli.Count = 0 Then
                        vNonRipartemeLaSuaTabella = True
                    End If
                    If Not pProgressoOperazione Is Nothing Then
                        vIncInpC = vIncInpC + vIncMandF
                        pProgressoOperazione.Aggiorna(vIncInpC, , "Calcolo spese " & vCapitolo.SysDescrizioneBreve)
                    End If
                    If Not vNonRipartemeLaSuaTabella Then
                        ' The sub-chapters are reloaded for this year before their totals are
                        ' read.
                        vCapitolo.Sottocapitoli.Ricarica(Me)
                        For Each vSottocapitolo In vCapitolo.Sottocapitoli
                            If Not pProgressoOperazione Is Nothing Then
                                pProgressoOperazione.Aggiorna(vIncInpC, , "Calcolo spese " & vSottocapitolo.SysDescrizioneBreve)
                            End If
                            If vSottocapitolo.UsaConQuesteScale(vRipartizioni.Scale) Then
                                ' Returns one total per period, monthly or whole, limited to
                                ' pDataI..pDataF and with VAT excluded on request.
                                vColRendicontoTotaleSottocapitolo = vSottocapitolo.TotaliImportiConsuntivo(vRendicontazioneMensile, pDataI, pDataF, pEscludiIVA)
                                For Each vTotRendSottocapitolo In vColRendicontoTotaleSottocapitolo
                                    ' Example: with monthly reporting a total for the third month
                                    ' is allocated over that month's dates; otherwise each total
                                    ' uses the sub-chapter's full dates.
                                    If vRendicontazioneMensile Then
                                        vDataI = vTotRendSottocapitolo.DataInizio
                                        vDataF = vTotRendSottocapitolo.DataFine
                                    Else
                                        vDataI = vSottocapitolo.DataInizio
                                        vDataF = vSottocapitolo.DataFine
                                    End If
                                    ' Zero totals are skipped unless they mark a period end, so
                                    ' closing entries are still passed to the allocation.
                                    If vTotRendSottocapitolo.Importo <> 0 OrElse vTotRendSottocapitolo.FinePeriodo Then

                                        Select Case pEvidenzia
                                            Case eEvidenziaRipartizione.eER_Capitolo
                                                ' Unlike the budget, the chapter table is always
                                                ' passed here, whatever the sub-chapter dates.
                                                vRipartizioni.AggiungiImportoDaRipartire(vTotRendSottocapitolo.Importo, vSottocapitolo.LinkTabellaMillesimale, vDataI, vDataF, _
                                                                    vCapitolo.Nome, vCapitolo.LinkTabellaMillesimale, vSottocapitolo.LinkCapitolo, Nothing, Nothing, _
                                                                    vTotRendSottocapitolo.FinePeriodo)
                                            Case eEvidenziaRipartizione.eER_Sottocapitolo
                                                vRipartizioni.AggiungiImportoDaRipartire(vTotRendSottocapitolo.Importo, vSottocapitolo.LinkTabellaMillesimale, vDataI, vDataF, _
                                                                    vCapitolo.Nome, vCapitolo.LinkTabellaMillesimale, vSottocapitolo.LinkCapitolo, vSottocapitolo, Nothing, _
                                                                    vTotRendSottocapitolo.FinePeriodo)
                                            ' As in the budget, the table grouping adds no amount
                                            ' and stops in a debug session.
                                            Case eEvidenziaRipartizione.eER_Tabella
                                                System.Diagnostics.Debugger.Break()
                                            Case eEvidenziaRipartizione.eER_Nessuno
                                                ' Without grouping no label or chapter data is
                                                ' passed, but the period-end marker still is.
                                                vRipartizioni.AggiungiImportoDaRipartire(vTotRendSottocapitolo.Importo, vSottocapitolo.LinkTabellaMillesimale, vDataI, vDataF, _
                                                                    "", Nothing, Nothing, Nothing, Nothing, _
                                                                    vTotRendSottocapitolo.FinePeriodo)
                                        End Select
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' The entry text is "(Id) code - name"; no cost is allocated for this
                        ' chapter.
                        vElencoCapitoliSenzaRendiconto.Add("(" & vCapitolo.Id & ") " & vCapitolo.Codice & " - " & vCapitolo.Nome)
                        'BUG 0001087
                        'non c'è neanche bisogno di autoimportare il rendiconto perchè il capitolo viene ignorato
                    End If
                End If
            Next
        End If


        Time_Intervallo(viDat, Now, "Verifica capitoli x ripartizione")

        viDat = Now

        ' For a year whose type value is "INI" the log is never shown; otherwise pMostraLog
        ' decides.
        vRipartizioni.Ripartisci(If(Me.LinkTipo.Valore = "INI", False, pMostraLog), pProgressoOperazione, pValoreProgressoDaCoprire * 0.66)

        Time_Intervallo(viDat, Now, "Ripartizione importi")

        ' Kept on the instance as the current actual-cost allocation as well as returned.
        mRipartizioneRendiconto = vRipartizioni

        Return vRipartizioni
    End Function

#End Region

#End Region


#End Region

End Class
