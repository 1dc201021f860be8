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
        For Each sCampo As String In New String() {"Upper(Codice_Fiscale)", "Upper(Partita_Iva)"}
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

End Module
