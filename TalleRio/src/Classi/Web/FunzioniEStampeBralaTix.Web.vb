''' <summary>
''' Funzioni e costanti dei servizi web (postalizzazione, sito condominiale, DURC) usate dal resto
''' del programma senza qualificarle.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>La data "vuota" dei report del servizio di postalizzazione.</summary>
    Public ReadOnly nulldate As Date = Date.MinValue

    ''' <summary>
    ''' Verifica che ogni anagrafica abbia un indirizzo postale spedibile (indirizzo, CAP, comune
    ''' e, in Italia, provincia e CAP di 5 cifre). Gli errori vanno in pLog; False se ce n'è almeno
    ''' uno.
    ''' </summary>
    Public Function ANAGRAFICHE_VerificaIndirizziPostali(pAnagrafiche As CPerCollection, ByRef pLog As List(Of CMessaggio)) As Boolean
        Dim bOk As Boolean = True
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        If pAnagrafiche Is Nothing Then Return True
        For Each vAnagrafica As CAnagrafica In pAnagrafiche
            Dim vIndirizzo As CIndirizzoBase = vAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
            Dim sErrore As String = ""
            If Not AssignedAndSet(vIndirizzo) Then
                sErrore = "indirizzo postale mancante"
            Else
                If vIndirizzo.Indirizzo.Trim = "" Then sErrore = Txt_ConcatenaStringa(sErrore, "via mancante", ", ", False)
                If vIndirizzo.Comune.Trim = "" Then sErrore = Txt_ConcatenaStringa(sErrore, "comune mancante", ", ", False)
                If vIndirizzo.IsIndirizzoItaliano Then
                    If Not System.Text.RegularExpressions.Regex.IsMatch(vIndirizzo.CAP.Trim, "^\d{5}$") Then sErrore = Txt_ConcatenaStringa(sErrore, "CAP errato", ", ", False)
                    If vIndirizzo.Provincia.Trim.Length <> 2 Then sErrore = Txt_ConcatenaStringa(sErrore, "provincia errata", ", ", False)
                End If
            End If
            If sErrore <> "" Then
                bOk = False
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, vAnagrafica.RagioneSociale & ": " & sErrore, "Indirizzi postali errati", "", False))
            End If
        Next
        Return bOk
    End Function

