' Checks which telematic address code each selected condominium currently has, through the same
' session flow the setter uses, and prepares a follow-up update. The parameterless EseguiAsync
' chooses the administrator and the condominiums, then calls the overload. The overload sends one
' fiscal subject per condominium, awaits the remote check under a cancellable progress window and
' builds the summary. GestisciEsitoWebScaping turns each result into a message and adds the
' condominium to CondominiACuiAggiornareSDI when the code is missing or differs from GetSDI. That
' collection and the administrator are then handed to the summary form together with
' VerificaIndirizzoTelematico_Aggiorna.
Imports System.Threading
Imports GecoWebScraping.Classi

Public Class CVerificaIndirizzoTelematico
    Inherits CVirtualElement

    ''' <summary>
    ''' Condominiums sent in the current run. They are looked up by CF when results return, and the
    ''' collection is cleared at the start of each run.
    ''' </summary>
    Public CondominiInElaborazione As New CPerCollection(GetType(CCondominio))
    ''' <summary>
    ''' Condominiums whose result calls for a new code. Only GestisciEsitoWebScaping fills this
    ''' collection, and it is then passed to the summary form.
    ''' </summary>
    Public CondominiACuiAggiornareSDI As New CPerCollection(GetType(CCondominio))

    Private mProgresso As CProgressoOperazione
    Private mCancellationTokenSource As CancellationTokenSource
    ''' <summary>
    ''' True while a run is active; the overload uses it to refuse overlapping runs.
    ''' </summary>
    Public VerificaInCorso As Boolean

    ''' <summary>
    ''' Interactive entry; an empty or refused step ends without a check. Unlike the setter, no code
    ''' is asked for, because the check only reads the current association.
    ''' </summary>
    Sub EseguiAsync()
        Dim mServizio As CGestoreServizi_Principale_Condominiale = MainGestoreServizi.GetServizioPrincipale("ADEFT")
        Dim mCondominiConServizioAttivo As CPerCollection = mServizio.GetCondominiConServizioAttivo
        If COLL_IsNotEmpty(mCondominiConServizioAttivo) Then
            Dim mProfessionistaADE = SelezionaAmministratore(, , eTipoSceltaCollection.Amministratore_ADE_GestioneIndirizzoTelematico)
            If AssignedAndSet(mProfessionistaADE) Then
                Dim mLogin = MainGestoreGeCoWebScaping.InizializzaLogin(mProfessionistaADE, mServizio)
                If MainGestoreGeCoWebScaping.IsLoginValida(mLogin, , "Verifica servizio") Then
                    Dim mFiltri As New CPerListaFiltriSql
                    ' Limits the selection to condominiums with the service active. For example,
                    ' if ListaValoriSeparati yields 3,7, the filter reads id in (3,7).
                    mFiltri.AggiungiFiltro("", "id", " in ", "(" & mCondominiConServizioAttivo.ListaValoriSeparati("Id") & ")")
                    Dim mCondominiDaElaborare As CPerCollection = SelezionaCondomini(, , True, , , mFiltri, , eTipoSceltaCollection.Condomini_VerificaDatiCatastali, , , , mProfessionistaADE)
                    If COLL_IsNotEmpty(mCondominiDaElaborare) Then
                        ' Not awaited, so the Async Sub overload returns here at its first Await.
                        EseguiAsync(mProfessionistaADE, mCondominiDaElaborare)
                    End If
                End If
            End If
        Else
            MSMsgBox("Nessun condominio con questo servizio attivo...")
        End If
    End Sub

    ''' <summary>
    ''' Callback for AggiornaLogConEsito_Old. It matches the result to its condominium by CF, since
    ''' cf_piva was set from CodiceFiscale. It then fills the message text and queues condominiums
    ''' that need the code set.
    ''' </summary>
    Sub GestisciEsitoWebScaping(ByVal pEsito As GecoWebScraping.Classi.CEsitoSoggetto, ByRef pMessaggioDaAggiornare As CMessaggio)
        'aggiorno il log con il condominio
        Dim mCondominio As CCondominio = CondominiInElaborazione.TrovaIlPrimoDalValoreDelCampo("CF", pEsito.identificativoSoggetto)
        pMessaggioDaAggiornare.Gruppo = mCondominio.Nome
        Dim mStrMessaggio = pEsito.Descrizione
        pMessaggioDaAggiornare.Oggetto = mCondominio
        ' The error code, not the description, decides whether the condominium needs an update.
        Dim mEsito = pEsito.codiceErrore
        Select Case mEsito
            ' No code is associated, so the condominium is queued and the text stays as the
            ' description.
            Case GecoWebScraping.Classi.TipoErroreEnum.NessunCodiceSDIAssociato
                'lo aggiungo alla collezione da elaborare
                CondominiACuiAggiornareSDI.AggiungiNuovo(mCondominio)
            Case GecoWebScraping.Classi.TipoErroreEnum.CodiceSDIAssociatoNonCoerente
                Dim mSDIAttuale As String = pEsito.datoAggiuntivo
                ' The comparison ignores case. For example, a current abc1234 against a GetSDI of
                ' ABC1234 counts as already correct and is not queued. Any other value is appended
                ' to the text and the condominium is queued.
                If mSDIAttuale.ToLower <> GetSDI.ToLower Then
                    mStrMessaggio = Txt_ConcatenaStringa(mStrMessaggio, "Codice SDI attualmente associato: " & mSDIAttuale, vbCrLf, True)
                    'lo aggiungo alla collezione da elaborare
                    CondominiACuiAggiornareSDI.AggiungiNuovo(mCondominio)
                Else
                    mStrMessaggio = Txt_ConcatenaStringa(mStrMessaggio, "Il condominio è già associato correttamente allo SDI di " & MainInstaller.Applicazione_GetNome, vbCrLf, True)
                End If
            Case Else
                ' Other outcomes are not queued; the enum name of the error code is appended so
                ' that the summary shows it.
                mStrMessaggio = Txt_ConcatenaStringa(mStrMessaggio, pEsito.codiceErrore.ToString, vbCrLf, True)
        End Select
        pMessaggioDaAggiornare.Testo = mStrMessaggio
    End Sub

    Sub DelegatoAnnullamento()
        ' Cancel action registered with the progress window; it cancels the token passed to the
        ' remote check.
        mCancellationTokenSource.Cancel()
    End Sub

    ''' <summary>
    ''' Progress callback, posted through Progress(Of T) to the context where the overload created
    ''' it.
    ''' </summary>
    Sub MostraAvanzamento(ByVal x As CProgressoElaborazione)
        mProgresso.Aggiorna(x.NumeroElemento, "VERIFICA INDIRIZZO TELEMATICO", x.MessaggioPersonalizzato)
        If Assigned(x.OggettoElaborato) Then
            If MainController.IsDebugging Then Debugger.Break()
        End If
    End Sub

    Public Async Sub EseguiAsync(pAmministratore As CAmministratore, pCondomini As CPerCollection)
        Dim mMessaggi As New List(Of CMessaggio)
        Dim mTitolo = "VERIFICA INDIRIZZO TELEMATICO"
        Dim mMessaggio As CMessaggio

        ' The Async Sub can be started again while a run is awaiting, and this check blocks the
        ' second start.
        If VerificaInCorso Then
            MSMsgBox("Prima di iniziare una nuova verifica è necessario attendere il completamento dell'operazione attualmente in corso...", , MsgBoxStyle.Exclamation)
        Else
            VerificaInCorso = True
            'recupero le prestazioni da fare
            Dim mServizio As CGestoreServizi_Principale_Condominiale = MainGestoreServizi.GetServizioPrincipale("ADEFT")
            Dim mLogin = MainGestoreGeCoWebScaping.InizializzaLogin(pAmministratore, mServizio)

            ' Failures are collected in mMessaggi, so an invalid login still reaches the summary
            ' below.
            If MainGestoreGeCoWebScaping.IsLoginValida(mLogin, mMessaggi, "Verifica servizio") Then
                ' Both collections are cleared only after a valid login, so a failed login leaves
                ' the previous run's queue as it was.
                CondominiInElaborazione.Clear()
                CondominiACuiAggiornareSDI.Clear()
                Dim mSessione As CGestoreGeCoWebScaping_Sessione = MainGestoreGeCoWebScaping.GetSessione(mLogin)
                Dim mSoggetto As GecoWebScraping.Classi.CSoggettoFiscale = Nothing, mCondominio As CCondominio
                Dim mSoggettoDaElaborare As New List(Of GecoWebScraping.Classi.CSoggettoFiscale)
                For Each mCondominio In pCondomini
                    mSoggetto = New GecoWebScraping.Classi.CSoggettoFiscale
                    mSoggetto.cf_piva = mCondominio.CodiceFiscale

                    mSoggettoDaElaborare.Add(mSoggetto)

                    Me.CondominiInElaborazione.AggiungiNuovo(mCondominio)

                Next
                If mSoggettoDaElaborare.Count > 0 Then
                    Try
                        'Lancio il processo
                        Dim mProgress = New Progress(Of CProgressoElaborazione)(AddressOf MostraAvanzamento)
                        'aggiorno la progress-bar
                        mCancellationTokenSource = New CancellationTokenSource
                        ' The token source already exists at this point, so DelegatoAnnullamento
                        ' registered below has a source to cancel.
                        Dim mNumeroElementiTotali = mSoggettoDaElaborare.Count
                        mProgresso = New CProgressoOperazione
                        ' Sets the range from 0 to the number of subjects in steps of 1, moved
                        ' later by each report's NumeroElemento.
                        mProgresso.Inizializza(True, 0, mNumeroElementiTotali, 1, True, AddressOf DelegatoAnnullamento, True)
                        mProgresso.Aggiorna(0, "")

                        ' Sends only the subjects, with no code, because this call reads the
                        ' current association.
                        Dim mEsito = Await mSessione.Form.OttieniStatoAssociazioneSDIAsync(mLogin.Utente, mLogin.Password, mLogin.PIN, mSoggettoDaElaborare, mCancellationTokenSource,, , , mLogin.ModalitàAccesso, mLogin.SuggerisciMostraBrowser, GlobParametriComuniProgramma.AbilitaDebug, mProgress)
                        'aggiorno la collezione
                        MainGestoreGeCoWebScaping.AggiornaLogConEsito_Old(mEsito, mMessaggi, mTitolo, , 100, AddressOf GestisciEsitoWebScaping)
                        mProgresso.Termina()
                    Catch ex As Exception
                        ' Closes the window only if one exists, then records a heading row and the
                        ' exception text instead of letting the error leave the Async Sub.
                        If Assigned(mProgresso) Then mProgresso.Termina()
                        mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante la verifica dell'indirizzo telematico", mTitolo)
                        mMessaggi.Add(mMessaggio)
                        mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, mTitolo)
                        mMessaggi.Add(mMessaggio)
                    End Try
                End If
            End If
            ' Reset after the Try, so the flag clears whether the check succeeded, failed or never
            ' started.
            VerificaInCorso = False
            If mMessaggi.Count > 0 Then
                'bisogna avverrire solo se c'è qualcosa da reimpostare
                Dim mDatoAzioneDopoModifica As New CImpostaIndirizzoTelematico_DatoAzioneDopoVerifica
                mDatoAzioneDopoModifica.CondominiDaElaborare = CondominiACuiAggiornareSDI
                mDatoAzioneDopoModifica.Amministratore = pAmministratore

                Dim mfrmMessaggio = New frmMessaggio
                ' VerificaIndirizzoTelematico_Aggiorna and mDatoAzioneDopoModifica are passed to
                ' the summary form together, so that action receives the queued condominiums and
                ' their administrator.
                mfrmMessaggio.Carica(eTipoFrmMessaggio.tTabellare, mMessaggi, "RIEPILOGO", , "Dettagli del messaggio", "Dettagli", MainController.MainForm, , , , , , , , , AddressOf VerificaIndirizzoTelematico_Aggiorna, mDatoAzioneDopoModifica)
            End If
        End If
    End Sub
End Class
