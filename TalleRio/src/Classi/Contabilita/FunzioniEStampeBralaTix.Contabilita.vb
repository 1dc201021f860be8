''' <summary>
''' Accounting helpers that callers name through FunzioniEStampeBralaTix: credit notes, stored
''' supplier invoices, and the financial year that fits a date.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

#Region "Fatture"

    ''' <summary>True for the credit note document types (TD04, TD08).</summary>
    Public Function FATTURA_IsNotaCredito(ByVal pTipo As CCatalogo) As Boolean
        If Not AssignedAndSet(pTipo) Then Return False
        Select Case pTipo.Valore.ToUpper
            Case "TD04", "TD08", "NC"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>The stored invoice received through the given partner with the given web id in the given year.</summary>
    Public Function FATTURA_EsisteInRendiconto(ByVal pTipoGestore As eFattureTelematiche_Partner, ByVal pIdWeb As String, ByVal pAnnoDocumento As Integer) As CFattura
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CFattura))
        lColl.ListaOrdinamenti.Clear()
        lColl.ListaCondizioni.AggiungiFiltro("", "Gestore", " = ", CInt(pTipoGestore))
        lColl.ListaCondizioni.AggiungiFiltro("", "Id_Web", " = ", MainDB.SqlString(pIdWeb))
        If pAnnoDocumento <> 0 Then
            lColl.ListaCondizioni.AggiungiFiltro("", "Data", " >= ", MainDB.SqlDate(New Date(pAnnoDocumento, 1, 1)))
            lColl.ListaCondizioni.AggiungiFiltro("", "Data", " <= ", MainDB.SqlDate(New Date(pAnnoDocumento, 12, 31)))
        End If
        lColl.Carica()
        If lColl.Count > 0 Then Return lColl(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' The stored invoice of the supplier with that date and type: by number (ignoring case and
    ''' spaces) or, with pCercaPerImporto, by total (pNumeroAggiuntivo is then also accepted as
    ''' number); only in a condominium of tax code pCFCondominio when given.
    ''' </summary>
    Public Function FATTURA_EsisteInRendiconto(ByVal pAnagrafica As CAnagrafica, ByVal pData As Date, ByVal pTipo As CCatalogo, ByVal pNumero As String, ByVal pImporto As Decimal,
                                              ByVal pCFCondominio As String, ByVal pCercaPerImporto As Boolean, Optional ByVal pNumeroAggiuntivo As String = "") As CFattura
        If Not AssignedAndSet(pAnagrafica) Then Return Nothing
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CFattura))
        lColl.ListaOrdinamenti.Clear()
        lColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", pAnagrafica.Id)
        If pData <> Date.MinValue Then lColl.ListaCondizioni.AggiungiFiltro("", "Data", " = ", MainDB.SqlDate(pData))
        If AssignedAndSet(pTipo) Then lColl.ListaCondizioni.AggiungiFiltro("", "Id_Tipo", " = ", pTipo.Id)
        lColl.Carica()
        For Each lFattura As CFattura In lColl
            If pCFCondominio <> "" AndAlso AssignedAndSet(lFattura.LinkRegistrazioneContabile) AndAlso AssignedAndSet(lFattura.LinkRegistrazioneContabile.LinkEsercizio) Then
                Dim lCondominio As CCondominio = lFattura.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio
                If AssignedAndSet(lCondominio) AndAlso lCondominio.CodiceFiscale <> "" AndAlso lCondominio.CodiceFiscale.ToUpper <> pCFCondominio.ToUpper Then Continue For
            End If
            If pNumero <> "" AndAlso NumeroUguale(lFattura.Numero, pNumero) Then Return lFattura
            If pCercaPerImporto Then
                If lFattura.Totale = pImporto OrElse (pNumeroAggiuntivo <> "" AndAlso NumeroUguale(lFattura.Numero, pNumeroAggiuntivo)) Then Return lFattura
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The stored invoice of the supplier with this tax code or VAT number, date, type and number.</summary>
    Public Function FATTURA_EsisteInRendiconto(ByVal pCodiceFiscale As String, ByVal pPartitaIVA As String, ByVal pData As Date, ByVal pTipo As CCatalogo, ByVal pNumero As String) As CFattura
        Dim lFattura As CFattura = Nothing
        If pCodiceFiscale <> "" Then lFattura = FATTURA_CercaPerCodice("CF", pCodiceFiscale, pData, pTipo, pNumero)
        If lFattura Is Nothing AndAlso pPartitaIVA <> "" Then lFattura = FATTURA_CercaPerCodice("PIva", pPartitaIVA, pData, pTipo, pNumero)
        Return lFattura
    End Function

    Private Function FATTURA_CercaPerCodice(ByVal pCampo As String, ByVal pCodice As String, ByVal pData As Date, ByVal pTipo As CCatalogo, ByVal pNumero As String) As CFattura
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CAnagrafica))
        lColl.ListaOrdinamenti.Clear()
        lColl.ListaCondizioni.AggiungiFiltro("", "Upper(" & pCampo & ")", " = ", MainDB.SqlString(pCodice.ToUpper))
        lColl.Carica()
        For Each lAnagrafica As CAnagrafica In lColl
            Dim lFattura As CFattura = FATTURA_EsisteInRendiconto(lAnagrafica, pData, pTipo, pNumero, 0, "", False)
            If Assigned(lFattura) Then Return lFattura
        Next
        Return Nothing
    End Function

    Private Function NumeroUguale(ByVal pA As String, ByVal pB As String) As Boolean
        Return pA.Replace(" ", "").ToUpper = pB.Replace(" ", "").ToUpper
    End Function

#End Region

#Region "Esercizi"

    ''' <summary>The year types of a competence: ordinary ("ORD" and "INI"), extraordinary (the others), or all.</summary>
    Public Function ESERCIZIO_GetTipiCoerenti(ByVal pCompetenza As eCompetenzaEsercizio) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CCatalogo))
        For Each lTipo As CCatalogo In MainDB.TrovaCollezioneGlobale("TipiEsercizi")
            Dim lOrdinario As Boolean = (lTipo.Valore = "ORD" OrElse lTipo.Valore = "INI")
            If pCompetenza = eCompetenzaEsercizio.Tutti OrElse (pCompetenza = eCompetenzaEsercizio.Ordinario) = lOrdinario Then
                lColl.AggiungiNuovo(lTipo, -1, Nothing, True, Nothing, True)
            End If
        Next
        Return lColl
    End Function

    ''' <summary>
    ''' The year of pCondominio, of one of the types pTipi (none given: any), whose period contains
    ''' pData; with pSoloAttivi only open years. Nothing when none fits.
    ''' </summary>
    Public Function ESERCIZIO_Trova(ByVal pCondominio As CCondominio, ByVal pData As Date, Optional ByVal pTipi As CPerCollection = Nothing, Optional ByVal pSoloAttivi As Boolean = False) As CEsercizio
        If Not AssignedAndSet(pCondominio) Then Return Nothing
        For Each lEs As CEsercizio In pCondominio.Esercizi
            If Not lEs.Valido Then Continue For
            If pSoloAttivi AndAlso Not lEs.Attivo Then Continue For
            If lEs.DataInizio > pData OrElse lEs.DataFine < pData Then Continue For
            If Assigned(pTipi) AndAlso pTipi.Count > 0 Then
                If Not AssignedAndSet(lEs.LinkTipo) OrElse pTipi.TrovaConId(lEs.LinkTipo.Id) Is Nothing Then Continue For
            End If
            Return lEs
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The year of the same condominium and competence as pEsercizio that contains pData
    ''' (pEsercizio itself when it does). With pSoloAttivi only open years; when none fits,
    ''' pEsercizio is returned unless pNothingSeNonTrovato.
    ''' </summary>
    Public Function ESERCIZIO_GetCoerente(ByVal pEsercizio As CEsercizio, ByVal pData As Date, Optional ByVal pSoloAttivi As Boolean = False, Optional ByVal pNothingSeNonTrovato As Boolean = False) As CEsercizio
        If Not AssignedAndSet(pEsercizio) Then Return Nothing
        If pEsercizio.DataInizio <= pData AndAlso pData <= pEsercizio.DataFine AndAlso (Not pSoloAttivi OrElse pEsercizio.Attivo) Then Return pEsercizio
        Dim lTrovato As CEsercizio = ESERCIZIO_Trova(pEsercizio.LinkCondominio, pData, ESERCIZIO_GetTipiCoerenti(pEsercizio.GetCompetenza()), pSoloAttivi)
        If Assigned(lTrovato) Then Return lTrovato
        If pNothingSeNonTrovato Then Return Nothing
        Return pEsercizio
    End Function

#End Region

#Region "Anticipi"

    ''' <summary>
    ''' Shows the causes of the studio's advances (the TipiAnticipi catalogue). With pScelta the list
    ''' is a picker and the chosen cause is returned (Nothing when cancelled); otherwise it is the
    ''' editable list, modal when pModale, and Nothing is returned.
    ''' </summary>
    Public Function ANTICIPI_MostraCausali(ByVal pScelta As Boolean, ByVal pFormChiamante As Object, ByVal pControlloChiamante As Object, ByVal pModale As Boolean) As CCatalogo
        Dim lColl As New CPerCollection(True, pFormChiamante, MainDB)
        lColl.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", MainDB.SqlString("Anticipi"), True, "", "FiltroDominio"))
        lColl.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", MainDB.SqlString("TipiAnticipi"), True, "", "FiltroSotto_Dominio"))
        lColl.LimitaRecordRisultati = False
        lColl.CaricaElementi(GetType(CCatalogo), "Causali anticipi", True)
        Dim lParent As Object = Nothing
        If Not pModale AndAlso Not pScelta AndAlso System.Windows.Forms.Application.OpenForms.Count > 0 Then lParent = System.Windows.Forms.Application.OpenForms(0)
        Dim lRis As Object = MainController.CreaForm(lColl, Nothing, pControlloChiamante, lParent, Nothing, pFormChiamante, Nothing, pScelta, If(pModale OrElse pScelta, CObj(True), Nothing))
        If pScelta Then Return TryCast(lRis, CCatalogo)
        Return Nothing
    End Function

