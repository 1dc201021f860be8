' Assigns or removes the telematic address code for a set of condominiums the user picks, through
' a web scraping session. The parameterless EseguiAsync gathers the inputs interactively
' (administrator, condominiums with the service active, code) and hands them to the overload. The
' overload builds one fiscal subject per condominium, runs the remote update under a progress
' window that can cancel it, and shows the collected messages. CondominiInElaborazione is filled
' before the remote call so that GestisciEsitoWebScaping can match each returned result to its
' condominium. MostraAvanzamento and DelegatoAnnullamento are the progress and cancel callbacks,
' and they rely on fields that the overload sets just before starting.
Imports System.Threading
Imports GecoWebScraping.Classi

Public Class CImpostaIndirizzoTelematico
    Inherits CVirtualElement

    ''' <summary>
    ''' Condominiums sent in the current run. It is cleared at the start of each run and searched by
    ''' its CF field when results come back.
    ''' </summary>
    Public CondominiInElaborazione As New CPerCollection(GetType(CCondominio))

    ''' <summary>
    ''' The progress window and the cancellation source of the current run. The overload recreates
    ''' both before the remote call, so the callbacks below work only once a run has started.
    ''' </summary>
    Private mProgresso As CProgressoOperazione
    Private mCancellationTokenSource As CancellationTokenSource
    ''' <summary>
    ''' True while a run is active. The overload refuses to start a second run and resets the flag
    ''' when the run ends, whether the run succeeded, failed or stopped at the login check.
    ''' </summary>
    Public VerificaInCorso As Boolean

    ''' <summary>
    ''' Interactive entry. Any step that gives no result ends without starting the update: no active
    ''' condominium, no administrator chosen, invalid login, empty selection or a declined
    ''' confirmation.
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
                    ' Limits the selection list to condominiums whose service is active. For
                    ' example, if ListaValoriSeparati returns 3,7, the filter reads id in (3,7).
                    mFiltri.AggiungiFiltro("", "id", " in ", "(" & mCondominiConServizioAttivo.ListaValoriSeparati("Id") & ")")
                    Dim mCondominiDaElaborare As CPerCollection = SelezionaCondomini(, , True, , , mFiltri, , eTipoSceltaCollection.Amministratore_ADE_GestioneIndirizzoTelematico, , , , mProfessionistaADE)
                    If COLL_IsNotEmpty(mCondominiDaElaborare) Then
                        'Chiedo il codice SDI
                        Dim mfrmChiediTesto As New frmChiediTesto
                        Dim mTitolo As String = "IMPOSTAZIONE INDIRIZZO TELEMATICO"
                        Dim mStrDomanda = "Codice SDI da assegnare ai condomini selezionati" & vbCrLf
                        mStrDomanda &= "n.b. - lasciare vuoto per rimuovere il codice SDI attualmente associato al condominio"
                        Dim mCodiceSDI As String = mfrmChiediTesto.Mostra(mTitolo, "CODICE SDI",
                                                       mStrDomanda,
                                                       "", False, , GetSDI)
                        If mCodiceSDI = "" Then
                            'vuol dire che rimuove l'SDI
                            If MSMsgBox("Si conferma di voler rimuovere il codice SDI dai condomini selezionati?", , MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
                        Else
                            ' A length other than seven only asks for confirmation. For example, a
                            ' five-character code produces "lungo 5 caratteri", and the update
                            ' goes ahead if the user answers Yes.
                            If mCodiceSDI.Length <> 7 Then
                                If MSMsgBox("Il codice SDI da assegnare è lungo " & mCodiceSDI.Length & " caratteri, si desidera proseguire con l'operazione?", , MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
                            End If
                        End If

                        ' Calls the Async Sub overload without awaiting it, so control returns
                        ' here as soon as the overload reaches its first Await.
                        EseguiAsync(mProfessionistaADE, mCondominiDaElaborare, mCodiceSDI)
                    End If
                End If
            End If
        Else
            MSMsgBox("Nessun condominio con questo servizio attivo...")
        End If
    End Sub

    ''' <summary>
    ''' Callback for AggiornaLogConEsito_Old. It receives one subject result and fills the message
    ''' built for it, grouped by condominium name and carrying the condominium object. The lookup
    ''' works because each subject's cf_piva was set from the condominium's CodiceFiscale, and the
    ''' result's identificativoSoggetto is searched in the CF field.
    ''' </summary>
    Sub GestisciEsitoWebScaping(ByVal pEsito As GecoWebScraping.Classi.CEsitoSoggetto, ByRef pMessaggioDaAggiornare As CMessaggio)
        'aggiorno il log con il condominio
        Dim mCondominio As CCondominio = CondominiInElaborazione.TrovaIlPrimoDalValoreDelCampo("CF", pEsito.identificativoSoggetto)
        pMessaggioDaAggiornare.Gruppo = mCondominio.Nome
        Dim mStrMessaggio = pEsito.Descrizione
        ' Extra data in the result does not go into the message text; it only pauses an attached
        ' debugger.
        If Assigned(pEsito.datoAggiuntivo) Then
            If MainController.IsDebugging Then Debugger.Break()
        End If
        pMessaggioDaAggiornare.Oggetto = mCondominio
        pMessaggioDaAggiornare.Testo = mStrMessaggio
    End Sub

    ''' <summary>
    ''' Registered as the cancel action of the progress window. It cancels the token source that is
    ''' passed to the remote call.
    ''' </summary>
    Sub DelegatoAnnullamento()
        mCancellationTokenSource.Cancel()
    End Sub

    ''' <summary>
    ''' Progress callback. The Progress(Of T) object is constructed in the overload, so reports are
    ''' posted to the synchronization context that was current there, and the window is updated from
    ''' that context.
    ''' </summary>
    Sub MostraAvanzamento(ByVal x As CProgressoElaborazione)
        mProgresso.Aggiorna(x.NumeroElemento, "AGGIORNAMENTO INDIRIZZO TELEMATICO", x.MessaggioPersonalizzato)
        If Assigned(x.OggettoElaborato) Then
            If MainController.IsDebugging Then Debugger.Break()
        End If
    End Sub

    Public Async Sub EseguiAsync(pAmministratore As CAmministratore, pCondomini As CPerCollection, pCodiceSDI As String)
        Dim mMessaggi As New List(Of CMessaggio)
        Dim mTitolo = "AGGIORNAMENTO INDIRIZZO TELEMATICO"
        Dim mMessaggio As CMessaggio

        ' Blocks overlapping runs, because the Async Sub can be started again while an earlier run
        ' is still awaiting.
        If VerificaInCorso Then
            MSMsgBox("Prima di iniziare una nuova verifica è necessario attendere il completamento dell'operazione attualmente in corso...", , MsgBoxStyle.Exclamation)
        Else
            VerificaInCorso = True
            'recupero le prestazioni da fare
            Dim mServizio As CGestoreServizi_Principale_Condominiale = MainGestoreServizi.GetServizioPrincipale("ADEFT")
            ' The login is rebuilt and checked again here, this time collecting failures in
            ' mMessaggi so that they appear in the summary.
            Dim mLogin = MainGestoreGeCoWebScaping.InizializzaLogin(pAmministratore, mServizio)

            If MainGestoreGeCoWebScaping.IsLoginValida(mLogin, mMessaggi, "Verifica servizio") Then
                ' Cleared before filling, so lookups in GestisciEsitoWebScaping see only this
                ' run's condominiums.
                CondominiInElaborazione.Clear()
                Dim mSessione As CGestoreGeCoWebScaping_Sessione = MainGestoreGeCoWebScaping.GetSessione(mLogin)
                Dim mSoggetto As GecoWebScraping.Classi.CSoggettoFiscale = Nothing, mCondominio As CCondominio
                Dim mSoggettoDaElaborare As New List(Of GecoWebScraping.Classi.CSoggettoFiscale)
                For Each mCondominio In pCondomini
                    mSoggetto = New GecoWebScraping.Classi.CSoggettoFiscale
                    mSoggetto.cf_piva = mCondominio.CodiceFiscale

                    mSoggettoDaElaborare.Add(mSoggetto)

                    Me.CondominiInElaborazione.AggiungiNuovo(mCondominio)

                Next
                ' Only an empty input collection skips the remote call. The summary is still shown
                ' if the login check produced messages.
                If mSoggettoDaElaborare.Count > 0 Then
                    Try
                        'Lancio il processo
                        Dim mProgress = New Progress(Of CProgressoElaborazione)(AddressOf MostraAvanzamento)
                        'aggiorno la progress-bar
                        mCancellationTokenSource = New CancellationTokenSource
                        Dim mNumeroElementiTotali = mSoggettoDaElaborare.Count
                        ' The token source has to exist before Inizializza registers
                        ' DelegatoAnnullamento; otherwise cancelling would act on an earlier run's
                        ' source.
                        mProgresso = New CProgressoOperazione
                        ' Sets the range from 0 to the number of subjects in steps of 1.
                        ' MostraAvanzamento then moves the bar using each report's NumeroElemento.
                        mProgresso.Inizializza(True, 0, mNumeroElementiTotali, 1, True, AddressOf DelegatoAnnullamento, True)
                        mProgresso.Aggiorna(0, "")

                        ' Sends all subjects and the code in a single call. An empty pCodiceSDI is
                        ' passed through unchanged, which is the removal case confirmed in the
                        ' entry method.
                        Dim mEsito = Await mSessione.Form.SettaAssociazioneSDIAsync(mLogin.Utente, mLogin.Password, mLogin.PIN, mSoggettoDaElaborare, pCodiceSDI, mCancellationTokenSource,, , , mLogin.ModalitàAccesso, mLogin.SuggerisciMostraBrowser, GlobParametriComuniProgramma.AbilitaDebug, mProgress)
                        'aggiorno la collezione
                        MainGestoreGeCoWebScaping.AggiornaLogConEsito_Old(mEsito, mMessaggi, mTitolo, , 100, AddressOf GestisciEsitoWebScaping)
                        ' Closes the progress window on success. The Catch closes it too, after
                        ' checking that the window exists, because the exception may come before
                        ' it is created.
                        mProgresso.Termina()
                    Catch ex As Exception
                        If mProgresso IsNot Nothing Then mProgresso.Termina()
                        ' An error becomes two summary rows, a fixed heading and the exception
                        ' text, instead of propagating out of the Async Sub.
                        mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante la modifica dell'indirizzo telematico", mTitolo)
                        mMessaggi.Add(mMessaggio)
                        mMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, mTitolo)
                        mMessaggi.Add(mMessaggio)
                    End Try
                End If
            End If
            ' Reset after the Try, so the flag is cleared whether the update succeeded, failed or
            ' never started.
            VerificaInCorso = False
            If mMessaggi.Count > 0 Then
                'bisogna avverrire solo se c'è qualcosa da reimpostare
                Dim mfrmMessaggio = New frmMessaggio
                ' Every collected message is shown in a tabular form owned by the main form,
                ' successful results included.
                mfrmMessaggio.Carica(eTipoFrmMessaggio.tTabellare, mMessaggi, "RIEPILOGO", , "Dettagli del messaggio", "Dettagli", MainController.MainForm)
            End If
        End If
    End Sub
End Class
