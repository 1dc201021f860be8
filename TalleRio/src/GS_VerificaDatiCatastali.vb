' Verifies the cadastral data of condominium units through a web-scraping session. The
' parameterless EseguiAsync has the user pick an administrator, the condominiums with the service
' active and their units, then hands them to the async overload. That overload checks each
' condominium's municipality, each unit's sheet, parcel and subaltern, and each owner's tax code.
' It builds one request per condominium holding one entry per owner share, then awaits the remote
' verification with progress and cancellation. The per-run collections let MostraAvanzamento and
' GestisciEsitoWebScaping map returned ids back to condominiums, shares and units.
Imports MailSenderLib
Imports TMaxLabCommon.CRestRequest
Imports Newtonsoft.Json
Imports GecoWebScraping
Imports GecoWebScraping.Classi
Imports System.Windows.Forms
Imports System.Threading

Public Class CGestoreServizi_VerificaDatiCatastali
    Inherits CGestoreServizi_Principale_Condominiale
    ''' <summary>
    ''' Set at the start of the async run and cleared after both Try blocks, so a second run is
    ''' refused while one is in progress.
    ''' </summary>
    Public VerificaInCorso As Boolean
    ''' <summary>
    ''' Rebuilt at each run with the condominiums that got a request; MostraAvanzamento looks them
    ''' up by id_condominio.
    ''' </summary>
    Dim mUltimaRichiesta_Condomini As CPerCollection
    ''' <summary>
    ''' Rebuilt at each run with every share sent to the service; the share Id is the id_richiesta
    ''' and identificativoSoggetto used by the callbacks to find it again.
    ''' </summary>
    Dim mUltimaRichiesta_PonteQuote As CPerCollection
    ''' <summary>
    ''' Filled by GestisciEsitoWebScaping with units reported as missing, each added once, and
    ''' handed to the summary dialog for the property-survey request.
    ''' </summary>
    Public UIPerRichiestaVisuraImmobile As CPerCollection
    ''' <summary>
    ''' Created only when at least one request is sent; MostraAvanzamento depends on it being set.
    ''' </summary>
    Dim mProgresso As CProgressoOperazione
    ''' <summary>
    ''' Created just before the remote call; DelegatoAnnullamento cancels it from the progress
    ''' dialog.
    ''' </summary>
    Dim mCancellationTokenSource As CancellationTokenSource

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        ' Makes the Dettagli detail list hold condominium-level entries of this service.
        CType(vSender, CPerCollDetails).TrovaDalNome("Dettagli").ClasseElementi = GetType(CGestoreServizi_VerificaDatiCatastali_Condominio)
    End Sub

    Public Sub EseguiAsync()
        Dim collCon As CPerCollection
        collCon = GetCondominiConServizioAttivo()
        If COLL_IsNotEmpty(collCon) Then

            'HO TROVATO I CONDOMINI CON QUESTO SERVIZIO... VA CHIESTO ALL'UTENTE COME PROCEDERE...
            Dim wAmmDefault As CAmministratore
            'SELEZIONA L'AMMINISTRATORE PER IL PROSSIMO ACCESSO (AMMINISTRATORE DEFAULT CON CUI INIZIALIZZARE LA PROCEDURA)
            wAmmDefault = SelezionaAmministratore(Nothing, Nothing, eTipoSceltaCollection.Amministratore_VerificaDatiCatastali)
            ' If no administrator is chosen the procedure ends without a message.
            If AssignedAndSet(wAmmDefault) Then
                'TROVA LE UI DEI CONDOMINI PASSATI... 
                Dim wLogin As CGestoreGeCoWebScaping_Login
                wLogin = MainGestoreGeCoWebScaping.InizializzaLogin(wAmmDefault, Me)
                ' The login is checked before the selections, so the units are chosen with the
                ' same administrator whose credentials will be used.
                If MainGestoreGeCoWebScaping.IsLoginValida(wLogin, , "Verifica servizio", , True) Then
                    Dim collCondDef As CPerCollection

                    '******** METTO QUI TUTTI I FILTRI NECESSARI ********
                    'filtro sui condomini passati
                    Dim wListaFiltri As New CPerListaFiltriSql
                    ' Builds an SQL "id in (...)" condition from the Id values of the condominiums
                    ' found, so only those can be selected.
                    wListaFiltri.AggiungiFiltro("", "id", " in ", "(" & collCon.ListaValoriSeparati("Id") & ")")
                    '*******************************************************************

                    collCondDef = SelezionaCondomini(Nothing, Nothing, True, False, Nothing, wListaFiltri, Nothing, eTipoSceltaCollection.Condomini_VerificaDatiCatastali, , , True, wAmmDefault)
                    If COLL_IsNotEmpty(collCondDef) Then
                        Dim collUI As CPerCollection
                        'SELEZIONA LE UI... LA SELEZIONE AVVERRA' UTILIZZANDO COME AMMINISTRATORE LO STESSO IL CUI LOGIN SARA' UTILIZZATO NELL'ACCESSO...
                        collUI = SelezionaUnitàImmobiliari(Nothing, Nothing, collCondDef, , True, , eTipoSceltaCollection.UI_VerificaDatiCatastali)
                        If COLL_IsNotEmpty(collUI) Then
                            ' The overload initialises and checks the login again before building
                            ' the requests.
                            EseguiAsync(wAmmDefault, collUI)
                        End If
                    End If
                End If
            End If
        Else
            ' Reached only when no condominium has this service active.
            MSMsgBox("Nessun condominio con questo servizio attivo...", , MsgBoxStyle.Exclamation)
        End If

    End Sub

    ''' <summary>
    ''' Callback for AggiornaLogConEsito_Old, run for each returned result: it finds the share by
    ''' identificativoSoggetto, writes the condominium name as group and a text made of unit code,
    ''' owner name and catastal percentage with two decimals, then links the message to the unit.
    ''' </summary>
    Public Sub GestisciEsitoWebScaping(ByVal pEsito As CEsitoSoggetto, ByRef pMessaggioDaAggiornare As CMessaggio)
        Dim wDatiPQ As CPonteQuotaUI
        wDatiPQ = mUltimaRichiesta_PonteQuote.TrovaConId(pEsito.identificativoSoggetto)
        Dim wCodice, wStampa As String
        Dim wCodiceCatastale As String
        wCodice = ""
        wDatiPQ.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(wCodice)
        pMessaggioDaAggiornare.Gruppo = wDatiPQ.LinkUI.LinkScala.LinkEdificio.LinkCondominio.Nome
        wStampa = wCodice & " - " & wDatiPQ.LinkAnagrafica.RagioneSociale _
                    & " (" & FunzioniGlobali.FormattaNumero(CType(wDatiPQ.PercentualeCatastale, Decimal), 2, True, True, ",") & "%)"
        ' When esito equals 10 the description follows on the same line after a colon; any other
        ' value puts it on a new line.
        If pEsito.esito = 10 Then
            wStampa &= ": " & pEsito.descrizione
        Else
            wStampa &= ControlChars.NewLine & pEsito.descrizione
        End If
        'AGGIUNGO GLI EVENTUALI DATI AGGIUNTIVI...
        If pEsito.datoAggiuntivo IsNot Nothing AndAlso TypeOf pEsito.datoAggiuntivo Is List(Of CRigaTabellaCatasto) Then
            Dim wListaRighe As List(Of CRigaTabellaCatasto)
            wListaRighe = CType(pEsito.datoAggiuntivo, List(Of CRigaTabellaCatasto))
            For Each wRiga As CRigaTabellaCatasto In wListaRighe
                wCodiceCatastale = ""
                If pEsito.codiceErrore <> TipoErroreEnum.VerificaDatiCatastali_UI_SubalternoNonEsistente AndAlso pEsito.codiceErrore <> TipoErroreEnum.VerificaDatiCatastali_UI_SubalternoPresenteMaNonACFPIndicato Then
                    wCodiceCatastale = ""
                End If
                wStampa = Txt_ConcatenaStringa(wStampa, wCodiceCatastale, ", ")
            Next
        End If

        pMessaggioDaAggiornare.Testo = wStampa
        pMessaggioDaAggiornare.Oggetto = wDatiPQ.LinkUI
        Dim wColl As New CPerCollection(GetType(CUnitàImmobiliare))
        ' A result saying the condominium or the unit does not exist marks the unit for a
        ' property-survey request; Contains stops duplicates when several owners of one unit get
        ' the same result.
        Select Case pEsito.codiceErrore
            Case TipoErroreEnum.VerificaDatiCatastali_Condominio_NonEsistente, TipoErroreEnum.VerificaDatiCatastali_UI_NonEsistente
                If UIPerRichiestaVisuraImmobile.Contains(wDatiPQ.LinkUI) = False Then
                    UIPerRichiestaVisuraImmobile.AggiungiNuovo(wDatiPQ.LinkUI)
                End If

        End Select
    End Sub
    ''' <summary>
    ''' Wired to the progress dialog's cancel action; the token was passed to the remote
    ''' verification.
    ''' </summary>
    Public Sub DelegatoAnnullamento()
        mCancellationTokenSource.Cancel()
    End Sub

    ''' <summary>
    ''' Progress callback: a condominium-level item shows "Cond. n/total - name", while a unit-level
    ''' item moves the bar to the element number and shows unit code and owner.
    ''' </summary>
    Public Sub MostraAvanzamento(pGeCoElaborazione As GecoWebScraping.Classi.CProgressoElaborazione)
        If TypeOf pGeCoElaborazione.OggettoElaborato Is CDatiCatastali_Richiesta Then
            Dim wDati As CDatiCatastali_Richiesta
            wDati = pGeCoElaborazione.OggettoElaborato
            Dim wCond As CCondominio
            wCond = mUltimaRichiesta_Condomini.TrovaConId(wDati.id_condominio)
            mProgresso.Aggiorna("(Cond. " & pGeCoElaborazione.NumeroElemento & "/" & pGeCoElaborazione.TotaleElementi & ") - " & wCond.Nome, " ")
        ElseIf TypeOf pGeCoElaborazione.OggettoElaborato Is CDatiCatastaliUI_Richiesta Then
            Dim wDati As CDatiCatastaliUI_Richiesta
            wDati = pGeCoElaborazione.OggettoElaborato
            Dim wDatiPQ As CPonteQuotaUI
            Dim wCodice As String
            wDatiPQ = mUltimaRichiesta_PonteQuote.TrovaConId(wDati.id_richiesta)
            wDatiPQ.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(wCodice)
            mProgresso.Aggiorna(pGeCoElaborazione.NumeroElemento, , wCodice & " - " & wDatiPQ.LinkAnagrafica.RagioneSociale)
        End If
    End Sub

    ''' <summary>
    ''' Being Async Sub, callers cannot await it; the end of the run is shown only by
    ''' VerificaInCorso going back to False and by the summary dialog.
    ''' </summary>
    Public Async Sub EseguiAsync(pAmministratore As CAmministratore,
                                 pUI As CPerCollection)
        Dim wMessaggi As New List(Of CMessaggio)
        Dim wMessaggio As CMessaggio
        Dim wLogin As CGestoreGeCoWebScaping_Login
        Dim wSessione As CGestoreGeCoWebScaping_Sessione
        Dim wVaTestoSingolaRisposta As String

        wVaTestoSingolaRisposta = ""
        If Me.VerificaInCorso Then
            MSMsgBox("Prima di iniziare una nuova verifica è necessario attendere il completamento della verifica attualmente in corso...", , MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Me.VerificaInCorso = True

        Try
        wLogin = MainGestoreGeCoWebScaping.InizializzaLogin(pAmministratore, Me)
        If MainGestoreGeCoWebScaping.IsLoginValida(wLogin, wMessaggi, "Verifica servizio", , True) Then

            wSessione = MainGestoreGeCoWebScaping.GetSessione(wLogin, True)

            'CREO LA RICHIESTA...
            Dim wRichiesta As CDatiCatastali_Richiesta = Nothing
            Dim wListaRichieste As New List(Of CDatiCatastali_Richiesta)

            ' Reset before building, so lookups by the callbacks and the survey list only see this
            ' run's data.
            Me.mUltimaRichiesta_Condomini = New CPerCollection(GetType(CCondominio))
            Me.mUltimaRichiesta_PonteQuote = New CPerCollection(GetType(CPonteQuotaUI))
            Me.UIPerRichiestaVisuraImmobile = New CPerCollection(GetType(CUnitàImmobiliare))


            Dim wUISenzaSubalterno, wMsgErrore As String

            wUISenzaSubalterno = ""
            wMsgErrore = ""

            MainGarbage.CACHE_Anagrafiche_DaUI(pUI)

            MainGarbage.CACHE_PonteQuoteUI_DaUI(pUI)

            Dim wCondominiPresenti As New CPerCollection(GetType(CCondominio))
            Dim wCondominiNonOk As New CPerCollection(GetType(CCondominio))

            ' First pass, once per distinct condominium: only the first address is read, and a
            ' municipality whose lookup gives an empty catastal code puts the condominium among
            ' the rejected ones with an error message.
            For Each wUI As CUnitàImmobiliare In pUI
                Dim wCond As CCondominio

                wCond = wUI.LinkScala.LinkEdificio.LinkCondominio
                If wCondominiPresenti.Contains(wCond) = False Then
                    wCondominiPresenti.AggiungiNuovo(wCond)

                    'VERIFICO SE NELL'INDIRIZZO DEL CONDOMINIO ESISTE IL COMUNE...
                    Dim wIndirizzoCond As CIndirizzo
                    wIndirizzoCond = wCond.Indirizzi.Item(0)
                    Dim wDatiComune As CFiscali_DatiComune
                    wDatiComune = MainGestoreFiscali.TrovaComune(wIndirizzoCond.Comune, wIndirizzoCond.Provincia, "", True)
                    If wDatiComune.CodiceCatastale = "" Then
                        wCondominiNonOk.AggiungiNuovo(wCond)
                        'SE IL COMUNE NON è VALIDO (ERRATO, SCONOSCIUTO O NON PRESENTE) LO STAMPO A VIDEO...
                        Dim wMsg As String
                        wMsg = wCond.Nome & ": comune """ & wIndirizzoCond.Comune & """ non valido"""
                        wMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, wMsg, "Condomini scartati", , False)
                        wMessaggio.Oggetto = wCond
                        LOG_AggiungiMessaggio(wMessaggi, wMessaggio, 999, StringSplitOptions.RemoveEmptyEntries)
                    End If

                End If
            Next

            ' Second pass: units of rejected condominiums are skipped with no further message,
            ' since the condominium was already reported.
            For Each wUI As CUnitàImmobiliare In pUI
                Dim wPresenteDatoDelCondominio As Boolean

                wPresenteDatoDelCondominio = False

                Dim wCond As CCondominio
                wCond = wUI.LinkScala.LinkEdificio.LinkCondominio

                If wCondominiNonOk.Contains(wCond) = False Then
                    ' Fills the unit label used as the first line of every warning about this
                    ' unit.
                    wUI.CalcolaCodiceEdificioCodiceScalaInternoNome(wUISenzaSubalterno)
                    wVaTestoSingolaRisposta = wUI.LinkScala.LinkEdificio.LinkCondominio.Nome

                    ' Sheet and parcel must both be non-blank; otherwise only the incomplete-data
                    ' warning is logged.
                    If wUI.GetFoglio.Trim <> "" AndAlso wUI.GetMappale.Trim <> "" Then
                        Dim wSub As String
                        wSub = wUI.Subalterno.Trim

                        ' A subaltern that trims to "" or "0" is rejected, e.g. " 0 " fails while
                        ' "12" goes on to the owners.
                        If wSub <> "" AndAlso wSub <> "0" Then

                            ' The loop uses the outer wRichiesta, so after Exit For it still
                            ' points to this condominium's request and the entries below are added
                            ' to it; when none matches, a new request is created.
                            For Each wRichiesta In wListaRichieste
                                If wRichiesta.id_condominio = wCond.Id Then
                                    wPresenteDatoDelCondominio = True
                                    Exit For
                                End If
                            Next
                            If wPresenteDatoDelCondominio = False Then
                                wRichiesta = New GecoWebScraping.Classi.CDatiCatastali_Richiesta
                                wRichiesta = New CDatiCatastali_Richiesta

                                wRichiesta.id_condominio = wCond.Id
                                wRichiesta.cf_condominio = wCond.CodiceFiscale
                                wListaRichieste.Add(wRichiesta)
                                Me.mUltimaRichiesta_Condomini.AggiungiNuovo(wCond)
                            End If

                            For Each wDatiPQ As CPonteQuotaUI In wUI.QuotePonte
                                ' Only current shares (no end date) with a non-zero catastal
                                ' percentage and role "PR" become entries.
                                If wDatiPQ.DataFine = Nothing AndAlso wDatiPQ.PercentualeCatastale <> 0 AndAlso wDatiPQ.LinkTipoRuolo.Valore = "PR" Then
                                    Dim wCF_IVA As String
                                    wCF_IVA = wDatiPQ.LinkAnagrafica.GetCF_IVA_PerFiscali

                                    ' An invalid tax code logs a warning for the unit and sends no
                                    ' entry for that owner.
                                    If FunzioniGlobali.ValidazioneCodiceFiscale(wCF_IVA, True, wMsgErrore) = True Then
                                        Dim wDatiUI As GecoWebScraping.Classi.CDatiCatastaliUI_Richiesta
                                        wDatiUI = New GecoWebScraping.Classi.CDatiCatastaliUI_Richiesta
                                        ' The share Id is the key by which progress and results
                                        ' are mapped back through mUltimaRichiesta_PonteQuote.
                                        wDatiUI.id_richiesta = wDatiPQ.Id
                                        wDatiUI.cf_proprietario = wCF_IVA
                                        wDatiUI.percentuale_proprieta = wDatiPQ.PercentualeCatastale
                                        wDatiUI.tipoUnita = wUI.LinkTipoCatastale.Valore
                                        wDatiUI.foglio = wUI.GetFoglio
                                        wDatiUI.particella = wUI.GetMappale
                                        wDatiUI.sub = wUI.Subalterno
                                        wDatiUI.sezione = wUI.GetSezione
                                        Dim wIndirizzoCond As CIndirizzo
                                        wIndirizzoCond = wCond.Indirizzi.Item(0)
                                        Dim wDatiComune As CFiscali_DatiComune
                                        ' The municipality is looked up again for each share; the
                                        ' first pass has already ensured this condominium's
                                        ' catastal code is not empty.
                                        wDatiComune = MainGestoreFiscali.TrovaComune(wIndirizzoCond.Comune, wIndirizzoCond.Provincia, "", True)
                                        wDatiUI.codice_catastale_comune = wDatiComune.CodiceCatastale
                                        wDatiUI.sigla_provincia = wDatiComune.Provincia

                                        wRichiesta.listaUI.Add(wDatiUI)
                                        ' Every entry sent adds its share here, so the count
                                        ' matches the number of unit-level progress steps.
                                        Me.mUltimaRichiesta_PonteQuote.AggiungiNuovo(wDatiPQ)
                                    Else
                                        wMessaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, "", wVaTestoSingolaRisposta, , False)
                                        Dim wMsg As String
                                        wMsg = wUISenzaSubalterno & ControlChars.NewLine _
                                        & wDatiPQ.LinkAnagrafica.RagioneSociale & ": C.F. non valido (valore attuale: " & wCF_IVA & ")"
                                        If wMsgErrore <> "" Then wMsg &= ControlChars.NewLine & wMsgErrore
                                        wMessaggio.Testo = wMsg
                                        wMessaggio.Oggetto = wUI
                                        LOG_AggiungiMessaggio(wMessaggi, wMessaggio, 999, StringSplitOptions.RemoveEmptyEntries)
                                    End If
                                End If
                            Next
                        Else
                            wMessaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, "", wVaTestoSingolaRisposta, , False)
                            Dim wMsg As String
                            wMsg = wUISenzaSubalterno & ControlChars.NewLine _
                                & "Subalterno non valido (valore attuale: " & wSub & ")"

                            wMessaggio.Testo = wMsg
                            wMessaggio.Oggetto = wUI
                            LOG_AggiungiMessaggio(wMessaggi, wMessaggio, 999, StringSplitOptions.RemoveEmptyEntries)
                        End If
                    Else
                        wMessaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, "", wVaTestoSingolaRisposta, , False)
                        Dim wMsg As String
                        wMsg = wUISenzaSubalterno & ControlChars.NewLine _
                            & "Dati catastali di questa unità sono incompleti (foglio/particella errati o mancanti)"

                        wMessaggio.Testo = wMsg
                        wMessaggio.Oggetto = wUI
                        LOG_AggiungiMessaggio(wMessaggi, wMessaggio, 999, StringSplitOptions.RemoveEmptyEntries)
                    End If
                End If
            Next

            'SE DEVO ESEGUIRE, ASPETTO IL RISULTATO...
            If wListaRichieste.Count > 0 Then
                Try
                    Dim wRifProgress As Progress(Of GecoWebScraping.Classi.CProgressoElaborazione)
                    ' Progress reports go to MostraAvanzamento through the context captured when
                    ' the Progress object is created.
                    wRifProgress = New Progress(Of CProgressoElaborazione)(AddressOf Me.MostraAvanzamento)
                    Me.mCancellationTokenSource = New CancellationTokenSource
                    Dim wTotUI As Integer
                    ' The bar's maximum is the number of owner entries across all requests,
                    ' matching NumeroElemento of the unit-level reports.
                    wTotUI = Me.mUltimaRichiesta_PonteQuote.Count
                    'qui va inizializzata la progressbar
                    Me.mProgresso = New CProgressoOperazione
                    Me.mProgresso.Inizializza(True, 0, wTotUI, 1, True, New CProgressoOperazione.DelegatoAnnullamentoProgressoOperazione(AddressOf Me.DelegatoAnnullamento),
                                              False, , ContentAlignment.MiddleCenter)
                    Me.mProgresso.Aggiorna(0)
                    Dim wEsito As CEsitoOperazione
                    wEsito = Await wSessione.Form.VerificaDatiCatastaliAsync(wLogin.Utente, wLogin.Password, wLogin.PIN, wLogin.CodiceSegretoIntermediario, wListaRichieste, Me.mCancellationTokenSource, "", "", False, wLogin.ModalitàAccesso, wLogin.SuggerisciMostraBrowser, FunzioniFrameWorkMS.GlobParametriComuniProgramma.AbilitaDebug, wRifProgress, 30)
                    ' Each result is logged, and GestisciEsitoWebScaping is called to add texts
                    ' and fill the survey list.
                    MainGestoreGeCoWebScaping.AggiornaLogConEsito_Old(wEsito, wMessaggi, wVaTestoSingolaRisposta, "", 100, AddressOf Me.GestisciEsitoWebScaping)

                    Me.mProgresso.Termina()
                Catch ex As Exception
                    wMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante la verifica dei dati catastali", wVaTestoSingolaRisposta, , False)
                    wMessaggi.Add(wMessaggio)
                    wMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, wVaTestoSingolaRisposta, , False)
                    wMessaggi.Add(wMessaggio)
                    If Me.mProgresso IsNot Nothing Then Me.mProgresso.Termina()
                End Try
            End If
        End If
        Catch exGen As Exception
            wMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, exGen.Message, wVaTestoSingolaRisposta, , False)
            wMessaggi.Add(wMessaggio)
        End Try

        ' Cleared after the Try so a failed run does not block the next one.
        Me.VerificaInCorso = False

        'RIEPILOGO DEI RISULTATI...
        If wMessaggi.Count > 0 Then
            Dim wfrmMessaggio As New frmMessaggio
            ' The summary also receives the survey list and the handler that requests property
            ' surveys for those units.
            wfrmMessaggio.Carica(0, wMessaggi, "RIEPILOGO", "", "Dettagli del messaggio", "Dettagli", MainController.MainForm, "", False, False, "", False, Nothing, Nothing, False, AddressOf VerificaDatiCatastali_RichiediVisuraImmobile, Me.UIPerRichiestaVisuraImmobile)

        End If

    End Sub

End Class

''' <summary>
''' Used as the element type of the Dettagli list set in DoLoadDetails; it has no members of its
''' own.
''' </summary>
Public Class CGestoreServizi_VerificaDatiCatastali_Condominio
    Inherits CGestoreServizi_Secondario_Condominiale

End Class
