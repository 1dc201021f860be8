Imports System.Threading
Imports GecoWebScraping.Classi
Imports GecoWebScraping.Classi.Dati

''' <summary>
''' Il lato programma della libreria di automazione dei portali (MainGestoreGeCoWebScaping):
''' prepara e verifica le credenziali dell'amministratore, apre le sessioni (browser della
''' libreria) con gli indirizzi dei portali delle impostazioni, riporta gli esiti nel log e offre
''' i lavori sui condomini (incarichi e stato della fatturazione elettronica).
''' </summary>
Public Class CGestoreGeCoWebScaping

    Public Const GRUPPO_LOG As String = "Portale Agenzia delle Entrate"

    Private mImpostazioni As CGestoreGeCoWebScaping_Impostazioni
    ''' <summary>
    ''' Intermediary secret codes typed in by the user, keyed by administrator Id. They live only as
    ''' long as this instance and are not written to the administrator record, so InizializzaLogin
    ''' can offer them again without asking.
    ''' </summary>
    Private mCodiciSegreti As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' AggiornaLogConEsito_Old calls this for each subject before adding that subject's row. The
    ''' message is passed ByRef, so the callback may change or replace it.
    ''' </summary>
    Public Delegate Sub GestisciEsitoSoggetto(pEsito As CEsitoSoggetto, ByRef pMessaggio As CMessaggio)

    Public ReadOnly Property Impostazioni As CGestoreGeCoWebScaping_Impostazioni
        Get
            ' Settings are loaded once, on first access, and kept for the life of this instance.
            ' Later changes to the saved parameters are not reread by it.
            If mImpostazioni Is Nothing Then
                mImpostazioni = New CGestoreGeCoWebScaping_Impostazioni
                mImpostazioni.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
            End If
            Return mImpostazioni
        End Get
    End Property

#Region "Accesso"

    ''' <summary>Le credenziali dell'amministratore (dati ADE salvati nella sua scheda) per il servizio.</summary>
    Public Function InizializzaLogin(pAmministratore As CAmministratore, pServizio As Object) As CGestoreGeCoWebScaping_Login
        Dim vLogin As New CGestoreGeCoWebScaping_Login
        vLogin.LinkAmministratore = pAmministratore
        vLogin.Servizio = pServizio
        ' Without an administrator the login keeps its empty defaults. IsLoginValida then rejects
        ' it as "Amministratore non indicato".
        If AssignedAndSet(pAmministratore) Then
            vLogin.Utente = pAmministratore.GetADE_Utente
            vLogin.Password = pAmministratore.GetADE_Password
            vLogin.PIN = pAmministratore.GetADE_PIN
            vLogin.TipoUtenza = pAmministratore.GetADE_TipoUtenza
            ' The SPID flag wins over the stored user type. ModalitàAccesso then yields SPID
            ' rather than Credenziali, and the browser is suggested because SPID needs the user's
            ' intervention.
            If pAmministratore.GetADE_AccediConSPID Then vLogin.TipoUtenza = TipologiaUtenza_Enum.SPID
            vLogin.SuggerisciMostraBrowser = (vLogin.TipoUtenza = TipologiaUtenza_Enum.SPID)
            ' A missing key leaves CodiceSegretoIntermediario as Nothing, because the property is
            ' passed by reference and written back. The next line restores the empty string that
            ' IsLoginValida compares against.
            mCodiciSegreti.TryGetValue(pAmministratore.Id, vLogin.CodiceSegretoIntermediario)
            If vLogin.CodiceSegretoIntermediario Is Nothing Then vLogin.CodiceSegretoIntermediario = ""
        End If
        Return vLogin
    End Function

    ''' <summary>
    ''' Le credenziali bastano per accedere (utente, password e PIN, tranne con SPID); con
    ''' pChiediCodiceSegreto il codice segreto dell'intermediario viene chiesto se manca. Il
    ''' servizio dell'accesso deve essere usabile su questa postazione. I motivi vanno in pLog
    ''' (o in un messaggio se pLog manca).
    ''' </summary>
    Public Function IsLoginValida(pLogin As CGestoreGeCoWebScaping_Login, Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional pGruppoLog As String = "", Optional pMostraMessaggio As Boolean = True, Optional pChiediCodiceSegreto As Boolean = False) As Boolean
        Dim vErrori As New List(Of String)
        If pLogin Is Nothing OrElse Not AssignedAndSet(pLogin.LinkAmministratore) Then
            vErrori.Add("Amministratore non indicato")
        Else
            ' A principal service is used as is. Any other object gives Nothing here and skips the
            ' workstation check, unless it is a secondary service.
            Dim vServizio As CGestoreServizi_Principale = TryCast(pLogin.Servizio, CGestoreServizi_Principale)
            ' A condominium's record of the service (the tax drawer's) is checked as its service.
            If TypeOf pLogin.Servizio Is CGestoreServizi_Secondario Then vServizio = CType(pLogin.Servizio, CGestoreServizi_Secondario).GetServizioPrincipale()
            ' An unusable service returns False at once without adding anything to pLog. Any
            ' notice comes from the workstation check itself, according to pMostraMessaggio.
            If vServizio IsNot Nothing AndAlso Not MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, vServizio.GetCodiceServizio(), pMostraMessaggio) Then
                Return False
            End If
            ' User, password and PIN are required only for credential login. With SPID or
            ' BancoPostaOnline access none of them is checked.
            If pLogin.ModalitàAccesso = TipoLoginEnum.Credenziali Then
                If pLogin.Utente = "" Then vErrori.Add("Utente del portale non indicato")
                If pLogin.Password = "" Then vErrori.Add("Password del portale non indicata")
                If pLogin.PIN = "" Then vErrori.Add("PIN del portale non indicato")
            End If
            ' The code is asked for only when nothing else is missing, so the user is not prompted
            ' for a login that fails anyway. An empty answer counts as an error.
            If vErrori.Count = 0 AndAlso pChiediCodiceSegreto AndAlso pLogin.CodiceSegretoIntermediario = "" Then
                Dim vFrm As New frmChiediTesto
                Dim sCodice As String = vFrm.Mostra("PORTALE AGENZIA DELLE ENTRATE", "Codice segreto", "Codice segreto dell'intermediario di " & pLogin.LinkAmministratore.LinkAnagrafica.RagioneSociale)
                If sCodice = "" Then
                    vErrori.Add("Codice segreto dell'intermediario non indicato")
                Else
                    pLogin.CodiceSegretoIntermediario = sCodice
                    ' Stored by administrator Id, so later InizializzaLogin calls for the same
                    ' administrator start with this code and do not prompt again.
                    mCodiciSegreti(pLogin.LinkAmministratore.Id) = sCodice
                End If
            End If
        End If
        If vErrori.Count = 0 Then Return True

        Dim sAmm As String = If(pLogin IsNot Nothing AndAlso AssignedAndSet(pLogin.LinkAmministratore), pLogin.LinkAmministratore.LinkAnagrafica.RagioneSociale, "")
        ' With a log, each error becomes its own error row and no box is shown. Only without a log
        ' does pMostraMessaggio show all errors together in one box.
        If pLog IsNot Nothing Then
            For Each sErrore As String In vErrori
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, Txt_ConcatenaStringa(sAmm, sErrore, ": ", False), pGruppoLog, "", False))
            Next
        ElseIf pMostraMessaggio Then
            MSMsgBox(Txt_ConcatenaStringa(sAmm, String.Join(vbNewLine, vErrori), vbNewLine & vbNewLine, False) & vbNewLine & vbNewLine & "Indicare i dati di accesso nella scheda dell'amministratore.", , MsgBoxStyle.Exclamation)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Una sessione (browser della libreria) per le credenziali; gli indirizzi dei portali sono
    ''' quelli delle impostazioni.
    ''' </summary>
    Public Function GetSessione(pLogin As CGestoreGeCoWebScaping_Login, Optional pMostraBrowser As Boolean = False) As CGestoreGeCoWebScaping_Sessione
        ' The portal addresses and debug flag are set on CIstanzaScraping itself, not on the
        ' session, before the session is built. Every session made afterwards therefore shares the
        ' latest values.
        CIstanzaScraping.IndirizzoPortaleAdE = Impostazioni.URL_PortaleAdE
        CIstanzaScraping.IndirizzoPortaleBancoPosta = Impostazioni.URL_PortaleBancoPosta
        CIstanzaScraping.modalitaDebug = GlobParametriComuniProgramma.AbilitaDebug
        ' Passing pMostraBrowser as True forces SuggerisciMostraBrowser on the login inside the
        ' session constructor. False leaves the login's own value.
        Return New CGestoreGeCoWebScaping_Sessione(pLogin, pMostraBrowser)
    End Function

