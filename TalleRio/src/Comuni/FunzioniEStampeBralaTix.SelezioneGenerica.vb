''' <summary>
''' Scelta di elementi da una collezione già caricata, con la lista di scelta del programma.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Apre la lista di scelta (multipla) degli elementi di pCollezione, della classe pTipo, ordinati
    ''' per pCampoRaggruppamento e poi per pCampoOrdinamento (campi anche calcolati; vuoti = ordine
    ''' della collezione), con già spuntati quelli di pGiàSelezionati (confrontati per Id).
    ''' Restituisce gli elementi scelti, Nothing se l'utente annulla.
    ''' </summary>
    Public Function SelezionaGenericoDaCollection(ByVal pFormChiamante As Form, ByVal pCollezione As CPerCollection, ByVal pGiàSelezionati As CPerCollection,
                                                  ByVal pTipoScelta As eTipoSceltaCollection, ByVal pCampoRaggruppamento As String,
                                                  ByVal pCampoOrdinamento As String, ByVal pTipo As Type) As CPerCollection
        Return SelezionaDaCollection(pFormChiamante, Nothing, pCollezione, pGiàSelezionati, True, pTipoScelta, pCampoRaggruppamento, pCampoOrdinamento, pTipo, Nothing)
    End Function

    ''' <summary>
    ''' La scelta da una collezione caricata: con pMultiSelezione gli elementi spuntati, altrimenti
    ''' quello scelto (in una collezione di un elemento); Nothing se l'utente annulla. Gli elementi
    ''' restituiti sono anche segnati come selezionati.
    ''' </summary>
    Private Function SelezionaDaCollection(ByVal pFormChiamante As Form, ByVal pControlChiamante As Object, ByVal pCollezione As CPerCollection,
                                           ByVal pGiàSelezionati As CPerCollection, ByVal pMultiSelezione As Boolean,
                                           ByVal pTipoScelta As eTipoSceltaCollection, ByVal pCampoRaggruppamento As String,
                                           ByVal pCampoOrdinamento As String, ByVal pTipo As Type, ByVal pSender As Object) As CPerCollection
        Dim vTipo As Type = pTipo
        Dim vElementi As IEnumerable(Of CPerElement)
        Dim vLista As CPerCollection
        Dim vScelti As CPerCollection = Nothing
        Dim vRis As Object

        If pCollezione Is Nothing Then Return Nothing
        If vTipo Is Nothing Then vTipo = pCollezione.ClasseElementi
        vElementi = pCollezione.ToList()
        If pCampoRaggruppamento <> "" OrElse pCampoOrdinamento <> "" Then
            vElementi = vElementi.OrderBy(Function(x) ValoreCampoPerOrdinare(x, pCampoRaggruppamento)).ThenBy(Function(x) ValoreCampoPerOrdinare(x, pCampoOrdinamento)).ToList()
        End If

        vLista = New CPerCollection(vTipo, pFormChiamante, MainDB)
        For Each vEl As CPerElement In vElementi
            vLista.AggiungiNuovo(vEl, -1, Nothing, True, Nothing, True)
        Next
        vLista.LimitaRecordRisultati = False
        vLista.StatoDiRicerca = True
        vLista.MultiSelezione = pMultiSelezione
        vLista.TipoScelta = pTipoScelta
        vLista.SetTuttiSelezionati(False, pFormChiamante)
        If pGiàSelezionati IsNot Nothing Then
            For Each vSel As CPerElement In pGiàSelezionati
                Dim vInLista As CPerElement = vLista.TrovaConId(vSel.Id)
                If vInLista IsNot Nothing Then vLista.SettaInSelezionati(vInLista, True)
            Next
        End If

        vRis = MainController.CreaForm(vLista, pSender, pControlChiamante, Application.OpenForms(0), Nothing, pFormChiamante, pFormChiamante, True, True, False)
        If pMultiSelezione Then
            If TypeOf vRis Is Boolean AndAlso CBool(vRis) Then
                vScelti = New CPerCollection(vTipo, Nothing, MainDB)
                For Each vEl As CPerElement In vLista.Selezionati
                    vScelti.AggiungiNuovo(vEl, -1, Nothing, True, Nothing, True)
                    vScelti.SettaInSelezionati(vEl, True)
                Next
            End If
        ElseIf TypeOf vRis Is CPerElement Then
            vScelti = New CPerCollection(vTipo, Nothing, MainDB)
            vScelti.AggiungiNuovo(CType(vRis, CPerElement), -1, Nothing, True, Nothing, True)
            vScelti.SettaInSelezionati(CType(vRis, CPerElement), True)
        End If

        vLista.Free(pFormChiamante)
        vLista.StatoDiRicerca = False
        Return vScelti
    End Function

    ''' <summary>Il valore testuale del campo per ordinare ("" senza campo o se l'elemento non lo ha).</summary>
    Private Function ValoreCampoPerOrdinare(ByVal pElemento As CPerElement, ByVal pCampo As String) As String
        If pCampo = "" OrElse pElemento Is Nothing Then Return ""
        Dim vCampo As CField = pElemento.getCampo(pCampo)
        If vCampo Is Nothing Then Return ""
        Return vCampo.AsString
    End Function

    ''' <summary>
    ''' Apre la scelta dei conti correnti pContiCorrenti (Nothing = i conti attivi di pCondominio),
    ''' con già spuntati quelli segnati come selezionati in pContiCorrenti. Restituisce i conti
    ''' scelti (segnati anche come selezionati), Nothing se l'utente annulla.
    ''' </summary>
    Public Function SelezionaContiCorrenti(ByVal pFormChiamante As Form, ByVal pControlChiamante As Object, ByVal pCondominio As CCondominio,
                                           ByVal pContiCorrenti As CPerCollection, ByVal pMultiSelezione As Boolean,
                                           ByVal pSender As Object, ByVal pTipoScelta As eTipoSceltaCollection) As CPerCollection
        Dim vConti As CPerCollection = pContiCorrenti
        If vConti Is Nothing Then
            If Not AssignedAndSet(pCondominio) Then Return Nothing
            vConti = pCondominio.GetCContiCorrenti(True)
        End If
        Return SelezionaDaCollection(pFormChiamante, pControlChiamante, vConti, vConti.Selezionati, pMultiSelezione, pTipoScelta, "", "", GetType(CContoCorrente), pSender)
    End Function

End Module
