''' <summary>
''' Un flusso telematico (file di banca o posta: bollettini Freccia/premarcati, PagoPA, liste incassi CSV,
''' rendicontazione RH). Contiene i gruppi (testa/coda del file) e, in ogni gruppo, le disposizioni.
''' Le sottoclassi leggono il file (ImportaFlusso_Specifico) e decidono cosa fare dopo l'importazione.
''' </summary>
Public Class CFlussoTelematico
    Inherits CPerElement

    Private mGruppi As CPerDetails
    Private mLOG As List(Of CMessaggio)
    Private mCacheDisposizioni As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeTabella = "FlussiTelematici"
        DescrizioneTabella = "Flussi telematici"
        NomeSingolo = "Flusso telematico"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, "null")
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 250, False, True, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Origine", PerFieldType.ftInteger, GetType(CCatalogo), "Origine", 0, True, False, 0, "OrigineBarcode")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, "TipiFlussiMAV")
        ElencoCampi.CreaEAggiungiCampo("Nome_File", PerFieldType.ftString, 250, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Separa_CC", PerFieldType.ftStrBool, 1, False, True, "N")
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vDove As CPerCollDetails = vSender
        Dim vJoin As New CPerListaJoins
        vJoin.Add(New CPerJoin("Id_Flusso", Me.getCampo("Id"), "", "", ""))
        Dim vDett As CPerDetails = vDove.AggiungiDettagli(0, 0, GetType(CFlussoTelematico_Gruppo), vJoin, "Gruppi")
        vDett.AutoCaricamento = True
    End Sub

#Region "Campi"
    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property NomeFile As String
        Get
            Return getCampo("Nome_File").AsString
        End Get
        Set(value As String)
            getCampo("Nome_File").AsString = value
        End Set
    End Property

    ''' <summary>Con True i gruppi di movimenti si separano anche per conto corrente.</summary>
    Public Property SeparaCC As Boolean
        Get
            Return getCampo("Separa_CC").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Separa_CC").AsBoolean = value
        End Set
    End Property

    Public Property LinkOrigine As CCatalogo
        Get
            Return getCampo("Id_Origine").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Origine").LinkedElement = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return getCampo("Id_Tipo").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Tipo").LinkedElement = value
        End Set
    End Property

    ''' <summary>Identificativo dell'invio PagoPA, tenuto in SysUtils (chiave PPASubmissionId).</summary>
    Public Property SubmissionId As String
        Get
            Return MainGestoreFlussiTelematici.PagoPA_GetSubmissionId_DaSysUtils(SysUtils)
        End Get
        Set(value As String)
            Dim vSys As String = SysUtils
            MainGestoreFlussiTelematici.PagoPA_SetSubmissionId_InSysUtils(vSys, value)
            SysUtils = vSys
        End Set
    End Property

    ''' <summary>Il tipo di registrazione degli incassi (TipiRegistrazione, valore 1).</summary>
    Public ReadOnly Property LinkCatalogoIncasso As CCatalogo
        Get
            Return GetCatalogoTipoRegistrazione(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)))
        End Get
    End Property

    ''' <summary>Il tipo di registrazione delle spese a rendiconto (TipiRegistrazione, valore 2).</summary>
    Public ReadOnly Property LinkCatalogoRendiconto As CCatalogo
        Get
            Return GetCatalogoTipoRegistrazione(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)))
        End Get
    End Property

    ''' <summary>Il tipo di registrazione dei movimenti generici (TipiRegistrazione, valore MOV).</summary>
    Public ReadOnly Property LinkCatalogoMovimentoGenerico As CCatalogo
        Get
            Return GetCatalogoTipoRegistrazione("MOV")
        End Get
    End Property

    Private Function GetCatalogoTipoRegistrazione(pValore As String) As CCatalogo
        Return CType(MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", pValore, False, "", False, ""), CCatalogo)
    End Function

    ''' <summary>I messaggi dell'ultima importazione/elaborazione.</summary>
    Public Property LOG As List(Of CMessaggio)
        Get
            If mLOG Is Nothing Then mLOG = New List(Of CMessaggio)
            Return mLOG
        End Get
        Set(value As List(Of CMessaggio))
            mLOG = value
        End Set
    End Property

    Public Function Gruppi() As CPerDetails
        Me.ElencoDettagli.CaricaDalNome(mGruppi, "Gruppi", False)
        Return mGruppi
    End Function
#End Region

#Region "Disposizioni"
    ''' <summary>
    ''' Tutte le disposizioni dei gruppi caricati, eventualmente solo le selezionate e ordinate sul campo pCampoOrdine.
    ''' </summary>
    Public Function GetDisposizioni(Optional pSoloSelezionate As Boolean = False, Optional pCampoOrdine As String = "",
                                    Optional pOrdine As SortOrder = SortOrder.None, Optional pTipoConfronto As eCPerElementCompareType = 0,
                                    Optional pGruppo As CFlussoTelematico_Gruppo = Nothing, Optional pSoloValide As Boolean = False) As CPerCollection
        Dim vRis As New CPerCollection(GetType(CFlussoTelematico_Disposizione))
        For Each vGruppo As CFlussoTelematico_Gruppo In Gruppi()
            If pGruppo IsNot Nothing AndAlso vGruppo IsNot pGruppo Then Continue For
            Dim vDisposizioni As CPerCollection = vGruppo.Disposizioni
            If pSoloValide Then vDisposizioni = vDisposizioni.Validi(True)
            For Each vDisp As CFlussoTelematico_Disposizione In vDisposizioni
                If pSoloSelezionate AndAlso Not vGruppo.Disposizioni.IsSelezionato(vDisp) Then Continue For
                vRis.AggiungiNuovo(vDisp, -1, Nothing, True, Nothing, True)
            Next
        Next
        If pCampoOrdine <> "" AndAlso pOrdine <> SortOrder.None Then
            vRis.Sort(New CPerElementItemComparer(pCampoOrdine, pOrdine, pTipoConfronto))
        End If
        Return vRis
    End Function

    ''' <summary>
    ''' Le disposizioni salvate del flusso lette dalla banca dati (una volta; ResettaCache le fa rileggere).
    ''' </summary>
    Public Overridable Function GetDisposizioniDaDB() As CPerCollection
        If mCacheDisposizioni Is Nothing Then
            Dim vSql As String = "Select Id from FlussiTelematiciGruppi where Id_Flusso = " & Me.Id
            mCacheDisposizioni = New CPerCollection(GetType(CFlussoTelematico_Disposizione))
            For Each vGruppo As CFlussoTelematico_Gruppo In Gruppi()
                For Each vDisp As CFlussoTelematico_Disposizione In vGruppo.Disposizioni
                    mCacheDisposizioni.AggiungiNuovo(vDisp, -1, Nothing, True, Nothing, True)
                Next
            Next
            If mCacheDisposizioni.Count = 0 AndAlso Me.Id <> 0 Then
                Dim vDaDB As New CPerCollection(GetType(CFlussoTelematico_Disposizione))
                vDaDB.ListaCondizioni.AggiungiFiltro("", "Id_Gruppo", " In ", "(" & vSql & ")", "", True, " AND ", "", "", Nothing, Nothing)
                vDaDB.Carica(True, TipoCaricamentoFigli.Delegato)
                mCacheDisposizioni = vDaDB
            End If
        End If
        Return mCacheDisposizioni
    End Function

    Public Overridable Sub ResettaCache()
        mCacheDisposizioni = Nothing
    End Sub

    ''' <summary>Il condominio comune a tutti i gruppi, o Nothing.</summary>
    Public Function GetCondominio() As CCondominio
        Dim vCond As CCondominio = Nothing
        For Each vGruppo As CFlussoTelematico_Gruppo In Gruppi()
            Dim vC As CCondominio = vGruppo.GetCondominio
            If Not AssignedAndSet(vC) Then Return Nothing
            If vCond Is Nothing Then
                vCond = vC
            ElseIf vCond.Id <> vC.Id Then
                Return Nothing
            End If
        Next
        Return vCond
    End Function

    ''' <summary>L'esercizio comune a tutti i gruppi, o Nothing.</summary>
    Public Function GetEsercizio() As CEsercizio
        Dim vEs As CEsercizio = Nothing
        For Each vGruppo As CFlussoTelematico_Gruppo In Gruppi()
            Dim vE As CEsercizio = vGruppo.GetEsercizio
            If Not AssignedAndSet(vE) Then Return Nothing
            If vEs Is Nothing Then
                vEs = vE
            ElseIf vEs.Id <> vE.Id Then
                Return Nothing
            End If
        Next
        Return vEs
    End Function

    Public Overridable Function IsInLavorazione() As Boolean
        Return False
    End Function

    Public Overridable Function GetNumeroElaborabili() As Integer
        Dim vN As Integer = 0
        For Each vDisp As CFlussoTelematico_Disposizione In GetDisposizioni()
            If vDisp.Stato = eFlussoTelematicoStatoDisposizione.Elaborabile Then vN += 1
        Next
        Return vN
    End Function

    Public Overridable Function GetDicituraDisposizioni() As String
        Return "Disposizioni"
    End Function

    Public Overridable Function GetParametroTipiDisposizioniDaIgnorare() As CParametroSistema
        Return Nothing
    End Function
#End Region

#Region "Importazione"
    ''' <summary>La cartella proposta per scegliere il file da importare.</summary>
    Public Overridable Function GetCartellaImportaFlusso() As String
        Return GetCartellaMyDocument()
    End Function

    Public Overridable Function GetTagTesta() As String
        Return ""
    End Function

    ''' <summary>Il record di coda: la testa con EF al posto del tipo (per esempio " RH" dà " EF").</summary>
    Public Overridable Function GetTagCoda() As String
        Return " EF"
    End Function

    ''' <summary>
    ''' Importa il file pPercorso: svuota il log, legge il file con ImportaFlusso_Specifico, imposta data e
    ''' nome file, salva il flusso e lancia AzioneDopoImportazione. I messaggi vanno nel LOG (a ogni riga
    ''' errata il suo messaggio). Torna False se il file non si legge o non si salva.
    ''' </summary>
    Public Function ImportaFlusso(pPercorso As String, Optional pMostraLog As Boolean = True, Optional pSalva As Boolean = True) As Boolean
        Dim vGruppoLog As String = "Importazione " & IO.Path.GetFileName(pPercorso)
        LOG.Clear()
        If Not IO.File.Exists(pPercorso) Then
            LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "File non trovato: " & pPercorso, vGruppoLog))
            If pMostraLog Then MostraLog()
            Return False
        End If
        Me.Data = Now
        Me.NomeFile = IO.Path.GetFileName(pPercorso)
        If Me.Descrizione = "" Then Me.Descrizione = Me.NomeFile
        If Not ImportaFlusso_Specifico(pPercorso, vGruppoLog) Then
            If pMostraLog Then MostraLog()
            Return False
        End If
        AssegnaStatoDisposizioniImportate()
        If pSalva Then
            If Me.Persisti(True, True) <> SqlRisultato.srOk Then
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile salvare il flusso", vGruppoLog))
                If pMostraLog Then MostraLog()
                Return False
            End If
        End If
        ResettaCache()
        Dim vOk As Boolean = AzioneDopoImportazione(Nothing, pMostraLog)
        If pMostraLog AndAlso LOG.Count > 0 Then MostraLog()
        Return vOk
    End Function

    ''' <summary>
    ''' Le disposizioni lette ancora senza stato diventano Elaborabile, o Scartata se la loro causale è tra quelle
    ''' da ignorare (parametro GetParametroTipiDisposizioniDaIgnorare: causali separate da virgola o punto e virgola).
    ''' </summary>
    Protected Overridable Sub AssegnaStatoDisposizioniImportate()
        Dim vDaIgnorare As New List(Of String)
        Dim vPar As CParametroSistema = GetParametroTipiDisposizioniDaIgnorare()
        If AssignedAndSet(vPar) AndAlso vPar.ValoreStringa <> "" Then
            For Each vCausale As String In vPar.ValoreStringa.Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                vDaIgnorare.Add(vCausale.Trim.ToUpper)
            Next
        End If
        For Each vDisp As CFlussoTelematico_Disposizione In GetDisposizioni()
            If vDisp.Stato <> eFlussoTelematicoStatoDisposizione.Non_Definito Then Continue For
            If vDaIgnorare.Contains(vDisp.GetCausale.ToUpper) Then
                vDisp.Stato = eFlussoTelematicoStatoDisposizione.Scartata
            Else
                vDisp.Stato = eFlussoTelematicoStatoDisposizione.Elaborabile
            End If
        Next
    End Sub

    ''' <summary>Legge il file; ogni sottoclasse ha il suo tracciato. La base non sa leggere nulla.</summary>
    Friend Overridable Function ImportaFlusso_Specifico(pPercorso As String, pGruppoLog As String) As Boolean
        LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Tipo di flusso non importabile", pGruppoLog))
        Return False
    End Function

    Public Overridable Function AzioneDopoImportazione(Optional pDato As Object = Nothing, Optional pMostraLog As Boolean = True) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Controlla le disposizioni da elaborare; la base accetta tutto quel che c'è (chiede di selezionare se vuoto).
    ''' </summary>
    Public Overridable Function VerificaElaboraFlusso(ByRef pDisposizioniDaElaborare As CPerCollection, ByRef pCausaliDaNonGestire As CPerCollection,
                                                      Optional pCausaliDaGestire As CPerCollection = Nothing, Optional pMostraAvviso As Boolean = True) As Boolean
        If pDisposizioniDaElaborare Is Nothing OrElse pDisposizioniDaElaborare.Count = 0 Then
            If pMostraAvviso Then MSMsgBox("Selezionare i dati da elaborare", Nothing, vbExclamation, Nothing)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Controlli comuni a tutte le disposizioni da registrare: la disposizione deve avere un codice e un
    ''' condominio, e l'esercizio della data valuta deve esistere.
    ''' </summary>
    Public Overridable Sub VerificaBaseDisposizioniDaImportare(ByRef pDaElaborare As CFlussoTelematico_Disposizione_DaElaborare)
        Dim vDisp As CFlussoTelematico_Disposizione = pDaElaborare.LinkDisposizione
        If Not AssignedAndSet(vDisp) Then
            pDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Oggetto_DB_Non_Associato
            Return
        End If
        If AssignedAndSet(vDisp.LinkCondominio) Then
            Dim vData As Date = vDisp.GetDataValuta()
            Dim vTrovato As Boolean = False
            For Each vEs As CEsercizio In vDisp.LinkCondominio.Esercizi
                If vEs.DataInizio <= vData AndAlso vEs.DataFine >= vData Then vTrovato = True : Exit For
            Next
            If Not vTrovato Then
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, vDisp.GetDescrizioneCompleta, "Esercizio non trovato"))
                pDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Esercizio_Non_Trovato
            End If
        End If
    End Sub

    ''' <summary>
    ''' Legge i caratteri pDa..pA (da 1, compresi) del record che inizia con pTag dentro pTesto (il testo di
    ''' una disposizione unisce più record). "" se il record non c'è o è corto.
    ''' </summary>
    Public Function LeggiCampoDisposizione_PosizioniFisse(pTesto As String, pTag As String, pDa As Integer, pA As Integer) As String
        If String.IsNullOrEmpty(pTesto) OrElse String.IsNullOrEmpty(pTag) Then Return ""
        Dim vInizio As Integer
        If pTesto.StartsWith(pTag) Then
            vInizio = 0
        Else
            vInizio = pTesto.IndexOf(" " & pTag)
            If vInizio < 0 Then Return ""
            vInizio += 1
        End If
        Return MainGestoreFlussiTelematici.LeggiDaRiga(pTesto.Substring(vInizio), pDa, pA)
    End Function

    ''' <summary>True se la riga inizia con uno dei tag di pTemplate (righe da saltare).</summary>
    Public Function IsRigaDaIgnorare(pRiga As String, pTemplate As List(Of String)) As Boolean
        If pTemplate Is Nothing Then Return False
        For Each vTag As String In pTemplate
            If pRiga.StartsWith(vTag) Then Return True
        Next
        Return False
    End Function

    Public Sub AggiungiMsgLogSequenzaRigheNonCorretta(pRiga As String, pGruppoLog As String)
        LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Sequenza delle righe non corretta alla riga: " & pRiga, pGruppoLog))
    End Sub

    Public Sub AggiungiMsgLogAttesaRigaTesta(pRiga As String, pTagTesta As String, pGruppoLog As String)
        LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Attesa una riga di testa (" & pTagTesta.Trim & ") e trovata la riga: " & pRiga, pGruppoLog))
    End Sub

    ''' <summary>Mostra i messaggi del LOG.</summary>
    Public Sub MostraLog()
        Dim vFrm As New frmMessaggio
        vFrm.Carica(eTipoFrmMessaggio.Log, LOG, NomeSingolo.ToUpper, "Esito operazione")
    End Sub
#End Region

    ''' <summary>Apre il flusso (con le sue disposizioni) in frmFlussoTelematico.</summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        MainController.RegistraForm(Me.GetType.Name, GetType(frmFlussoTelematico).Name)
        MyBase.RichiamaModifica(vSender, vCallerObject)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(FormattaData(Data, eTipoFormatoData.eFTD_ItalianoCorto), Descrizione, " - ")
    End Function

End Class
