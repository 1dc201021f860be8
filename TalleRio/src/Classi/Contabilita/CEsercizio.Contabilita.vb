' Accounting members of CEsercizio (its other parts are CEsercizio.vb, .ImportaSaldi.vb, .Riparti.vb, .Proprieta.vb and .QuotePersona.vb): the period,
' the detail lists declared in DoLoadDetails (CEsercizio.Proprieta.vb), the chart of accounts and the lookups
' that move entries between years.
Partial Public Class CEsercizio

    Public Property DataInizio As Date
        Get
            Return Me.getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return Me.getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    Public ReadOnly Property QuotePersona As CPerDetails
        Get
            ElencoDettagli.Carica(fCollQuotePersona, GetType(CQuotaPersona), True)
            Return fCollQuotePersona
        End Get
    End Property

    Public ReadOnly Property TabelleMillesimali As CPerDetails
        Get
            ElencoDettagli.Carica(fCollTabelleMillesimali, GetType(CTabellaMillesimale), True)
            Return fCollTabelleMillesimali
        End Get
    End Property

    Public ReadOnly Property RegoleDiRipartizione As CPerDetails
        Get
            ElencoDettagli.Carica(fCollRegoleRipartizione, GetType(CRegolaDiRipartizione), True)
            ' Not loaded with the year (AutoCaricamento off): read on first use.
            If Not fCollRegoleRipartizione.IsCaricato Then fCollRegoleRipartizione.Ricarica()
            Return fCollRegoleRipartizione
        End Get
    End Property

    Public ReadOnly Property EserciziCollegati As CPerDetails
        Get
            ElencoDettagli.Carica(fCollEserciziCollegati, GetType(CEsercizioCollegato), True)
            Return fCollEserciziCollegati
        End Get
    End Property

    ''' <summary>The year's chapters by code; pRicarica re-reads them.</summary>
    Public Function Capitoli(ByVal pRicarica As Boolean) As CPerCollection
        If pRicarica OrElse Not Assigned(fCollCapitoli) Then
            fCollCapitoli = New CPerCollection(True, Me, MainDB)
            fCollCapitoli.CaricaElementi(GetType(CCapitolo))
            fCollCapitoli.ListaOrdinamenti.Clear()
            fCollCapitoli.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", Me.Id)
            fCollCapitoli.ListaOrdinamenti.Add("Codice")
            fCollCapitoli.Carica()
        End If
        Return fCollCapitoli
    End Function

    ''' <summary>All sub-accounts of the year's chapters.</summary>
    Public Function Sottocapitoli() As CPerCollection
        Dim lColl As New CPerCollection(GetType(CSottocapitolo))
        For Each lCapitolo As CCapitolo In Me.Capitoli(False)
            For Each lSott As CSottocapitolo In lCapitolo.Sottocapitoli
                lColl.AggiungiNuovo(lSott, -1, Nothing, True, Nothing, True)
            Next
        Next
        Return lColl
    End Function

    ''' <summary>
    ''' The person's quotas in the year, of role pRuolo and on unit pUI when given; with
    ''' pSoloPercentualeBilancioValido only those with a percentage above zero.
    ''' </summary>
    Public Function GetQuoteDellaPersona(ByVal pAnagrafica As CAnagrafica, Optional ByVal pRuolo As CCatalogo = Nothing, Optional ByVal pUI As CUnitàImmobiliare = Nothing, Optional ByVal pSoloPercentualeBilancioValido As Boolean = True) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CQuotaPersona))
        If Not AssignedAndSet(pAnagrafica) Then Return lColl
        For Each lQP As CQuotaPersona In Me.QuotePersona.Validi(True)
            If Not AssignedAndSet(lQP.LinkAnagrafica) OrElse lQP.LinkAnagrafica.Id <> pAnagrafica.Id Then Continue For
            If AssignedAndSet(pRuolo) AndAlso (Not AssignedAndSet(lQP.LinkTipoRuolo) OrElse lQP.LinkTipoRuolo.Id <> pRuolo.Id) Then Continue For
            If AssignedAndSet(pUI) AndAlso (Not AssignedAndSet(lQP.LinkUI) OrElse lQP.LinkUI.Id <> pUI.Id) Then Continue For
            If pSoloPercentualeBilancioValido AndAlso lQP.Percentuale <= 0 Then Continue For
            lColl.AggiungiNuovo(lQP, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>
    ''' The sub-account of pEsercizio that stands for pSottocapitolo: same chapter code or name and
    ''' same sub-account code and description (the description alone when codes differ).
    ''' </summary>
    Public Function GetSottocapitoloCorrispondente(ByVal pSottocapitolo As CSottocapitolo, ByVal pEsercizio As CEsercizio) As CSottocapitolo
        Dim lPerDescrizione As CSottocapitolo = Nothing
        If Not AssignedAndSet(pSottocapitolo) OrElse Not AssignedAndSet(pEsercizio) Then Return Nothing
        For Each lCapitolo As CCapitolo In pEsercizio.Capitoli(False)
            If AssignedAndSet(pSottocapitolo.LinkCapitolo) AndAlso lCapitolo.Codice.ToLower <> pSottocapitolo.LinkCapitolo.Codice.ToLower AndAlso lCapitolo.Nome.ToLower <> pSottocapitolo.LinkCapitolo.Nome.ToLower Then Continue For
            For Each lSott As CSottocapitolo In lCapitolo.Sottocapitoli.Validi(True)
                If lSott.Descrizione.ToLower = pSottocapitolo.Descrizione.ToLower Then
                    If lSott.Codice.ToLower = pSottocapitolo.Codice.ToLower Then Return lSott
                    If lPerDescrizione Is Nothing Then lPerDescrizione = lSott
                End If
            Next
        Next
        Return lPerDescrizione
    End Function

    Public Sub AggiornaLogSottocapitoloNonPresenteInAltroEsercizio(ByRef pLog As List(Of CMessaggio), ByVal pSottocapitolo As CSottocapitolo, ByVal pEsercizio As CEsercizio, Optional ByVal pGruppoLog As String = "")
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        Dim lMsg As New CMessaggio(My.Resources.Lvw_Warning16, pSottocapitolo.CreaDescrizioneLunga() & ": sottocapitolo non presente nell'esercizio " & pEsercizio.NomeEsteso, pGruppoLog)
        If LOG_TrovaElemento(pLog, lMsg) Is Nothing Then pLog.Add(lMsg)
    End Sub

    Public Sub AggiornaLogQuotaPersonaNonPresenteInAltroEsercizio(ByRef pLog As List(Of CMessaggio), ByVal pQuota As CQuotaPersona, ByVal pEsercizio As CEsercizio, Optional ByVal pGruppoLog As String = "")
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        Dim lMsg As New CMessaggio(My.Resources.Lvw_Warning16, pQuota.CreaDescrizioneLunga() & ": nominativo non presente nell'esercizio " & pEsercizio.NomeEsteso, pGruppoLog)
        If LOG_TrovaElemento(pLog, lMsg) Is Nothing Then pLog.Add(lMsg)
    End Sub

    ''' <summary>
    ''' The linked years that end before this one starts (with pRicorsivo, also the years linked to
    ''' those), latest first; with pIncludiQuesto this year comes first.
    ''' </summary>
    Public Function GetEserciziPrecedentiCollegati(Optional ByVal pIncludiQuesto As Boolean = False, Optional ByVal pRicorsivo As Boolean = False) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CEsercizio))
        Dim lPrecedenti As New CPerCollection(GetType(CEsercizio))
        AggiungiPrecedenti(Me, lPrecedenti, pRicorsivo)
        Dim lLista As New List(Of CEsercizio)
        For Each lEs As CEsercizio In lPrecedenti
            lLista.Add(lEs)
        Next
        lLista.Sort(Function(a, b) b.DataFine.CompareTo(a.DataFine))
        If pIncludiQuesto Then lColl.AggiungiNuovo(Me, -1, Nothing, True, Nothing, True)
        For Each lEs As CEsercizio In lLista
            lColl.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    Private Shared Sub AggiungiPrecedenti(ByVal pEsercizio As CEsercizio, ByVal pColl As CPerCollection, ByVal pRicorsivo As Boolean)
        For Each lColl As CEsercizioCollegato In pEsercizio.EserciziCollegati.Validi(True)
            Dim lEs As CEsercizio = lColl.LinkEsercizio
            If AssignedAndSet(lEs) AndAlso lEs.DataFine < pEsercizio.DataInizio AndAlso pColl.TrovaConId(lEs.Id) Is Nothing Then
                pColl.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
                If pRicorsivo Then AggiungiPrecedenti(lEs, pColl, True)
            End If
        Next
    End Sub

#Region "Conti"

    ''' <summary>True when the bridge's account is of one of the bank types pTipi (none given: any).</summary>
    Private Shared Function ContoDiTipo(ByVal pPonte As CPonteEsercizioConto, ByVal pTipi As CPerCollection) As Boolean
        If pTipi Is Nothing OrElse pTipi.Count = 0 Then Return True
        Dim lConto As CContoCorrente = pPonte.LinkContoCondominio.LinkConto
        If Not AssignedAndSet(lConto) OrElse Not AssignedAndSet(lConto.LinkFiliale) OrElse Not AssignedAndSet(lConto.LinkFiliale.LinkBanca) OrElse Not AssignedAndSet(lConto.LinkFiliale.LinkBanca.LinkTipo) Then Return False
        Return pTipi.TrovaConId(lConto.LinkFiliale.LinkBanca.LinkTipo.Id) IsNot Nothing
    End Function

    ''' <summary>
    ''' The year's account bridges of the bank types pTipi: only the default one(s) with
    ''' pSoloPredefinito (all when none is default), only active ones with pSoloAttivi, only those
    ''' whose condominium account is active with pSoloAttiviDaCondominio, and, when pDescrizione is
    ''' given, only those whose description contains it.
    ''' </summary>
    Public Function GetPontiContiCorrenti(ByVal pSoloPredefinito As Boolean, ByVal pTipi As CPerCollection, ByVal pSoloAttivi As Boolean, ByVal pSoloAttiviDaCondominio As Boolean, ByVal pDescrizione As String) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CPonteEsercizioConto))
        For Each lPonte As CPonteEsercizioConto In Me.ContiEsercizio.Validi(True)
            If pSoloAttivi AndAlso Not lPonte.Attivo Then Continue For
            If pSoloAttiviDaCondominio AndAlso Not lPonte.LinkContoCondominio.Attivo Then Continue For
            If Not ContoDiTipo(lPonte, pTipi) Then Continue For
            If pDescrizione <> "" AndAlso Not lPonte.CreaDescrizioneLunga().ToLower.Contains(pDescrizione.ToLower) Then Continue For
            If pSoloPredefinito AndAlso Not lPonte.GetPredefinito() Then Continue For
            lColl.AggiungiNuovo(lPonte, -1, Nothing, True, Nothing, True)
        Next
        If lColl.Count = 0 AndAlso pSoloPredefinito Then Return GetPontiContiCorrenti(False, pTipi, pSoloAttivi, pSoloAttiviDaCondominio, pDescrizione)
        Return lColl
    End Function

    ''' <summary>The bank and postal accounts of the year (the default one alone with pSoloPredefinito, when there is one).</summary>
    Public Function GetContiCorrenti_BancaPosta(ByVal pSoloPredefinito As Boolean, ByVal pSoloAttivi As Boolean) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CContoCorrente))
        For Each lPonte As CPonteEsercizioConto In GetPontiContiCorrenti(pSoloPredefinito, Catalogo_GetBancaPostaCassa(True, False), pSoloAttivi, False, "")
            lColl.AggiungiNuovo(lPonte.LinkContoCondominio.LinkConto, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>
    ''' The year's default bank or postal account bridge (the one with IBAN pIBAN when given); the
    ''' first one when none is default. pSoloAttivi keeps to active bridges.
    ''' </summary>
    Public Function GetPonteEsercizioContoPredefinito_BancaPosta(Optional ByVal pSoloAttivi As Boolean = True, Optional ByVal pIBAN As String = "") As CPonteEsercizioConto
        Dim lPonti As CPerCollection = GetPontiContiCorrenti(pIBAN = "", Catalogo_GetBancaPostaCassa(True, False), pSoloAttivi, False, "")
        For Each lPonte As CPonteEsercizioConto In lPonti
            If pIBAN = "" OrElse lPonte.LinkContoCondominio.LinkConto.IBAN.Replace(" ", "").ToUpper = pIBAN.Replace(" ", "").ToUpper Then Return lPonte
        Next
        Return Nothing
    End Function

    ''' <summary>The year's cash account bridge (the default one when there are several).</summary>
    Public Function GetContoCorrente_Cassa() As CPonteEsercizioConto
        Dim lPonti As CPerCollection = GetPontiContiCorrenti(True, Catalogo_GetBancaPostaCassa(False, True), True, False, "")
        If lPonti.Count > 0 Then Return lPonti(0)
        Return Nothing
    End Function

    ''' <summary>Adds to the year every active account of its condominium it does not have yet.</summary>
    Public Sub InizializzaConti()
        For Each lContoCond As CPonteCondominioConto In Me.ContiCondominio.Validi(True)
            If Not lContoCond.Attivo Then Continue For
            Dim lPresente As Boolean = False
            For Each lPonte As CPonteEsercizioConto In Me.ContiEsercizio.Validi(True)
                If AssignedAndSet(lPonte.LinkContoCondominio) AndAlso lPonte.LinkContoCondominio.Id = lContoCond.Id Then lPresente = True
            Next
            If Not lPresente Then lContoCond.CreaContoEsercizio(Me)
        Next
    End Sub