#Region "DURC"

    ''' <summary>Giorni prima della scadenza in cui un DURC è ancora valido ma da rinnovare.</summary>
    Public Const DURC_GIORNI_PREAVVISO As Integer = 30

    ''' <summary>
    ''' Lo stato di un DURC dalla sua scadenza, alla data pDataRiferimento (oggi se non data):
    ''' nessuna scadenza = non presente, scadenza passata = scaduto, altrimenti valido.
    ''' </summary>
    Public Function DURC_GetStato(pDataScadenza As Date, Optional pDataRiferimento As Date = Nothing) As eStatoDURC
        If pDataRiferimento = Nothing Then pDataRiferimento = Today
        If pDataScadenza = Nothing OrElse pDataScadenza = Date.MinValue Then Return eStatoDURC.Non_Presente
        If pDataScadenza.Date < pDataRiferimento.Date Then Return eStatoDURC.Scaduto
        Return eStatoDURC.Ok
    End Function

    ''' <summary>
    ''' Lo stato del DURC di un fornitore: controllo ignorato se il fornitore non è da verificare
    ''' (o non c'è), altrimenti secondo la sua scadenza.
    ''' </summary>
    Public Function DURC_GetStato(pFornitore As CAnagrafica) As eStatoDURC
        If Not AssignedAndSet(pFornitore) OrElse Not pFornitore.VerificaCertificati Then Return eStatoDURC.Ignora_Controllo
        Return DURC_GetStato(pFornitore.DataScadenzaDURC)
    End Function

    ''' <summary>L'icona di uno stato del DURC (Nothing se il controllo è ignorato).</summary>
    Public Function DURC_GetIcona(pStato As eStatoDURC) As Image
        Select Case pStato
            Case eStatoDURC.Ok
                Return My.Resources.Lvw_Ok16
            Case eStatoDURC.Scaduto
                Return My.Resources.Lvw_Warning16
            Case eStatoDURC.Non_Presente
                Return My.Resources.Lvw_Errore16
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>Il testo di uno stato del DURC, con la scadenza.</summary>
    Public Function DURC_GetTooltip(pStato As eStatoDURC, pDataScadenza As Date) As String
        Select Case pStato
            Case eStatoDURC.Ok
                Dim sTesto As String = "DURC valido fino al " & FormattaData(pDataScadenza, eTipoFormatoData.eTFD_Italiano)
                If pDataScadenza.Date <= Today.AddDays(DURC_GIORNI_PREAVVISO) Then sTesto &= " (in scadenza)"
                Return sTesto
            Case eStatoDURC.Scaduto
                Return "DURC scaduto il " & FormattaData(pDataScadenza, eTipoFormatoData.eTFD_Italiano)
            Case eStatoDURC.Non_Presente
                Return "DURC non presente"
            Case Else
                Return ""
        End Select
    End Function

    Public Sub DURC_MostraLegendaIcone()
        Dim vLog As New List(Of CMessaggio)
        vLog.Add(New CMessaggio(DURC_GetIcona(eStatoDURC.Ok), "DURC valido", "Legenda", "", False))
        vLog.Add(New CMessaggio(DURC_GetIcona(eStatoDURC.Scaduto), "DURC scaduto", "Legenda", "", False))
        vLog.Add(New CMessaggio(DURC_GetIcona(eStatoDURC.Non_Presente), "DURC non presente", "Legenda", "", False))
        vLog.Add(New CMessaggio(Nothing, "Nessuna icona: fornitore senza verifica dei certificati", "Legenda", "", False))
        Dim vFrm As New frmMessaggio
        vFrm.Carica(eTipoFrmMessaggio.Info, vLog, "DURC", "", "Legenda delle icone", "Dettagli")
    End Sub

    ''' <summary>
    ''' I fornitori (anagrafiche) con quel codice fiscale o partita IVA, senza distinguere
    ''' maiuscole.
    ''' </summary>
    Public Function DURC_GetFornitori(pCF As String) As CPerCollection
        Dim vColl As CPerCollection = Nothing
        For Each sCampo As String In New String() {"Upper(CF)", "Upper(PIva)"}
            vColl = New CPerCollection(GetType(CAnagrafica), Nothing, Nothing)
            vColl.ListaCondizioni.AggiungiFiltro("", sCampo, " = ", MainDB.SqlString(pCF.Trim.ToUpper), "", True, " AND ", "", "", Nothing, Nothing)
            vColl.ListaCondizioni.AggiungiFiltro("", "Fornitore", " = ", MainDB.SqlString("S"), "", True, " AND ", "", "", Nothing, Nothing)
            vColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
            If vColl.Count > 0 Then Exit For
        Next
        Return vColl
    End Function

    ''' <summary>
    ''' La data da cui considerare le richieste di DURC già fatte (proposta: un mese fa);
    ''' Nothing se l'utente annulla.
    ''' </summary>
    Public Function DURC_RichiediDataRichiesta() As Date
        Dim vFrm As New frmChiediData
        Return vFrm.Mostra("DOWNLOAD DURC", "Richieste di DURC", "Scaricare i DURC dei fornitori senza DURC valido e di quelli richiesti dal", Today.AddMonths(-1))
    End Function

    ''' <summary>
    ''' Le richieste di DURC da scaricare per i residui: un fornitore (una volta sola) da
    ''' verificare, con codice fiscale, il cui DURC non è valido o è stato richiesto dopo
    ''' pDataRichiesta.
    ''' </summary>
    Public Function DURC_SelezionaResiduiDaSincronizzare(pDataRichiesta As Date, pResidui As CPerCollection) As CPerCollection
        Dim vRichieste As New CPerCollection(GetType(CDURC_Richiesta), Nothing, Nothing)
        For Each vResiduo As CResiduo In pResidui
            Dim vFornitore As CAnagrafica = vResiduo.LinkFornitore
            If Not AssignedAndSet(vFornitore) OrElse Not vResiduo.VerificaCertificati Then Continue For
            Dim sCF As String = vFornitore.GetCF_IVA_PerFiscali
            If sCF = "" Then
                MainGestoreServizi.LOG.Add(New CMessaggio(My.Resources.Lvw_Warning16, vFornitore.RagioneSociale & ": codice fiscale non indicato", "Download DURC", "", False))
                Continue For
            End If
            If DURC_TrovaRichiesta(vRichieste, sCF) IsNot Nothing Then Continue For
            Dim bDaScaricare As Boolean = DURC_GetStato(vFornitore.DataScadenzaDURC) <> eStatoDURC.Ok
            If Not bDaScaricare Then bDaScaricare = DURC_GetParametriRichiesta(pDataRichiesta, sCF).Count > 0
            If bDaScaricare Then
                Dim vRichiesta As CDURC_Richiesta = vRichieste.AggiungiNuovo()
                vRichiesta.LinkFornitore = vFornitore
                vRichiesta.CF = sCF
            End If
        Next
        Return vRichieste
    End Function

    ''' <summary>
    ''' Chiede al servizio DURC i documenti dei fornitori scelti (una scelta per fornitore e
    ''' condominio), annota la richiesta (parametri RichiestaDURC "CF fornitore_CF condominio")
    ''' e mostra l'esito; ai fornitori senza DURC propone il promemoria.
    ''' </summary>
    Public Async Sub DURC_InviaEmailRichiesta(pServizio As CGestoreServizi_DURC, pStato As eStatoDURC, pScelte As CPerCollection)
        Dim vScelte As CPerCollection = DURC_Seleziona(pStato, pScelte)
        If Not COLL_IsNotEmpty(vScelte) Then Exit Sub
        Dim vRichieste As New CPerCollection(GetType(CDURC_Richiesta), Nothing, Nothing)
        For Each vScelta As CScelta In vScelte
            Dim vFornitore As CAnagrafica = TryCast(vScelta.LinkOggetto1, CAnagrafica)
            Dim vCondominio As CCondominio = TryCast(vScelta.LinkOggetto, CCondominio)
            If Not AssignedAndSet(vFornitore) Then Continue For
            Dim sCF As String = vFornitore.GetCF_IVA_PerFiscali
            If sCF = "" Then Continue For
            If AssignedAndSet(vCondominio) Then
                Dim vParametro As CParametroSistema = GetParametroProgramma("RichiestaDURC", sCF & "_" & vCondominio.CodiceFiscale)
                vParametro.ValoreData = Now
                vParametro.Persisti()
            End If
            If DURC_TrovaRichiesta(vRichieste, sCF) Is Nothing Then
                Dim vRichiesta As CDURC_Richiesta = vRichieste.AggiungiNuovo()
                vRichiesta.LinkFornitore = vFornitore
                vRichiesta.CF = sCF
            End If
        Next
        If vRichieste.Count = 0 Then Exit Sub
        If pServizio Is Nothing Then pServizio = MainGestoreServizi.GetServizioPrincipale_Condominiale("DURC", True, False)
        MainGestoreServizi.LOG.Clear()
        Dim vDaAvvisare As New CPerCollection(GetType(CDURC_Richiesta), Nothing, Nothing)
        Await pServizio.DownloadTMAX(pServizio, vRichieste, vDaAvvisare)
        DURC_InviaEmailSollecito(vDaAvvisare, True)
    End Sub

    ''' <summary>
    ''' Propone di inviare ai fornitori senza DURC un promemoria (flusso di postalizzazione con
    ''' il modello "scadenza DURC") e lo apre per la spedizione.
    ''' </summary>
    Public Sub DURC_InviaEmailSollecito(pRichieste As CPerCollection, pModale As Boolean)
        If Not COLL_IsNotEmpty(pRichieste) Then Exit Sub
        If MSMsgBox(Txt_SingolarePlurale(pRichieste.Count, "fornitore non ha", "fornitori non hanno", "", True) & " il DURC disponibile: preparare un promemoria da inviare per email?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        Dim vDati As New STRUCT_DatiComunicazione
        vDati.TipoInvioMD = eMD_TipoInvio.Email
        vDati.TipoCRModello = eCCRModelloTesto.PostalizzazioneScadenzaDURC
        Dim vFlussi As New CPerCollection(GetType(CMultidialogo_Flusso))
        Dim vLog As New List(Of CMessaggio)
        For Each vRichiesta As CDURC_Richiesta In pRichieste
            If vRichiesta Is Nothing Then Continue For
            vRichiesta.CreaFlussoMultidialogo(vDati, vFlussi, vLog)
        Next
        If vLog.Count > 0 Then
            Dim vFrm As New frmMessaggio
            vFrm.Carica(eTipoFrmMessaggio.Info, vLog, "PROMEMORIA DURC", "", "Fornitori esclusi", "Dettagli")
        End If
        For Each vFlusso As CMultidialogo_Flusso In vFlussi
            If pModale Then
                vFlusso.RichiamaModificaModale(Nothing, Nothing)
            Else
                vFlusso.RichiamaModifica()
            End If
        Next
    End Sub

#End Region

#Region "Portale Agenzia delle Entrate"

    ''' <summary>
    ''' Dopo la verifica dell'indirizzo telematico: propone di assegnare lo SDI del programma ai
    ''' condomini che non lo hanno (dato: CImpostaIndirizzoTelematico_DatoAzioneDopoVerifica).
    ''' </summary>
    Public Sub VerificaIndirizzoTelematico_Aggiorna(pDato As Object)
        Dim vDato As CImpostaIndirizzoTelematico_DatoAzioneDopoVerifica = TryCast(pDato, CImpostaIndirizzoTelematico_DatoAzioneDopoVerifica)
        If vDato Is Nothing OrElse Not COLL_IsNotEmpty(vDato.CondominiDaElaborare) Then Exit Sub
        If MSMsgBox("Assegnare il codice SDI " & GetSDI() & " a " & Txt_SingolarePlurale(vDato.CondominiDaElaborare.Count, "condominio", "condomini", "", True) & "?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        Dim vImposta As New CImpostaIndirizzoTelematico
        vImposta.EseguiAsync(vDato.Amministratore, vDato.CondominiDaElaborare, GetSDI())
    End Sub

    ''' <summary>
    ''' Dopo la verifica dei dati catastali: propone la visura delle unità con dati non
    ''' coerenti (dato: collezione di unità immobiliari) tramite il servizio di visure.
    ''' </summary>
    Public Sub VerificaDatiCatastali_RichiediVisuraImmobile(pDato As Object)
        Dim vUnità As CPerCollection = TryCast(pDato, CPerCollection)
        If Not COLL_IsNotEmpty(vUnità) Then Exit Sub
        If MSMsgBox("Richiedere la visura catastale di " & Txt_SingolarePlurale(vUnità.Count, "unità immobiliare", "unità immobiliari", "", True) & "?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        MainGestoreMisterDoc.RichiediServizio(eTipoServizioMisterDoc.VisuraUI, vUnità)
    End Sub

#End Region

#Region "Sito condominiale"

    ''' <summary>
    ''' Toglie l'accesso al sito alle anagrafiche indicate (utente e password online vuoti) e le
    ''' salva; gli errori vanno in pLog sotto pTitolo.
    ''' </summary>
    Public Sub DisattivaAccessoOnline(pAnagrafiche As CPerCollection, ByRef pLog As List(Of CMessaggio), pTitolo As String)
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        For Each vAnagrafica As CAnagrafica In pAnagrafiche
            If vAnagrafica.UtenteOnline = "" AndAlso vAnagrafica.PasswordOnline = "" Then Continue For
            vAnagrafica.UtenteOnline = ""
            vAnagrafica.PasswordOnline = ""
            If vAnagrafica.Persisti(True, True) <> SqlRisultato.OK Then
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, vAnagrafica.RagioneSociale & ": impossibile disattivare l'accesso online", pTitolo, "", False))
            End If
        Next
    End Sub

#End Region

#Region "Diritti di visione sul sito"

    ''' <summary>
    ''' Il diritto valido di tipo pTipo sull'oggetto pIdOggetto (-1 tutti, 0 nessuno), o Nothing.
    ''' </summary>
    Public Function DIRITTI_GetDiritto(ByRef pDiritti As CPerCollection, pTipo As eTipoDiritto, pIdOggetto As Integer) As CDiritto
        If pDiritti Is Nothing Then Return Nothing
        For Each vDiritto As CDiritto In pDiritti.Validi(True)
            If vDiritto.TipoOggetto = pTipo AndAlso vDiritto.IdOggetto = pIdOggetto Then Return vDiritto
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Ordina i diritti per tipo e, nello stesso tipo, "tutti" (-1), "nessuno" (0) e poi gli
    ''' oggetti per Id.
    ''' </summary>
    Public Sub DIRITTI_Ordina(ByRef pDiritti As CPerCollection)
        If pDiritti Is Nothing Then Exit Sub
        pDiritti.Sort(Comparer(Of CPerElement).Create(AddressOf DIRITTI_Confronta))
    End Sub

    Private Function DIRITTI_Confronta(x As CPerElement, y As CPerElement) As Integer
        Dim vX As CDiritto = CType(x, CDiritto)
        Dim vY As CDiritto = CType(y, CDiritto)
        If vX.TipoOggetto <> vY.TipoOggetto Then Return CInt(vX.TipoOggetto).CompareTo(CInt(vY.TipoOggetto))
        Return vX.IdOggetto.CompareTo(vY.IdOggetto)
    End Function

    ''' <summary>
    ''' Un oggetto nuovo (Id 0) del tipo di diritto: condominio, esercizio, anagrafica, o la voce
    ''' di catalogo dei ruoli o delle categorie di fornitori (col dominio che ne dà il tipo).
    ''' </summary>
    Public Function DIRITTI_IstanziaOggetto(pTipo As eTipoDiritto) As CPerElement
        Select Case pTipo
            Case eTipoDiritto.Ruoli
                Dim vRuolo As New CCatalogo
                vRuolo.Dominio = "Ruoli"
                Return vRuolo
            Case eTipoDiritto.Categorie_fornitori
                Dim vCategoria As New CCatalogo
                vCategoria.Dominio = "Anagrafica"
                Return vCategoria
            Case Else
                Return CType(Activator.CreateInstance(CDiritto.GetClasseOggetto(pTipo)), CPerElement)
        End Select
    End Function

    ''' <summary>
    ''' Il condominio e l'esercizio di un oggetto: l'oggetto stesso se è un condominio o un
    ''' esercizio, altrimenti i suoi LinkEsercizio / LinkCondominio se li ha.
    ''' </summary>
    Private Sub DIRITTI_GetCondominioEsercizio(pOggetto As CPerElement, ByRef pCondominio As CCondominio, ByRef pEsercizio As CEsercizio)
        pCondominio = Nothing
        pEsercizio = Nothing
        If Not AssignedAndSet(pOggetto) Then Exit Sub
        If TypeOf pOggetto Is CEsercizio Then
            pEsercizio = CType(pOggetto, CEsercizio)
        ElseIf TypeOf pOggetto Is CCondominio Then
            pCondominio = CType(pOggetto, CCondominio)
        Else
            Dim vProprietà As Reflection.PropertyInfo = pOggetto.GetType.GetProperty("LinkEsercizio", Type.EmptyTypes)
            If vProprietà IsNot Nothing Then pEsercizio = TryCast(vProprietà.GetValue(pOggetto, Nothing), CEsercizio)
            If Not AssignedAndSet(pEsercizio) Then
                pEsercizio = Nothing
                vProprietà = pOggetto.GetType.GetProperty("LinkCondominio", Type.EmptyTypes)
                If vProprietà IsNot Nothing Then pCondominio = TryCast(vProprietà.GetValue(pOggetto, Nothing), CCondominio)
                If Not AssignedAndSet(pCondominio) Then pCondominio = Nothing
            End If
        End If
        If pEsercizio IsNot Nothing AndAlso AssignedAndSet(pEsercizio.LinkCondominio) Then pCondominio = pEsercizio.LinkCondominio
    End Sub

    ''' <summary>Aggiunge il diritto sull'oggetto pOggetto (anche -1 / 0) per l'elemento pPadre.</summary>
    Private Sub DIRITTI_AggiungiDirittoSuOggetto(pPadre As CPerElement, ByRef pDiritti As CPerCollection, pOggetto As CPerElement)
        Dim vDiritto As New CDiritto
        vDiritto.InizializzaDirittoDaOggetto(pOggetto, pPadre)
        DIRITTI_AggiungiNuovoDiritto(pDiritti, vDiritto, False)
    End Sub

    ''' <summary>
    ''' Toglie i diritti validi di un tipo: rimossi da un elemento virtuale, invalidati da uno
    ''' salvato (come in DIRITTI_AssegnaDiritti).
    ''' </summary>
    Private Sub DIRITTI_TogliDirittiPerTipo(pOggetto As CPerElement, ByRef pDiritti As CPerCollection, pTipo As eTipoDiritto)
        For Each vDiritto As CDiritto In DIRITTI_GetOggettiPerTipo(pDiritti, pTipo, True, True, 0)
            If pOggetto IsNot Nothing AndAlso CBool(pOggetto.VirtualDB) Then
                pDiritti.Remove(vDiritto)
            Else
                pDiritti.Invalida(vDiritto)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Dopo una modifica dei diritti: un elemento virtuale perde i diritti invalidati (non c'è
    ''' nulla da cancellare nel database e non devono tornare validi copiandoli altrove), uno
    ''' salvato e non modificato passa in modifica.
    ''' </summary>
    Private Sub DIRITTI_SegnaModificato(pOggetto As CPerElement, ByRef pDiritti As CPerCollection)
        If pOggetto Is Nothing Then Exit Sub
        If CBool(pOggetto.VirtualDB) Then
            For Each vDiritto As CPerElement In pDiritti.ToList
                If Not vDiritto.Valido Then pDiritti.Remove(vDiritto)
            Next
        ElseIf pOggetto.State = PerState.psNoModificato Then
            pOggetto.SetState(PerState.psModifica)
        End If
    End Sub

    ''' <summary>
    ''' Imposta i diritti di visione sul sito di pOggetto a partire dall'oggetto a cui è legato
    ''' (pPadre), sostituendo quelli che aveva:
    ''' un esercizio o un condominio (o un oggetto che ne ha uno): tutti i ruoli di quel condominio
    ''' (di quell'esercizio, altrimenti di tutti i suoi esercizi); un'anagrafica: solo quella
    ''' persona; altrimenti (o Nothing): tutti i condomini e gli esercizi ma nessun ruolo, categoria
    ''' o persona, da scegliere poi. I fornitori non vedono il documento.
    ''' </summary>
    Public Sub DIRITTI_InizializzaPerGecoonline(ByRef pOggetto As CPerElement, ByRef pDiritti As CPerCollection, pPadre As CPerElement)
        Dim vCondominio As CCondominio = Nothing
        Dim vEsercizio As CEsercizio = Nothing
        Dim vDiritti As New CPerCollection(GetType(CDiritto))

        If pDiritti Is Nothing Then Exit Sub

        If AssignedAndSet(pPadre) AndAlso TypeOf pPadre Is CAnagrafica Then
            DIRITTI_AggiungiDirittoNessuno(pOggetto, vDiritti, eTipoDiritto.Condomini)
            DIRITTI_AggiungiDirittoNessuno(pOggetto, vDiritti, eTipoDiritto.Esercizi)
            DIRITTI_AggiungiDirittoNessuno(pOggetto, vDiritti, eTipoDiritto.Ruoli)
            DIRITTI_AggiungiDirittoSuOggetto(pOggetto, vDiritti, pPadre)
        Else
            DIRITTI_GetCondominioEsercizio(pPadre, vCondominio, vEsercizio)
            If vCondominio IsNot Nothing Then
                DIRITTI_AggiungiDirittoSuOggetto(pOggetto, vDiritti, vCondominio)
            Else
                DIRITTI_AggiungiDirittoTutti(pOggetto, vDiritti, eTipoDiritto.Condomini)
            End If
            If vEsercizio IsNot Nothing Then
                DIRITTI_AggiungiDirittoSuOggetto(pOggetto, vDiritti, vEsercizio)
            Else
                DIRITTI_AggiungiDirittoTutti(pOggetto, vDiritti, eTipoDiritto.Esercizi)
            End If
            If vCondominio IsNot Nothing Then
                DIRITTI_AggiungiDirittoTutti(pOggetto, vDiritti, eTipoDiritto.Ruoli)
            Else
                DIRITTI_AggiungiDirittoNessuno(pOggetto, vDiritti, eTipoDiritto.Ruoli)
            End If
            DIRITTI_AggiungiDirittoNessuno(pOggetto, vDiritti, eTipoDiritto.Anagrafiche)
        End If
        DIRITTI_AggiungiDirittoNessuno(pOggetto, vDiritti, eTipoDiritto.Categorie_fornitori)

        DIRITTI_AssegnaDiritti(pOggetto, pDiritti, vDiritti, True)
        DIRITTI_SegnaModificato(pOggetto, pDiritti)
    End Sub

    ''' <summary>
    ''' Porta nei diritti di pOggetto il condominio e l'esercizio di pPadre (o pPadre stesso se è
    ''' un'anagrafica). Con pSostituisci i diritti di quei tipi sono sostituiti (da un condominio
    ''' gli esercizi diventano "tutti" quelli del condominio); senza, sono aggiunti a quelli che ci
    ''' sono (i diritti "tutti" / "nessuno" del tipo decadono).
    ''' </summary>
    Public Sub DIRITTI_ForzaDirittiDaPadre(pPadre As CPerElement, ByRef pOggetto As CPerElement, ByRef pDiritti As CPerCollection, Optional pSostituisci As Boolean = True)
        Dim vCondominio As CCondominio = Nothing
        Dim vEsercizio As CEsercizio = Nothing

        If pDiritti Is Nothing OrElse Not AssignedAndSet(pPadre) Then Exit Sub

        If TypeOf pPadre Is CAnagrafica Then
            If pSostituisci Then DIRITTI_TogliDirittiPerTipo(pOggetto, pDiritti, eTipoDiritto.Anagrafiche)
            DIRITTI_AggiungiDirittoSuOggetto(pOggetto, pDiritti, pPadre)
        Else
            DIRITTI_GetCondominioEsercizio(pPadre, vCondominio, vEsercizio)
            If vCondominio Is Nothing Then Exit Sub
            If pSostituisci Then
                DIRITTI_TogliDirittiPerTipo(pOggetto, pDiritti, eTipoDiritto.Condomini)
                DIRITTI_TogliDirittiPerTipo(pOggetto, pDiritti, eTipoDiritto.Esercizi)
            End If
            DIRITTI_AggiungiDirittoSuOggetto(pOggetto, pDiritti, vCondominio)
            If vEsercizio IsNot Nothing Then
                DIRITTI_AggiungiDirittoSuOggetto(pOggetto, pDiritti, vEsercizio)
            ElseIf pSostituisci Then
                DIRITTI_AggiungiDirittoTutti(pOggetto, pDiritti, eTipoDiritto.Esercizi)
            End If
        End If

        DIRITTI_SegnaModificato(pOggetto, pDiritti)
        DIRITTI_Ordina(pDiritti)
    End Sub

    ''' <summary>
    ''' Dà la visione ai proprietari e a chi ne fa le veci per la competenza: l'usufruttuario per
    ''' l'ordinaria, il nudo proprietario per la straordinaria, entrambi per tutte.
    ''' </summary>
    Public Sub DIRITTI_AssegnaDirittiProprietariEdEquivalenti(ByRef pOggetto As CPerElement, ByRef pDiritti As CPerCollection, pCompetenza As eCompetenzaEsercizio)
        Dim vValoriRuoli As New List(Of String)
        Dim vRuoli As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiRuoli")
        Dim vRuolo As CCatalogo

        If pDiritti Is Nothing OrElse vRuoli Is Nothing Then Exit Sub

        vValoriRuoli.Add("PR")
        If pCompetenza <> eCompetenzaEsercizio.Straordinario Then vValoriRuoli.Add("USU")
        If pCompetenza <> eCompetenzaEsercizio.Ordinario Then vValoriRuoli.Add("NP")

        For Each vValore As String In vValoriRuoli
            vRuolo = CType(vRuoli.TrovaIlPrimoDalValoreDelCampo("Valore", vValore), CCatalogo)
            If AssignedAndSet(vRuolo) Then DIRITTI_AggiungiDirittoSuOggetto(pOggetto, pDiritti, vRuolo)
        Next

        DIRITTI_SegnaModificato(pOggetto, pDiritti)
        DIRITTI_Ordina(pDiritti)
    End Sub

    ''' <summary>
    ''' True se i diritti fanno vedere il documento a qualcuno: almeno un ruolo, una categoria di
    ''' fornitori o una persona e, per i soli ruoli, almeno un condominio o un esercizio. Altrimenti
    ''' pDettagli dice cosa manca e, con pMostraMessaggio, lo si avvisa (col titolo pTitolo).
    ''' </summary>
    Public Function DIRITTI_Verifica(pTitolo As String, ByRef pDiritti As CPerCollection, pMostraMessaggio As Boolean, ByRef pDettagli As String) As Boolean
        Dim vRuoli, vPersone As Boolean

        pDettagli = ""
        If pDiritti Is Nothing OrElse pDiritti.Validi(True).Count = 0 Then
            pDettagli = DESCRIZIONE_DIRITTI_NULLI
        Else
            vRuoli = DIRITTI_GetOggettiPerTipo(pDiritti, eTipoDiritto.Ruoli, False, True, 0).Count > 0
            vPersone = DIRITTI_GetOggettiPerTipo(pDiritti, eTipoDiritto.Categorie_fornitori, False, True, 0).Count > 0 OrElse
                       DIRITTI_GetOggettiPerTipo(pDiritti, eTipoDiritto.Anagrafiche, False, True, 0).Count > 0
            If Not vRuoli AndAlso Not vPersone Then
                pDettagli = "nessun ruolo, categoria di fornitori o nominativo a cui rendere visibile il documento"
            ElseIf Not vPersone AndAlso
                   DIRITTI_GetOggettiPerTipo(pDiritti, eTipoDiritto.Condomini, False, True, 0).Count = 0 AndAlso
                   DIRITTI_GetOggettiPerTipo(pDiritti, eTipoDiritto.Esercizi, False, True, 0).Count = 0 Then
                pDettagli = "nessun condominio o esercizio per i ruoli indicati"
            End If
        End If

        If pDettagli = "" Then Return True
        If pMostraMessaggio Then
            MSMsgBox(Txt_ConcatenaStringa(pTitolo, "Diritti di visione non validi: " & pDettagli, vbCrLf, False), Nothing, MsgBoxStyle.Exclamation, "Diritti di visione")
        End If
        Return False
    End Function

#End Region

#Region "Pubblicazione documenti"

    ''' <summary>
    ''' Chiede all'utente i dati con cui pubblicare o allegare dei documenti, proponendo quelli
    ''' indicati: data, descrizione, se pubblicarli sul sito (pGecoonline; modificabile con
    ''' pGecoonlineModificabile), a cosa allegarli, il tipo di allegato (scelto solo con
    ''' pChiediTipoAllegato), i diritti di visione e la cartella del sito tra quelle delle notizie
    ''' (pCartelleNotizie) o degli allegati. pCartella propone la cartella: una cartella
    ''' predefinita (eGecoonline_CartelleDefault), il suo identificativo sul sito o il suo Id.
    ''' Con pPiùDocumenti ogni documento va al proprio oggetto. Nothing se l'utente annulla.
    ''' </summary>
    Public Function PUBBLICAZIONE_ChiediDati(pPiùDocumenti As Boolean, pData As Date, pDescrizione As String, pGecoonline As Boolean,
                                             pAllegaA As CPerElement, pTipoAllegato As CCatalogo, pGecoonlineModificabile As Boolean,
                                             pChiediTipoAllegato As Boolean, pDiritti As CPerCollection, pCartelleNotizie As Boolean,
                                             pAllegaConPrecedenzaAllaPersona As Boolean, pCartella As Object) As CPubblica_ChiediDati
        Dim vDati As New CPubblica_ChiediDati
        Dim vTipoCartella As eGecoonline_TipoCartella = If(pCartelleNotizie, eGecoonline_TipoCartella.Notizia, eGecoonline_TipoCartella.Allegati)
        Dim vCartelle As List(Of CGecoonline_Cartella) = MainGecoonline.GetCartelleWeb(vTipoCartella)
        Dim vFrm As New frmPubblica_ChiediDati

        vDati.Data = pData
        vDati.Descrizione = pDescrizione
        vDati.Gecoonline = pGecoonline
        vDati.LinkAllegaA = pAllegaA
        vDati.LinkTipoAllegato = pTipoAllegato
        vDati.AllegaConPrecedenzaAllaPersona = pAllegaConPrecedenzaAllaPersona
        If pDiritti IsNot Nothing Then DIRITTI_AssegnaDiritti(vDati, vDati.DirittiGecoonline, pDiritti.Validi(True), True)

        If TypeOf pCartella Is eGecoonline_CartelleDefault Then
            vDati.LinkCartellaWeb = MainGecoonline.GetCartellaWeb(vTipoCartella, CType(pCartella, eGecoonline_CartelleDefault))
        ElseIf TypeOf pCartella Is String Then
            vDati.LinkCartellaWeb = vCartelle.Find(Function(c) c.IdCartellaWeb = CStr(pCartella))
        ElseIf pCartella IsNot Nothing AndAlso IsNumeric(pCartella) AndAlso CInt(pCartella) <> 0 Then
            vDati.LinkCartellaWeb = vCartelle.Find(Function(c) c.Id = CInt(pCartella))
        End If
        If vDati.LinkCartellaWeb Is Nothing Then vDati.LinkCartellaWeb = MainGecoonline.GetCartellaWeb(vTipoCartella, eGecoonline_CartelleDefault.NonDefinita)

        If Not vFrm.Mostra(MainController.MainForm, vDati, vCartelle, pChiediTipoAllegato, pGecoonlineModificabile, pPiùDocumenti) Then Return Nothing
        Return vDati
    End Function

#End Region

End Module