#End Region

#Region "Esiti"

    ''' <summary>
    ''' Errore gives the error icon, Completata and ok give the OK icon, and every other value gives
    ''' the warning icon.
    ''' </summary>
    Private Shared Function IconaEsito(pEsito As EsitoOperazioneEnum) As Image
        Select Case pEsito
            Case EsitoOperazioneEnum.errore
                Return My.Resources.Lvw_Errore16
            Case EsitoOperazioneEnum.Completata, EsitoOperazioneEnum.ok
                Return My.Resources.Lvw_Ok16
            Case Else
                Return My.Resources.Lvw_Warning16
        End Select
    End Function

    ''' <summary>
    ''' Riporta un esito nel log: una riga per l'esito generale (se ha una descrizione) e una per
    ''' soggetto; pGestore può completare la riga di ogni soggetto. I testi sono tagliati a
    ''' pNumeroMassimoCaratteri.
    ''' </summary>
    Public Sub AggiornaLogConEsito_Old(pEsito As CEsitoOperazione, ByRef pLog As List(Of CMessaggio), pGruppoLog As String, Optional pPrefisso As String = "", Optional pNumeroMassimoCaratteri As Integer = 100, Optional pGestore As GestisciEsitoSoggetto = Nothing)
        ' pLog is ByRef, so a Nothing list is replaced here and handed back to the caller.
        ' AggiornaLogConEsito relies on this.
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        ' No outcome at all gives one error row and nothing else.
        If pEsito Is Nothing Then
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, Txt_ConcatenaStringa(pPrefisso, "nessuna risposta dal portale", " ", False), pGruppoLog, "", False))
            Exit Sub
        End If
        ' The general row is added only when the outcome has a description. Subject rows follow
        ' even when it has none.
        If pEsito.descrizione <> "" Then
            Dim vMsg As New CMessaggio(IconaEsito(pEsito.esito), Txt_ConcatenaStringa(pPrefisso, pEsito.descrizione, " ", False), pGruppoLog, "", False)
            LOG_AggiungiMessaggio(pLog, vMsg, pNumeroMassimoCaratteri)
        End If
        For Each vSoggetto As CEsitoSoggetto In pEsito.listaEsitiSoggetti
            Dim vMsg As New CMessaggio(IconaEsito(vSoggetto.esito), Txt_ConcatenaStringa(vSoggetto.identificativoSoggetto, vSoggetto.descrizione, " - ", False), pGruppoLog, "", False)
            ' The callback runs before the row is added, so whatever it changes in vMsg is what
            ' lands in the log.
            If pGestore IsNot Nothing Then pGestore(vSoggetto, vMsg)
            LOG_AggiungiMessaggio(pLog, vMsg, pNumeroMassimoCaratteri)
        Next
    End Sub

    ''' <summary>
    ''' Come AggiornaLogConEsito_Old, con il file prodotto (se c'è) nel gruppo del messaggio.
    ''' </summary>
    Public Sub AggiornaLogConEsito(pEsito As CEsitoOperazione, pGestore As GestisciEsitoSoggetto, ByRef pLog As List(Of CMessaggio), pGruppoLog As String, pPrefisso As String, pNumeroMassimoCaratteri As Integer)
        ' pLog is passed on by reference, so after this call it always holds a list for the Add
        ' below, even if the caller passed Nothing.
        AggiornaLogConEsito_Old(pEsito, pLog, pGruppoLog, pPrefisso, pNumeroMassimoCaratteri, pGestore)
        ' The file row comes last, after the general and subject rows, and only when the outcome
        ' names a produced file.
        If pEsito IsNot Nothing AndAlso pEsito.fileProdotto <> "" Then
            pLog.Add(New CMessaggio(My.Resources.Lvw_Info16, "File prodotto: " & pEsito.fileProdotto, pGruppoLog, "", False))
        End If
    End Sub