#End Region

#Region "Ripartizione: scarti, quote, regole"

    ''' <summary>
    ''' Adds the rounding remainder pScarto to the lines pDettagli (CRegistrazioneContabile_Dettaglio)
    ''' by pCriterio: all to the first line (AlPrimo, also when the criterion is unknown), to a random
    ''' line (Random), or in equal cents over all lines, the cents left over going one each from the
    ''' first line (PartiUguali).
    ''' </summary>
    Public Sub REG_AddebitaScarto(ByVal pDettagli As CPerCollection, ByVal pScarto As Decimal, ByVal pCriterio As eCriterioAddebitoScarto)
        pScarto = Math.Round(pScarto, 2, MidpointRounding.AwayFromZero)
        If pScarto = 0 OrElse pDettagli Is Nothing OrElse pDettagli.Count = 0 Then Exit Sub
        Dim lRighe As New List(Of CRegistrazioneContabile_Dettaglio)
        For Each lRiga As CRegistrazioneContabile_Dettaglio In pDettagli
            lRighe.Add(lRiga)
        Next
        Select Case pCriterio
            Case eCriterioAddebitoScarto.Random
                Dim lCaso As New Random()
                lRighe(lCaso.Next(0, lRighe.Count)).Importo += pScarto
            Case eCriterioAddebitoScarto.PartiUguali
                Dim lCentesimi As Long = CLng(pScarto * 100)
                Dim lSegno As Long = If(lCentesimi < 0, -1L, 1L)
                Dim lPerRiga As Long = Math.Abs(lCentesimi) \ lRighe.Count
                Dim lResto As Long = Math.Abs(lCentesimi) Mod lRighe.Count
                For i As Integer = 0 To lRighe.Count - 1
                    Dim lQuota As Long = lPerRiga + If(i < lResto, 1L, 0L)
                    If lQuota <> 0 Then lRighe(i).Importo += CDec(lSegno * lQuota) / 100D
                Next
            Case Else
                lRighe(0).Importo += pScarto
        End Select
    End Sub

    ''' <summary>
    ''' The quotas of pEsercizio that correspond to pQuota (which may belong to another year): those of
    ''' the same unit and role, and, unless pTuttiINominativiDellaUI, of the same person too. With
    ''' pSoloValideAllaData only those valid at pData are kept.
    ''' </summary>
    Public Function GetQuotaPersonaDaQuotaPersona(ByVal pQuota As CQuotaPersona, ByVal pEsercizio As CEsercizio, ByVal pData As Date, ByVal pTuttiINominativiDellaUI As Boolean, ByVal pSoloValideAllaData As Boolean) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CQuotaPersona))
        If Not AssignedAndSet(pQuota) OrElse Not AssignedAndSet(pEsercizio) Then Return lColl
        For Each lQP As CQuotaPersona In pEsercizio.QuotePersona.Validi(True)
            If AssignedAndSet(pQuota.LinkUI) Then
                If Not AssignedAndSet(lQP.LinkUI) OrElse lQP.LinkUI.Id <> pQuota.LinkUI.Id Then Continue For
            End If
            If AssignedAndSet(pQuota.LinkTipoRuolo) AndAlso AssignedAndSet(lQP.LinkTipoRuolo) AndAlso lQP.LinkTipoRuolo.Id <> pQuota.LinkTipoRuolo.Id Then Continue For
            If Not pTuttiINominativiDellaUI Then
                If Not AssignedAndSet(lQP.LinkAnagrafica) OrElse Not AssignedAndSet(pQuota.LinkAnagrafica) OrElse lQP.LinkAnagrafica.Id <> pQuota.LinkAnagrafica.Id Then Continue For
            End If
            If pSoloValideAllaData AndAlso pData <> Date.MinValue AndAlso Not lQP.ValidaAllaData(pData) Then Continue For
            lColl.AggiungiNuovo(lQP, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>True when the rule's flow code fits pCodice: equal (case and spaces ignored), or
    ''' matching it as a pattern with * or % wildcards; with pAncheConLikeInverso also when either
    ''' contains the other.</summary>
    Private Function REGOLARIPARTIZIONE_CodiceCorrisponde(ByVal pCodiceRegola As String, ByVal pCodice As String, ByVal pAncheConLikeInverso As Boolean) As Boolean
        Dim lRegola As String = pCodiceRegola.Trim.ToUpper
        Dim lCodice As String = pCodice.Trim.ToUpper
        If lRegola = "" OrElse lCodice = "" Then Return False
        If lRegola = lCodice Then Return True
        If lRegola.Contains("*") OrElse lRegola.Contains("%") Then
            If lCodice Like lRegola.Replace("%", "*") Then Return True
        End If
        If pAncheConLikeInverso AndAlso (lRegola.Contains(lCodice) OrElse lCodice.Contains(lRegola)) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The years to search for rules: pEsercizio alone when given, else the condominium's years that
    ''' contain pData (all when no date), latest first; pSoloEserciziConQuestoCC keeps the years that
    ''' use that bank account.
    ''' </summary>
    Private Function REGOLARIPARTIZIONE_Esercizi(ByVal pCondominio As CCondominio, ByVal pEsercizio As CEsercizio, ByVal pData As Date, ByVal pSoloEserciziConQuestoCC As CContoCorrente) As List(Of CEsercizio)
        Dim lLista As New List(Of CEsercizio)
        If AssignedAndSet(pEsercizio) Then
            lLista.Add(pEsercizio)
            Return lLista
        End If
        If Not AssignedAndSet(pCondominio) Then Return lLista
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CEsercizio))
        lColl.LimitaRecordRisultati = False
        lColl.ListaOrdinamenti.Clear()
        lColl.ListaCondizioni.AggiungiFiltro("", "Id_Condominio", " = ", pCondominio.Id)
        If pData <> Date.MinValue Then
            lColl.ListaCondizioni.AggiungiFiltro("", "Data_Inizio", " <= ", MainDB.SqlDate(pData))
            lColl.ListaCondizioni.AggiungiFiltro("", "Data_Fine", " >= ", MainDB.SqlDate(pData))
        End If
        lColl.ListaOrdinamenti.Add("Data_Inizio Desc")
        lColl.Carica()
        For Each lEs As CEsercizio In lColl
            If AssignedAndSet(pSoloEserciziConQuestoCC) Then
                Dim lTrovato As Boolean = False
                For Each lConto As CContoCorrente In lEs.GetContiCorrenti_BancaPosta(False, False)
                    If lConto.Id = pSoloEserciziConQuestoCC.Id Then lTrovato = True : Exit For
                Next
                If Not lTrovato Then Continue For
            End If
            lLista.Add(lEs)
        Next
        Return lLista
    End Function

    ''' <summary>
    ''' The allocation rule of the condominium for the utility flow code pCodiceFlusso: searched in
    ''' pEsercizio, or, without one, in the condominium's years containing pData (latest first).
    ''' pSoloConDettagli skips rules without lines. Nothing when none fits.
    ''' </summary>
    Public Function REGOLARIPARTIZIONE_Trova(ByVal pCondominio As CCondominio, ByVal pCodiceFlusso As String, ByVal pEsercizio As CEsercizio, Optional ByVal pSoloConDettagli As Boolean = False, Optional ByVal pAncheConLikeInverso As Boolean = False, Optional ByVal pData As Date = Nothing, Optional ByVal pSoloEserciziConQuestoCC As CContoCorrente = Nothing) As CRegolaDiRipartizione
        If pCodiceFlusso.Trim = "" Then Return Nothing
        Dim lEsercizi As List(Of CEsercizio) = REGOLARIPARTIZIONE_Esercizi(pCondominio, pEsercizio, pData, pSoloEserciziConQuestoCC)
        ' Exact (or wildcard) matches first, in any year; the looser match only afterwards.
        For Each lInverso As Boolean In New Boolean() {False, True}
            If lInverso AndAlso Not pAncheConLikeInverso Then Exit For
            For Each lEs As CEsercizio In lEsercizi
                For Each lRegola As CRegolaDiRipartizione In lEs.RegoleDiRipartizione.Validi(True)
                    If pSoloConDettagli AndAlso lRegola.Dettagli.Validi(True).Count = 0 Then Continue For
                    If REGOLARIPARTIZIONE_CodiceCorrisponde(lRegola.CodiceFlusso, pCodiceFlusso, lInverso) Then Return lRegola
                Next
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>The rule for the first of the flow codes pCodiciFlusso (CFattureTelematiche_CodiceFlusso) that has one.</summary>
    Public Function REGOLARIPARTIZIONE_Trova(ByVal pCondominio As CCondominio, ByVal pCodiciFlusso As CPerCollection, ByVal pEsercizio As CEsercizio, Optional ByVal pSoloConDettagli As Boolean = False, Optional ByVal pAncheConLikeInverso As Boolean = False, Optional ByVal pData As Date = Nothing, Optional ByVal pSoloEserciziConQuestoCC As CContoCorrente = Nothing) As CRegolaDiRipartizione
        If pCodiciFlusso Is Nothing Then Return Nothing
        For Each lCodice As CFattureTelematiche_CodiceFlusso In pCodiciFlusso
            Dim lRegola As CRegolaDiRipartizione = REGOLARIPARTIZIONE_Trova(pCondominio, lCodice.Valore, pEsercizio, pSoloConDettagli, pAncheConLikeInverso, pData, pSoloEserciziConQuestoCC)
            If Assigned(lRegola) Then Return lRegola
        Next
        Return Nothing
    End Function

#End Region

#Region "Menu contestuale degli allegati"

    ''' <summary>
    ''' Fills the context submenu with the attachments pAllegati of pPadre: one item per attachment
    ''' (description and date) that opens its file, or its card when the file is missing; then, when
    ''' there is a parent, "Nuovo allegato..." which adds an attachment to it. Without items the menu
    ''' is disabled.
    ''' </summary>
    Public Sub MNU_ALLEGATI_ImpostaMenuContestuale(ByVal pMenu As System.Windows.Forms.ToolStripMenuItem, ByVal pAllegati As CPerCollection, ByVal pPadre As CPerElement)
        If pMenu Is Nothing Then Exit Sub
        pMenu.DropDownItems.Clear()
        If pAllegati IsNot Nothing Then
            For Each lAllegato As CAllegato In pAllegati.Validi(True)
                Dim vAllegato As CAllegato = lAllegato
                Dim lTesto As String = vAllegato.Descrizione
                If lTesto = "" Then lTesto = IO.Path.GetFileName(vAllegato.Percorso)
                If vAllegato.Data <> Date.MinValue Then lTesto &= " (" & FormattaData(vAllegato.Data, eTipoFormatoData.eTFD_Italiano) & ")"
                Dim lVoce As New System.Windows.Forms.ToolStripMenuItem(lTesto)
                AddHandler lVoce.Click, Sub(s, e)
                                            Dim lFile As String = vAllegato.GetPercorsoCompleto()
                                            If lFile <> "" AndAlso IO.File.Exists(lFile) Then
                                                MSShell_ApriFile(lFile)
                                            Else
                                                vAllegato.RichiamaModifica(s, Nothing)
                                            End If
                                        End Sub
                pMenu.DropDownItems.Add(lVoce)
            Next
        End If
        If pPadre IsNot Nothing AndAlso pAllegati IsNot Nothing Then
            If pMenu.DropDownItems.Count > 0 Then pMenu.DropDownItems.Add(New System.Windows.Forms.ToolStripSeparator())
            Dim vPadre As CPerElement = pPadre
            Dim vAllegati As CPerCollection = pAllegati
            Dim lNuovo As New System.Windows.Forms.ToolStripMenuItem("Nuovo allegato...")
            AddHandler lNuovo.Click, Sub(s, e)
                                         Dim lAll As CAllegato = CType(vAllegati.AggiungiNuovo(), CAllegato)
                                         lAll.LinkOggetto = vPadre
                                         lAll.Descrizione = lAll.ProponiDescrizioneDaOggettoCollegato()
                                         lAll.Data = lAll.ProponiDataDaOggettoCollegato()
                                         lAll.RichiamaModifica(s, Nothing)
                                     End Sub
            pMenu.DropDownItems.Add(lNuovo)
        End If
        pMenu.Enabled = pMenu.DropDownItems.Count > 0
    End Sub

#End Region

#Region "Scelta degli esercizi"

    ''' <summary>
    ''' Opens the choice list of the financial years (of pCondominio when given, of all condominiums
    ''' otherwise; only open years with pSoloAttivi) and returns the chosen ones, Nothing when the user
    ''' cancels. pEserciziPreselezionati are ticked already; pTitolo names the list; with
    ''' pSelezioneSingola only one year can be chosen; pSender and pTipoScelta are passed to the list.
    ''' </summary>
    Public Function SelezionaEsercizi(Optional ByVal pFormChiamante As Form = Nothing, Optional ByVal pControlChiamante As Control = Nothing,
                                      Optional ByVal pCondominio As CCondominio = Nothing, Optional ByVal pSoloAttivi As Boolean = False,
                                      Optional ByVal pEserciziPreselezionati As CPerCollection = Nothing, Optional ByVal pSender As Object = Nothing,
                                      Optional ByVal pTitolo As String = "", Optional ByVal pSelezioneSingola As Boolean = False,
                                      Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito) As CPerCollection
        Dim vLista As New CPerCollection(True, pFormChiamante, MainDB)
        Dim vSelezionati As CPerCollection = Nothing
        Dim vRis As Object

        vLista.CaricaElementi(GetType(CEsercizio), If(pTitolo <> "", pTitolo, "Elenco esercizi"), False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        vLista.LimitaRecordRisultati = False
        If AssignedAndSet(pCondominio) Then vLista.ListaCondizioni.AggiungiFiltro("", "Id_Condominio", " = ", pCondominio.Id)
        If pSoloAttivi Then vLista.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", "'S'")
        vLista.ListaOrdinamenti.Add("Id_Condominio")
        vLista.ListaOrdinamenti.Add("Data_Inizio DESC")
        vLista.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        vLista.StatoDiRicerca = True
        vLista.MultiSelezione = Not pSelezioneSingola
        vLista.TipoScelta = pTipoScelta
        vLista.SetTuttiSelezionati(False, pFormChiamante)
        If pEserciziPreselezionati IsNot Nothing Then
            For Each vEs As CEsercizio In pEserciziPreselezionati
                Dim vInLista As CPerElement = vLista.TrovaConId(vEs.Id)
                If vInLista IsNot Nothing Then vLista.SettaInSelezionati(vInLista, True)
            Next
        End If

        Dim vParent As Object = Nothing
        If Application.OpenForms.Count > 0 Then vParent = Application.OpenForms(0)
        vRis = MainController.CreaForm(vLista, pSender, pControlChiamante, vParent, Nothing, pFormChiamante, pFormChiamante, True, True, False)
        If vLista.MultiSelezione Then
            If vRis IsNot Nothing AndAlso TypeOf vRis Is Boolean AndAlso CBool(vRis) Then
                vSelezionati = New CPerCollection(GetType(CEsercizio), Nothing, MainDB)
                vSelezionati.AggiungiSottoCollezione(vLista.Selezionati)
            End If
        ElseIf TypeOf vRis Is CEsercizio Then
            vSelezionati = New CPerCollection(GetType(CEsercizio), Nothing, MainDB)
            vSelezionati.AggiungiNuovo(vRis)
        End If

        vLista.Free(pFormChiamante)
        vLista.StatoDiRicerca = False
        Return vSelezionati
    End Function

    ''' <summary>
    ''' Opens the choice list of the financial years of pCondominio (all when Nothing; only open ones
    ''' with pSoloAttivi) and returns the chosen one, Nothing when the user cancels.
    ''' </summary>
    Public Function SelezionaEsercizio(ByVal pFormChiamante As Form, Optional ByVal pControlChiamante As Control = Nothing,
                                       Optional ByVal pCondominio As CCondominio = Nothing, Optional ByVal pSoloAttivi As Boolean = False,
                                       Optional ByVal pTitolo As String = "", Optional ByVal pSender As Object = Nothing,
                                       Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito) As CEsercizio
        Dim vScelti As CPerCollection = SelezionaEsercizi(pFormChiamante, pControlChiamante, pCondominio, pSoloAttivi, Nothing, pSender, pTitolo, True, pTipoScelta)
        If COLL_IsNotEmpty(vScelti) Then Return CType(vScelti(0), CEsercizio)
        Return Nothing
    End Function

#End Region

End Module