#End Region

#Region "Piano dei conti"

    ''' <summary>
    ''' Gives the year a millesimal table coded pCodiceTabella with a chapter pNomeCapitolo and a
    ''' sub-account pNomeSottocapitolo (coded pCodiceSottocapitolo), reusing those already there
    ''' unless pCreaSempre, and stores them. A failure goes to pLog.
    ''' </summary>
    Public Function InizializzaEsercizioConTabellaCapitolo(ByVal pCreaSempre As Boolean, ByVal pCodiceTabella As String, ByVal pNomeCapitolo As String, ByVal pCodiceSottocapitolo As String,
                                                           ByVal pNomeSottocapitolo As String, Optional ByVal pDescrizioneTabella As String = "", Optional ByRef pLog As List(Of CMessaggio) = Nothing,
                                                           Optional ByVal pGruppoLog As String = "") As Boolean
        Dim lTabella As CTabellaMillesimale = Nothing
        Dim lCapitolo As CCapitolo = Nothing
        Dim lSott As CSottocapitolo = Nothing

        If Not pCreaSempre Then
            For Each lTab As CTabellaMillesimale In Me.TabelleMillesimali.Validi(True)
                If lTab.Codice.ToLower = pCodiceTabella.ToLower Then lTabella = lTab
            Next
        End If
        If lTabella Is Nothing Then
            lTabella = Me.TabelleMillesimali.AggiungiNuovo()
            lTabella.LinkEsercizio = Me
            lTabella.Codice = pCodiceTabella
            lTabella.Descrizione = If(pDescrizioneTabella <> "", pDescrizioneTabella, pNomeCapitolo)
            lTabella.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiTabelleMillesimale").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoTabellaMillesimale.eTTM_Millesimi, False)
        End If
        If Me.State <> PerState.psNoModificato AndAlso Persisti(True, True) <> SqlRisultato.srOk Then
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella creazione della tabella " & pCodiceTabella & " nell'esercizio " & Me.NomeEsteso, pGruppoLog))
            Return False
        End If

        If Not pCreaSempre Then
            For Each lCap As CCapitolo In Me.Capitoli(True)
                If lCap.Nome.ToLower = pNomeCapitolo.ToLower Then lCapitolo = lCap
            Next
        End If
        If lCapitolo Is Nothing Then
            lCapitolo = New CCapitolo
            lCapitolo.LinkEsercizio = Me
            lCapitolo.LinkTabellaMillesimale = lTabella
            lCapitolo.Codice = pCodiceTabella
            lCapitolo.Nome = pNomeCapitolo
            lCapitolo.UsaDateEsercizio = True
            lCapitolo.DataInizio = Me.DataInizio
            lCapitolo.DataFine = Me.DataFine
        End If
        If Not pCreaSempre Then
            For Each lS As CSottocapitolo In lCapitolo.Sottocapitoli.Validi(True)
                If lS.Descrizione.ToLower = pNomeSottocapitolo.ToLower Then lSott = lS
            Next
        End If
        If lSott Is Nothing Then
            lSott = lCapitolo.Sottocapitoli.AggiungiNuovo()
            lSott.LinkCapitolo = lCapitolo
            lSott.LinkEsercizio = Me
            lSott.Codice = pCodiceSottocapitolo
            lSott.Descrizione = pNomeSottocapitolo
            lSott.UsaTabellaCapitolo = True
            lSott.LinkTabellaMillesimale = lTabella
            lSott.UsaDateCapitolo = True
            lSott.DataInizio = lCapitolo.DataInizio
            lSott.DataFine = lCapitolo.DataFine
        End If
        If lCapitolo.State <> PerState.psNoModificato AndAlso lCapitolo.Persisti(True, True) <> SqlRisultato.srOk Then
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella creazione del capitolo " & pNomeCapitolo & " nell'esercizio " & Me.NomeEsteso, pGruppoLog))
            Return False
        End If
        Me.Capitoli(True)
        Return True
    End Function

#End Region

End Class