#End Region

#Region "Lavori sui condomini"

    Private Function GetCondominiADE(pAmministratore As CAmministratore) As CPerCollection
        Dim vServizio As CGestoreServizi_Principale_Condominiale = MainGestoreServizi.GetServizioPrincipale_Condominiale("ADEFT")
        Dim vAttivi As CPerCollection = vServizio.GetCondominiConServizioAttivo
        ' With no active condominium the user is told so and Nothing is returned. Every caller
        ' checks for an empty collection and stops.
        If Not COLL_IsNotEmpty(vAttivi) Then
            MSMsgBox("Nessun condominio con il servizio attivo", , MsgBoxStyle.Information)
            Return Nothing
        End If
        Dim vFiltri As New CPerListaFiltriSql
        ' Limits the selection to the active condominiums by putting their Ids inside an in (...)
        ' condition.
        vFiltri.AggiungiFiltro("", "id", " in ", "(" & vAttivi.ListaValoriSeparati("Id") & ")")
        Return SelezionaCondomini(, , True, , , vFiltri, , eTipoSceltaCollection.Amministratore_ADE_GestioneIndirizzoTelematico, , , , pAmministratore)
    End Function

    Private Sub MostraLog(pLog As List(Of CMessaggio), pTitolo As String)
        ' An empty log shows no window at all.
        If pLog.Count = 0 Then Exit Sub
        Dim vFrm As New frmMessaggio
        vFrm.Carica(eTipoFrmMessaggio.tTabellare, pLog, pTitolo, , "Dettagli del messaggio", "Dettagli", MainController.MainForm)
    End Sub

    ''' <summary>
    ''' Lo stato dell'indirizzo telematico (SDI) dei condomini scelti sul portale; con
    ''' pSoloNonPresenti mostra solo quelli non associati all'amministratore.
    ''' </summary>
    Private Async Function VerificaStatoCondomini(pAmministratore As CAmministratore, pTitolo As String, pSoloNonPresenti As Boolean) As Task
        Dim vServizio As CGestoreServizi_Principale_Condominiale = MainGestoreServizi.GetServizioPrincipale_Condominiale("ADEFT")
        Dim vLog As New List(Of CMessaggio)
        Dim vLogin As CGestoreGeCoWebScaping_Login = InizializzaLogin(pAmministratore, vServizio)
        ' Credentials are checked before the user picks condominiums, so invalid access data end
        ' the job before any selection dialog appears.
        If Not IsLoginValida(vLogin, , pTitolo) Then Exit Function
        Dim vCondomini As CPerCollection = GetCondominiADE(pAmministratore)
        If Not COLL_IsNotEmpty(vCondomini) Then Exit Function
        Dim vSoggetti As New List(Of CSoggettoFiscale)
        For Each vCondominio As CCondominio In vCondomini
            ' Only each condominium's tax code is sent to the portal.
            vSoggetti.Add(New CSoggettoFiscale With {.cf_piva = vCondominio.CodiceFiscale})
        Next
        Try
            Dim vSessione As CGestoreGeCoWebScaping_Sessione = GetSessione(vLogin)
            Dim vEsito As CEsitoOperazione = Await vSessione.Form.OttieniStatoAssociazioneSDIAsync(vLogin.Utente, vLogin.Password, vLogin.PIN, vSoggetti, New CancellationTokenSource,,,, vLogin.ModalitàAccesso, vLogin.SuggerisciMostraBrowser, GlobParametriComuniProgramma.AbilitaDebug)
            ' Keeping only error outcomes leaves the condominiums not associated with the
            ' administrator. The general description row is still logged.
            If pSoloNonPresenti AndAlso vEsito IsNot Nothing Then
                vEsito.listaEsitiSoggetti.RemoveAll(Function(x) x.esito <> EsitoOperazioneEnum.errore)
            End If
            AggiornaLogConEsito_Old(vEsito, vLog, pTitolo)
            ' After the filter, an empty list means every chosen condominium is associated, which
            ' gets a single OK row.
            If pSoloNonPresenti AndAlso vEsito IsNot Nothing AndAlso vEsito.listaEsitiSoggetti.Count = 0 Then
                vLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, "Tutti i condomini scelti risultano associati all'amministratore", pTitolo, "", False))
            End If
        Catch ex As Exception
            ' Any failure, from building the session to the portal call, becomes an error row, so
            ' the log window still appears.
            vLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pTitolo, "", False))
        End Try
        MostraLog(vLog, pTitolo)
    End Function

    ''' <summary>
    ''' Async Sub, so callers get control back at once. They cannot await it or read a result; the
    ''' outcome is seen only in the log window.
    ''' </summary>
    Public Async Sub VerificaCondominiPresentiSuSitoADE(pAmministratore As CAmministratore, pSoloNonPresenti As Boolean)
        Await VerificaStatoCondomini(pAmministratore, "VERIFICA CONDOMINI SU SITO A.D.E.", pSoloNonPresenti)
    End Sub

    Public Async Sub VerificaStatoFatturazioneElettronicaSuSitoADE(pAmministratore As CAmministratore)
        Const cTitolo As String = "STATO FATTURAZIONE ELETTRONICA CONDOMINI"
        Dim vServizio As CGestoreServizi_Principale_Condominiale = MainGestoreServizi.GetServizioPrincipale_Condominiale("ADEFT")
        Dim vLogin As CGestoreGeCoWebScaping_Login = InizializzaLogin(pAmministratore, vServizio)
        ' Same order as VerificaStatoCondomini: credentials first, then the condominium choice. A
        ' failure in either ends the job with only its own message.
        If Not IsLoginValida(vLogin, , cTitolo) Then Exit Sub
        Dim vCondomini As CPerCollection = GetCondominiADE(pAmministratore)
        If Not COLL_IsNotEmpty(vCondomini) Then Exit Sub
        ' VerificaAdesioneCondomini builds the log and this line shows it, so an empty result
        ' opens no window.
        MostraLog(Await VerificaAdesioneCondomini(vLogin, vCondomini, cTitolo), cTitolo)
    End Sub

    ''' <summary>
    ''' Lo stato dell'adesione dei condomini al servizio di consultazione delle fatture elettroniche, letto sul portale
    ''' dalla libreria (OttieniFattureXML in sola verifica, dalle pagine degli incaricati che lo mostrano): aderito, in
    ''' elaborazione o mancante, una riga per condominio.
    ''' </summary>
    Friend Async Function VerificaAdesioneCondomini(pLogin As CGestoreGeCoWebScaping_Login, pCondomini As CPerCollection, pTitolo As String) As Task(Of List(Of CMessaggio))
        Dim vLog As New List(Of CMessaggio)
        Dim vSoggetti As New List(Of CSoggettoFiscale)
        For Each vCondominio As CCondominio In pCondomini
            ' Each condominium goes in as a subject accessed as Incaricato, alongside its tax
            ' code.
            vSoggetti.Add(New CSoggettoFiscale With {.cf_piva = vCondominio.CodiceFiscale, .accedi_comeEnum = AccediCome_Enum.Incaricato})
        Next
        Try
            ' Each call builds a new session browser through GetSessione, which also sets the
            ' portal addresses.
            Dim vGestore As New CGestoreFatture(GetSessione(pLogin).Form)
            ' The tax codes go in twice, as a plain list and inside vSoggetti. No date range is
            ' given, and pVerificaCondomini True limits the call to the check.
            Dim vEsito As CEsitoOperazione = Await vGestore.OttieniFattureXML(pLogin.Utente, pLogin.Password, pLogin.PIN, Nothing, Nothing, vSoggetti.Select(Function(s) s.cf_piva).ToList,
                                                                              New List(Of String), New List(Of String), CancellationToken.None, "", "", False,
                                                                              pMostraBrowser:=pLogin.SuggerisciMostraBrowser, pVerificaCondomini:=True, pTipologiaUtente:="CAF", pListaSoggettiFiscali:=vSoggetti)
            AggiornaLogConEsito_Old(vEsito, vLog, pTitolo)
        Catch ex As Exception
            vLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pTitolo, "", False))
        End Try
        ' The log is returned rather than shown, so the caller decides when to display it.
        ' Failures are already in it as rows.
        Return vLog
    End Function

    ''' <summary>
    ''' Chiede sul portale le deleghe (incarichi) dei condomini scelti per l'amministratore scelto.
    ''' </summary>
    Public Async Sub AssociaCondomini()
        Const cTitolo As String = "ASSOCIAZIONE CONDOMINI SU SITO A.D.E."
        ' Here the user chooses the administrator, unlike the other jobs, which receive it. Making
        ' no choice ends the job.
        Dim vAmministratore As CAmministratore = SelezionaAmministratore(, , eTipoSceltaCollection.Amministratore_ADE_Incarica)
        If Not AssignedAndSet(vAmministratore) Then Exit Sub
        Dim vServizio As CGestoreServizi_Principale_Condominiale = MainGestoreServizi.GetServizioPrincipale_Condominiale("ADEFT")
        Dim vLogin As CGestoreGeCoWebScaping_Login = InizializzaLogin(vAmministratore, vServizio)
        ' Only this job passes pChiediCodiceSegreto as True, because the delegation requests carry
        ' the intermediary secret code. A code typed now is kept for later logins of the same
        ' administrator.
        If Not IsLoginValida(vLogin, , cTitolo, True, True) Then Exit Sub
        Dim vCondomini As CPerCollection = GetCondominiADE(vAmministratore)
        If Not COLL_IsNotEmpty(vCondomini) Then Exit Sub
        Dim vRichieste As New List(Of CRichiestaDelega)
        For Each vCondominio As CCondominio In vCondomini
            ' One request per chosen condominium, each pairing its tax code with the
            ' administrator's tax code.
            vRichieste.Add(New CRichiestaDelega With {.CodiceFiscaleCondominio = vCondominio.CodiceFiscale, .CodiceFiscaleAmministratore = vAmministratore.LinkAnagrafica.CodiceFiscale})
        Next
        Dim vLog As New List(Of CMessaggio)
        Try
            Dim vSessione As CGestoreGeCoWebScaping_Sessione = GetSessione(vLogin)
            Dim vGestore As New CGestoreFatture(vSessione.Form)
            ' The administrator's VAT number and intermediary code travel with the requests.
            ' CancellationToken.None means the sending cannot be cancelled from here.
            Dim vEsito As CEsitoOperazione = Await vGestore.InviaRichiesteDelegheAsync(vLogin.Utente, vLogin.Password, vLogin.PIN, vAmministratore.LinkAnagrafica.PartitaIva, vLogin.CodiceSegretoIntermediario, vRichieste, CancellationToken.None, vLogin.SuggerisciMostraBrowser)
            AggiornaLogConEsito_Old(vEsito, vLog, cTitolo)
        Catch ex As Exception
            vLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, cTitolo, "", False))
        End Try
        MostraLog(vLog, cTitolo)
    End Sub

#End Region

End Class
