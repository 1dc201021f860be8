''' <summary>
''' Funzioni dell'anagrafica condominiale: scelta dei condomini, recapiti, stringhe delle unità
''' immobiliari, conti correnti creati dall'IBAN, verifiche dei millesimi.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

#Region "Scelta dei condomini"

    ''' <summary>
    ''' Apre la lista di scelta dei condomini e restituisce quelli scelti, Nothing se l'utente annulla.
    ''' pMultiSelezione permette di sceglierne più d'uno; pSoloAttivi esclude i condomini non attivi
    ''' o ceduti; pCondominiPreselezionati sono già spuntati; pFiltri restringe l'elenco; pTipoScelta e
    ''' pAmministratore vengono passati alla lista.
    ''' </summary>
    Public Function SelezionaCondomini(Optional ByVal pFormChiamante As Form = Nothing, Optional ByVal pControlChiamante As Control = Nothing,
                                       Optional ByVal pMultiSelezione As Boolean = True, Optional ByVal pSoloAttivi As Boolean = True,
                                       Optional ByVal pCondominiPreselezionati As CPerCollection = Nothing, Optional ByVal pFiltri As CPerListaFiltriSql = Nothing,
                                       Optional ByVal pSender As Object = Nothing, Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito,
                                       Optional ByVal p9 As Boolean = False, Optional ByVal p10 As Boolean = False, Optional ByVal p11 As Boolean = True,
                                       Optional ByVal pAmministratore As CAmministratore = Nothing) As CPerCollection
        Dim vLista As New CPerCollection(True, pFormChiamante, MainDB)
        Dim vSelezionati As CPerCollection = Nothing
        Dim vRis As Object

        vLista.CaricaElementi(GetType(CCondominio), "Elenco condomini", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        vLista.LimitaRecordRisultati = False
        If pSoloAttivi Then
            vLista.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", "'S'")
            vLista.ListaCondizioni.AggiungiFiltro("", "Ceduto", " <> ", "'S'")
        End If
        If pFiltri IsNot Nothing Then
            For Each vFiltro As CPerFiltro In pFiltri
                vLista.ListaCondizioni.Add(vFiltro)
            Next
        End If
        vLista.ListaOrdinamenti.Add("Posizione")
        vLista.ListaOrdinamenti.Add("Nome")
        vLista.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        If pAmministratore IsNot Nothing Then vLista.Parametri = "Amministratore|" & pAmministratore.Id

        vLista.StatoDiRicerca = True
        vLista.MultiSelezione = pMultiSelezione
        vLista.TipoScelta = pTipoScelta
        vLista.SetTuttiSelezionati(False, pFormChiamante)
        If pCondominiPreselezionati IsNot Nothing Then
            For Each vCond As CCondominio In pCondominiPreselezionati
                Dim vInLista As CPerElement = vLista.TrovaConId(vCond.Id)
                If vInLista IsNot Nothing Then vLista.SettaInSelezionati(vInLista, True)
            Next
        End If

        vRis = MainController.CreaForm(vLista, pSender, pControlChiamante, Application.OpenForms(0), Nothing, pFormChiamante, pFormChiamante, True, True, False)
        If pMultiSelezione Then
            If vRis IsNot Nothing AndAlso TypeOf vRis Is Boolean AndAlso CBool(vRis) Then
                vSelezionati = New CPerCollection(GetType(CCondominio), Nothing, MainDB)
                vSelezionati.AggiungiSottoCollezione(vLista.Selezionati)
            End If
        ElseIf TypeOf vRis Is CCondominio Then
            vSelezionati = New CPerCollection(GetType(CCondominio), Nothing, MainDB)
            vSelezionati.AggiungiNuovo(vRis)
        End If

        vLista.Free(pFormChiamante)
        vLista.StatoDiRicerca = False
        Return vSelezionati
    End Function

    ''' <summary>
    ''' Apre la lista di scelta e restituisce il condominio scelto, Nothing se l'utente annulla.
    ''' </summary>
    Public Function SelezionaCondominio(ByVal pFormChiamante As Form, Optional ByVal pControlChiamante As Control = Nothing,
                                        Optional ByVal pSoloAttivi As Boolean = False, Optional ByVal pSender As Object = Nothing,
                                        Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito,
                                        Optional ByVal p6 As Boolean = True) As CCondominio
        Dim vScelti As CPerCollection

        vScelti = SelezionaCondomini(pFormChiamante, pControlChiamante, False, pSoloAttivi, Nothing, Nothing, pSender, pTipoScelta)
        If COLL_IsNotEmpty(vScelti) Then Return vScelti(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Apre la scelta delle unità immobiliari (frmSelezionaUnitàImmobiliari) dei condomini indicati (un
    ''' condominio o una collezione di condomini; Nothing = tutti) e restituisce quelle scelte, Nothing se
    ''' l'utente annulla. pSender, pParametri e pTipoScelta non cambiano la scelta.
    ''' </summary>
    Public Function SelezionaUnitàImmobiliari(ByVal pFormChiamante As Form, Optional ByVal pControlChiamante As Object = Nothing,
                                              Optional ByVal pCondomini As Object = Nothing, Optional ByVal pSender As Object = Nothing,
                                              Optional ByVal pMultiSelezione As Boolean = True, Optional ByVal pParametri As String = "",
                                              Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito) As CPerCollection
        Dim vLista As New CPerCollection(True, pFormChiamante, MainDB)
        Dim vIds As New List(Of String)
        Dim vSelezionati As CPerCollection = Nothing

        If TypeOf pCondomini Is CCondominio Then
            vIds.Add(CStr(CType(pCondomini, CCondominio).Id))
        ElseIf TypeOf pCondomini Is CPerCollection Then
            For Each vCond As CPerElement In CType(pCondomini, CPerCollection)
                If AssignedAndSet(vCond) Then vIds.Add(CStr(vCond.Id))
            Next
        End If

        vLista.CaricaElementi(GetType(CUnitàImmobiliare), "Elenco unità immobiliari", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        vLista.LimitaRecordRisultati = False
        vLista.ListaCondizioni.AggiungiFiltro("Scale", "Id", " = ", "UnitaImmobiliari.Id_Scala")
        vLista.ListaCondizioni.AggiungiFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio")
        If vIds.Count > 0 Then
            vLista.ListaCondizioni.AggiungiFiltro("Edifici", "Id_Condominio", " In ", "(" & String.Join(", ", vIds) & ")")
        End If
        vLista.ListaOrdinamenti.Add("Edifici.Id_Condominio")
        vLista.ListaOrdinamenti.Add("Edifici.Posizione")
        vLista.ListaOrdinamenti.Add("Scale.Posizione")
        vLista.ListaOrdinamenti.Add("UnitaImmobiliari.Posizione")
        vLista.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        Using vForm As New frmSelezionaUnitàImmobiliari
            vSelezionati = vForm.Mostra(vLista, pMultiSelezione, IIf(pMultiSelezione, "Selezionare le unità immobiliari", "Selezionare l'unità immobiliare"), pFormChiamante)
        End Using
        Return vSelezionati
    End Function

    ''' <summary>
    ''' Apre la lista di scelta delle unità immobiliari del condominio e restituisce quella scelta,
    ''' Nothing se l'utente annulla.
    ''' </summary>
    Public Function SelezionaUnitàImmobiliare(ByVal pFormChiamante As Form, Optional ByVal pControlChiamante As Object = Nothing,
                                              Optional ByVal pCondominio As CCondominio = Nothing) As CUnitàImmobiliare
        Dim vScelte As CPerCollection = SelezionaUnitàImmobiliari(pFormChiamante, pControlChiamante, pCondominio, Nothing, False)
        If COLL_IsNotEmpty(vScelte) Then Return vScelte(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Apre la scelta delle anagrafiche (eventualmente di un condominio o di un esercizio) e
    ''' restituisce quella scelta, Nothing se l'utente annulla.
    ''' </summary>
    Public Function SelezionaAnagrafica(Optional ByVal pFormChiamante As Form = Nothing, Optional ByVal pControlChiamante As Control = Nothing,
                                        Optional ByVal pCondominio As CCondominio = Nothing, Optional ByVal pEsercizio As CEsercizio = Nothing,
                                        Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito) As CAnagrafica
        Dim vLista As New CPerCollection(True, pFormChiamante, MainDB)
        Dim vCondominio As CCondominio = pCondominio
        Dim vParametri As String = ""
        Dim vRis As Object

        vLista.CaricaElementi(GetType(CAnagrafica), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        vLista.ListaOrdinamenti.Add("Ragione_Sociale")
        If AssignedAndSet(pEsercizio) Then
            vParametri = Txt_ConcatenaStringa(vParametri, "Esercizio|" & pEsercizio.Id, "|", False)
            vCondominio = pEsercizio.LinkCondominio
        End If
        If AssignedAndSet(vCondominio) Then
            vParametri = Txt_ConcatenaStringa(vParametri, "CodCond|" & vCondominio.Codice, "|", False)
        End If
        vLista.Parametri = vParametri
        vLista.StatoDiRicerca = True
        vLista.MultiSelezione = False
        vLista.TipoScelta = pTipoScelta

        vRis = MainController.CreaForm(vLista, Nothing, pControlChiamante, Application.OpenForms(0), Nothing, pFormChiamante, pFormChiamante, True, True, False)
        vLista.Free(pFormChiamante)
        vLista.StatoDiRicerca = False
        If TypeOf vRis Is CAnagrafica Then Return vRis
        Return Nothing
    End Function

    ''' <summary>
    ''' Apre la scelta degli amministratori dello studio e restituisce quello scelto, Nothing se l'utente
    ''' annulla. Con un solo amministratore non si chiede nulla.
    ''' </summary>
    Public Function SelezionaAmministratore(Optional ByVal pFormChiamante As Form = Nothing, Optional ByVal pControlChiamante As Object = Nothing,
                                            Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito,
                                            Optional ByVal pSender As Object = Nothing) As CAmministratore
        Dim vLista As New CPerCollection(True, pFormChiamante, MainDB)
        Dim vRis As Object

        vLista.CaricaElementi(GetType(CAmministratore), "Elenco amministratori", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        vLista.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        If vLista.Count = 1 Then Return vLista(0)

        vLista.StatoDiRicerca = True
        vLista.MultiSelezione = False
        vLista.TipoScelta = pTipoScelta
        vRis = MainController.CreaForm(vLista, pSender, pControlChiamante, Application.OpenForms(0), Nothing, pFormChiamante, pFormChiamante, True, True, False)
        vLista.Free(pFormChiamante)
        vLista.StatoDiRicerca = False
        If TypeOf vRis Is CAmministratore Then Return vRis
        Return Nothing
    End Function

#End Region

#Region "Menu contestuali delle unità immobiliari"

    ''' <summary>
    ''' Riempie il sottomenu con una voce per ogni legame persona/unità (nome e ruolo): la voce apre la
    ''' scheda della persona. Senza legami il menu è disattivato.
    ''' </summary>
    Public Sub MNU_PonteQuoteUI_ImpostaMenuContestuale(ByVal pMenu As ToolStripMenuItem, ByVal pPonteQuote As CPerCollection)
        pMenu.DropDownItems.Clear()
        If COLL_IsNotEmpty(pPonteQuote) Then
            For Each vPonte As CPonteQuotaUI In pPonteQuote
                Dim vAnagrafica As CAnagrafica = vPonte.LinkAnagrafica
                Dim vTesto As String = ""
                If AssignedAndSet(vAnagrafica) Then vTesto = vAnagrafica.CreaDescrizioneBreve
                If AssignedAndSet(vPonte.LinkTipoRuolo) Then vTesto = Txt_ConcatenaStringa(vTesto, "(" & vPonte.LinkTipoRuolo.Descrizione & ")", " ")
                Dim vVoce As New ToolStripMenuItem(vTesto)
                AddHandler vVoce.Click, Sub(s, e) If AssignedAndSet(vAnagrafica) Then vAnagrafica.RichiamaModifica(s, Nothing)
                pMenu.DropDownItems.Add(vVoce)
            Next
        End If
        pMenu.Enabled = pMenu.DropDownItems.Count > 0
    End Sub

    ''' <summary>
    ''' Riempie il sottomenu con le pertinenze dell'unità (una voce per pertinenza, che la apre). Senza
    ''' unità o pertinenze il menu è disattivato.
    ''' </summary>
    Public Sub MNU_PERTINENZE_ImpostaMenuContestuale(ByVal pMenu As ToolStripMenuItem, ByVal pPertinenze As CPerCollection, ByVal pUI As CUnitàImmobiliare)
        pMenu.DropDownItems.Clear()
        If pUI IsNot Nothing AndAlso COLL_IsNotEmpty(pPertinenze) Then
            For Each vPertinenza As CUnitàImmobiliare In pPertinenze
                Dim vUI As CUnitàImmobiliare = vPertinenza
                Dim vVoce As New ToolStripMenuItem(vUI.StringaPosizione(True, True, True, False, False) & " - " & vUI.CreaDescrizioneBreve)
                AddHandler vVoce.Click, Sub(s, e) vUI.RichiamaModifica(s, Nothing)
                pMenu.DropDownItems.Add(vVoce)
            Next
        End If
        pMenu.Enabled = pMenu.DropDownItems.Count > 0
    End Sub

#End Region

#Region "Recapiti"

    ''' <summary>
    ''' Il recapito valido il cui valore ripulito coincide (senza distinguere maiuscole) con pValore.
    ''' </summary>
    Public Function RECAPITO_GetDaValore(ByVal pRecapiti As CPerCollection, ByVal pValore As String) As CRecapito
        Dim vValore As String = If(pValore, "").Trim.ToLower
        If pRecapiti Is Nothing OrElse vValore = "" Then Return Nothing
        For Each vRec As CRecapito In pRecapiti.Validi(True)
            If vRec.ValoreVoceRipulito(True).ToLower = vValore OrElse vRec.ValoreVoce.Trim.ToLower = vValore Then Return vRec
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Il primo recapito certificato (adatto all'invio con valore legale) della collezione: il
    ''' predefinito se c'è, altrimenti il primo; Nothing se non ce ne sono.
    ''' </summary>
    Public Function RECAPITO_GetPrimoMulticerta(ByVal pRecapiti As CPerCollection) As CRecapito
        Dim vPrimo As CRecapito = Nothing
        If pRecapiti Is Nothing Then Return Nothing
        For Each vRec As CRecapito In pRecapiti
            If vRec.VerificaProprietà(False, False, True, True) Then
                If vRec.DefaultPerTipo Then Return vRec
                If vPrimo Is Nothing Then vPrimo = vRec
            End If
        Next
        Return vPrimo
    End Function

#End Region

#Region "Unità immobiliari"

    ''' <summary>
    ''' L'interno di un'unità: "3", "3 sub. 5"; senza interno il codice dell'unità.
    ''' </summary>
    Public Function UI_GetStringaInterno(ByVal pInterno As String, ByVal pSubalterno As String, Optional ByVal pIgnoraSubalterno As Boolean = False,
                                         Optional ByVal pCodice As String = "") As String
        Dim vRet As String = If(pInterno, "").Trim
        If vRet = "" Then vRet = If(pCodice, "").Trim
        If Not pIgnoraSubalterno AndAlso If(pSubalterno, "").Trim <> "" Then
            vRet = Txt_ConcatenaStringa(vRet, "sub. " & pSubalterno.Trim, " ")
        End If
        Return vRet
    End Function

    ''' <summary>
    ''' I dati catastali in una riga: "Sez. A Fg. 12 Part. 345/2 Sub. 7". Se non c'è nessun dato si
    ''' restituisce pSegnapostoSeVuoto.
    ''' </summary>
    Public Function UI_GetStringaCatastale(ByVal pSezione As String, ByVal pFoglio As String, ByVal pParticella As String,
                                           ByVal pEstensioneParticella As String, ByVal pSubalterno As String,
                                           Optional ByVal pIncludiSubalterno As Boolean = True, Optional ByVal pSegnapostoSeVuoto As String = "") As String
        Dim vRet As String = ""
        Dim vParticella As String = If(pParticella, "").Trim

        If If(pSezione, "").Trim <> "" Then vRet = Txt_ConcatenaStringa(vRet, "Sez. " & pSezione.Trim, " ")
        If If(pFoglio, "").Trim <> "" Then vRet = Txt_ConcatenaStringa(vRet, "Fg. " & pFoglio.Trim, " ")
        If If(pEstensioneParticella, "").Trim <> "" Then vParticella = Txt_ConcatenaStringa(vParticella, pEstensioneParticella.Trim, "/")
        If vParticella <> "" Then vRet = Txt_ConcatenaStringa(vRet, "Part. " & vParticella, " ")
        If pIncludiSubalterno AndAlso If(pSubalterno, "").Trim <> "" Then vRet = Txt_ConcatenaStringa(vRet, "Sub. " & pSubalterno.Trim, " ")
        If vRet = "" Then Return pSegnapostoSeVuoto
        Return vRet
    End Function

#End Region

#Region "Conti correnti"

    ''' <summary>
    ''' Crea (senza salvarlo) un conto corrente dall'IBAN: banca e filiale sono cercate per ABI e CAB e,
    ''' se mancano, create con i nomi dell'elenco ABI/CAB. Un IBAN vuoto viene chiesto all'utente. Nothing
    ''' se l'IBAN non è valido (il motivo va in pLog, separato da pSeparatore).
    ''' </summary>
    Public Function CC_CreaNuovoDaIBAN(ByRef pIBAN As String, ByVal pIntestatario As String, ByRef pLog As List(Of CMessaggio),
                                       Optional ByVal pGruppoLog As String = "", Optional ByVal pSeparatore As String = vbCrLf,
                                       Optional ByVal pTitolo As String = "", Optional ByVal pDescrizione As String = "") As CContoCorrente
        Dim vIban As String
        Dim vAbi As String
        Dim vCab As String
        Dim vNumero As String
        Dim vCin As String
        Dim vFiliale As CFiliale
        Dim vConto As CContoCorrente
        Dim vMsg As String

        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        If If(pIBAN, "").Trim = "" Then
            Dim vFrm As New frmChiediTesto
            pIBAN = vFrm.Mostra(IIf(pTitolo <> "", pTitolo, "NUOVO CONTO CORRENTE"), "Codice IBAN", "Indicare il codice IBAN del conto",
                                pMaiuscolo:=True, pLunghezzaMassima:=34, pObbligatorio:=True)
            vFrm.Dispose()
            If pIBAN = "" Then Return Nothing
        End If

        vIban = IBAN_GetPulito(pIBAN)
        If Not CContoCorrente.IsIBANValido(vIban) Then
            vMsg = "IBAN " & pIBAN & " non valido"
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, vMsg, pGruppoLog))
            MSMsgBox(vMsg, Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return Nothing
        End If

        vConto = New CContoCorrente
        vConto.IBAN = vIban
        vConto.IntestatoA = pIntestatario
        If pDescrizione <> "" Then vConto.Descrizione = pDescrizione

        If vIban.StartsWith("IT") AndAlso vIban.Length = 27 Then
            vCin = vIban.Substring(4, 1)
            vAbi = vIban.Substring(5, 5)
            vCab = vIban.Substring(10, 5)
            vNumero = vIban.Substring(15, 12)
            vConto.CIN = vCin
            vConto.Numero = vNumero
            vFiliale = CC_GetFiliale(vAbi, vCab, True)
            If vFiliale IsNot Nothing Then vConto.LinkFiliale = vFiliale
        End If
        Return vConto
    End Function

    ''' <summary>
    ''' La filiale con questo ABI e CAB; se manca (e pCrea) viene creata e salvata, con la banca, usando
    ''' i nomi dell'elenco ABI/CAB o, in mancanza, i codici.
    ''' </summary>
    Private Function CC_GetFiliale(ByVal pABI As String, ByVal pCAB As String, ByVal pCrea As Boolean) As CFiliale
        Dim vBanche As New CPerCollection(GetType(CBanca), Nothing, MainDB)
        Dim vBanca As CBanca
        Dim vFiliale As CFiliale = Nothing
        Dim vDatiCSV As Struct_CSV_BancaFiliale

        vBanche.ListaCondizioni.AggiungiFiltro("", "ABI", " = ", MainDB.SqlString(pABI))
        vBanche.Carica()
        If vBanche.Count > 0 Then
            vBanca = vBanche(0)
            For Each vF As CFiliale In vBanca.Filiali.Validi(True)
                If vF.CAB = pCAB Then Return vF
            Next
        Else
            If Not pCrea Then Return Nothing
            vBanca = New CBanca
            vBanca.ABI = pABI
            vBanca.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoBanca.eTB_Banca)
        End If
        If Not pCrea Then Return Nothing

        vDatiCSV = CC_TrovaBancaFilialeCSV(pABI, pCAB)
        If vBanca.Nome = "" Then vBanca.Nome = IIf(vDatiCSV.Banca <> "", vDatiCSV.Banca, "Banca ABI " & pABI)
        vFiliale = vBanca.Filiali.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        vFiliale.CAB = pCAB
        vFiliale.Nome = IIf(vDatiCSV.Filiale <> "", vDatiCSV.Filiale, "Filiale CAB " & pCAB)
        If vBanca.Persisti(True, True) <> SqlClient.SqlRisultato.srOk Then Return Nothing
        Return vFiliale
    End Function

    ''' <summary>
    ''' Il conto di un condominio con questi ABI, CAB, numero e SIA; Nothing se non c'è o se ce n'è più
    ''' d'uno in archivio.
    ''' </summary>
    Public Function CC_GetContoCondominale(ByVal pABI As String, ByVal pCAB As String, ByVal pNumero As String, ByVal pSIA As String,
                                           ByVal pTipo As CCatalogo, ByVal pSoloAttivi As Boolean) As CPonteCondominioConto
        Dim vColl As New CPerCollection(GetType(CPonteCondominioConto), Nothing, MainDB)
        Dim vTrovato As CPonteCondominioConto = Nothing

        If pSoloAttivi Then vColl.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", "'S'")
        vColl.Carica()
        For Each vPonte As CPonteCondominioConto In vColl
            If AssignedAndSet(vPonte.LinkConto) AndAlso CC_VerificaUguaglianza(pABI, pCAB, pNumero, pSIA, pTipo, vPonte.LinkConto) Then
                If vTrovato IsNot Nothing Then Return Nothing
                vTrovato = vPonte
            End If
        Next
        Return vTrovato
    End Function

#End Region

#Region "Verifica millesimi"

    ''' <summary>
    ''' Dopo la duplicazione di una tabella in un nuovo esercizio, il totale dei millesimi della copia
    ''' deve essere uguale a quello dell'originale; altrimenti si avvisa l'utente. Restituisce True se
    ''' i totali coincidono.
    ''' </summary>
    Public Function TestMillesimi_ConfrontaTotaliDopoDuplicazione(ByVal pOriginale As CTabellaMillesimale, ByVal pCopia As CTabellaMillesimale) As Boolean
        Dim vTotOrig As Double = 0
        Dim vTotCopia As Double = 0

        For Each vMill As CMillesimiUI In pOriginale.Millesimi.Validi(True)
            vTotOrig += vMill.Millesimi
        Next
        For Each vMill As CMillesimiUI In pCopia.Millesimi.Validi(True)
            vTotCopia += vMill.Millesimi
        Next
        If Math.Round(vTotOrig, 5) <> Math.Round(vTotCopia, 5) Then
            MSMsgBox(TestMillesimi_MsgBase() & vbCrLf & vbCrLf & "Tabella " & pOriginale.CreaDescrizioneBreve & ": totale " & vTotOrig &
                     ", dopo la duplicazione " & vTotCopia, Nothing, MsgBoxStyle.Critical, Nothing)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Verifica che l'archivio conservi i decimali dei millesimi: la tabella di prova (creata la prima
    ''' volta) viene riletta e il valore 999,99 deve tornare intatto. Restituisce True se è così o se non
    ''' c'è nessun dato su cui provare.
    ''' </summary>
    Public Function TestMillesimi_VerificaDecimali() As Boolean
        Dim vTabella As CTabellaMillesimale = TestMillesimi_GetTabella()

        If vTabella Is Nothing Then vTabella = TestMillesimi_CreaTabella()
        If vTabella Is Nothing Then Return True
        vTabella.Ricarica(TipoCaricamentoFigli.Immediato)
        For Each vMill As CMillesimiUI In vTabella.Millesimi.Validi(True)
            If Math.Round(vMill.Millesimi, 2) <> 999.99 Then
                MSMsgBox(TestMillesimi_MsgBase(), Nothing, MsgBoxStyle.Critical, Nothing)
                Return False
            End If
        Next
        Return True
    End Function

#End Region

End Module
