''' <summary>
''' Funzioni dei modelli di testo delle comunicazioni (catalogo "TipiImpaginazioneTesto") e del
''' catalogo dei testi.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

    Public Const COMUNICAZIONI_NOME_CATALOGO As String = "TipiImpaginazioneTesto"

    ''' <summary>Il codice (Descrizione_Breve nel catalogo "TipiImpaginazioneTesto") del modello di testo pModello.</summary>
    Public Function COMUNICAZIONI_GetCodiceCatalogoTesto(ByVal pModello As eCCRModelloTesto) As String
        Select Case pModello
            Case eCCRModelloTesto.NotiziaDocumentoOnlinePubblicazione : Return "NOTDOCPUB"
            Case eCCRModelloTesto.PostalizzazioneNotiziaPubblicazioneOnline : Return "POSTNOTPUB"
            Case eCCRModelloTesto.NotiziaAssembleaConvocazione : Return "NOTASSCON"
            Case eCCRModelloTesto.NotiziaRataScadenza : Return "NOTRATSCA"
            Case eCCRModelloTesto.PostalizzazioneMorosoSituazione : Return "POSTMORSIT"
            Case eCCRModelloTesto.PostalizzazioneSchedaLavoroIncaricoSollecito : Return "POSTSDLSOL"
            Case eCCRModelloTesto.PostalizzazioneRataScadenza : Return "POSTRATSCA"
            Case eCCRModelloTesto.PostalizzazioneAssembleaConvocazione : Return "POSTASSCON"
            Case eCCRModelloTesto.PostalizzazioneSchedaLavoroAperturaSegnalatore : Return "POSTSDLAPS"
            Case eCCRModelloTesto.PostalizzazioneSchedaLavoroAperturaFornitore : Return "POSTSDLAPF"
            Case eCCRModelloTesto.PostalizzazioneSchedaLavoroChiusura : Return "POSTSDLCHI"
            Case eCCRModelloTesto.PostalizzazioneDocumentoOnlinePubblicazione : Return "POSTDOCPUB"
            Case eCCRModelloTesto.PostalizzazioneScadenzaDURC : Return "POSTDURC"
            Case eCCRModelloTesto.PostalizzazioneScadenzaVISURA : Return "POSTVISURA"
            Case eCCRModelloTesto.PostalizzazioneCreazioneBonifico : Return "POSTBONIF"
        End Select
        Return ""
    End Function

    ''' <summary>Il modello di testo pModello del catalogo "TipiImpaginazioneTesto" (Nothing se manca).</summary>
    Public Function COMUNICAZIONI_GetCatalogoModelloTesto(ByVal pModello As eCCRModelloTesto) As CCatalogo
        Return COMUNICAZIONI_GetCatalogoModelloTesto(COMUNICAZIONI_GetCodiceCatalogoTesto(pModello))
    End Function

    ''' <summary>Il modello di testo con il codice pCodice del catalogo "TipiImpaginazioneTesto" (Nothing se manca).</summary>
    Public Function COMUNICAZIONI_GetCatalogoModelloTesto(ByVal pCodice As String) As CCatalogo
        If pCodice = "" Then Return Nothing
        Dim vColl As CPerCollection = MainDB.TrovaCollezioneGlobale(COMUNICAZIONI_NOME_CATALOGO)
        ' The patches create the entries with the code as short description; some lookups use Valore.
        Dim vRet As CCatalogo = vColl.TrovaIlPrimoDalValoreDelCampo("Descrizione_Breve", pCodice)
        If vRet Is Nothing Then vRet = vColl.TrovaIlPrimoDalValoreDelCampo("Valore", pCodice)
        Return vRet
    End Function

    ''' <summary>
    ''' Avvia la comunicazione delle scadenze dell'agenda pElementi con il modello di testo
    ''' pModello (che deve essere nel catalogo "TipiImpaginazioneTesto"): raccoglie le anagrafiche
    ''' a cui inviarla e apre per loro la stampa delle circolari.
    ''' </summary>
    Public Function COMUNICAZIONI_Inizializza(ByVal pModale As Boolean, ByVal pElementi As CPerCollection, ByVal pModello As eCCRModelloTesto, ByVal pNomeFormChiamante As String) As Boolean
        Dim vAnagrafiche As New CPerCollection(GetType(CAnagrafica))
        Dim vCondominio As CCondominio = Nothing
        For Each vElemento As CPerElement In pElementi
            Dim vScadenza As CMSAgenda_Elemento = Nothing
            If TypeOf vElemento Is CMSAgenda_VirtualDettaglio Then
                vScadenza = CType(vElemento, CMSAgenda_VirtualDettaglio).LinkElementoAgenda
            ElseIf TypeOf vElemento Is CMSAgenda_Elemento Then
                vScadenza = vElemento
            End If
            If Not AssignedAndSet(vScadenza) Then Continue For
            If vCondominio Is Nothing AndAlso AssignedAndSet(vScadenza.LinkCondominio) Then vCondominio = vScadenza.LinkCondominio
            For Each vAnag As CAnagrafica In vScadenza.GetAnagrafiche()
                If vAnagrafiche.TrovaConId(vAnag.Id) Is Nothing Then vAnagrafiche.AggiungiNuovo(vAnag)
            Next
        Next
        If vAnagrafiche.Count = 0 Then
            MSMsgBox("Per queste scadenze non è possibile selezionare automaticamente le anagrafiche a cui inviare le comunicazioni...", Nothing, vbExclamation)
            Return False
        End If
        Dim vModello As CCatalogo = COMUNICAZIONI_GetCatalogoModelloTesto(pModello)
        If vModello Is Nothing Then
            MSMsgBox("Il modello di testo """ & COMUNICAZIONI_GetCodiceCatalogoTesto(pModello) & """ non è presente nel catalogo.", Nothing, vbExclamation)
            Return False
        End If
        Dim vFrm As New frmStampeCircolari
        vFrm.Mostra(vCondominio, , vAnagrafiche)
        Return True
    End Function

    ''' <summary>I testi del catalogo del tipo pTipo (e del sottotipo pSottoTipo, se dato), per la scelta.</summary>
    Public Function CatalogoTesti_GetCollection(ByVal pTipo As eCausaliCatalogoTesti, Optional ByVal pSottoTipo As String = "") As CPerCollection
        Dim vColl As New CPerCollection(True, Nothing, MainDB)
        vColl.CaricaElementi(GetType(CCatalogoTesti), "Catalogo dei Testi")
        Dim vValori As New List(Of Object)
        Dim vSql As String = "SELECT * FROM CatalogoTesti WHERE Tipo = @p0"
        vValori.Add(CInt(pTipo))
        If pSottoTipo <> "" Then
            vSql &= " AND Sottotipo = @p1"
            vValori.Add(pSottoTipo)
        End If
        vSql &= " ORDER BY Descrizione_Breve, Id"
        vColl.CaricaDaTabella(MainDB.CaricaTabella(vSql, vValori.ToArray), GetType(CCatalogoTesti))
        Return vColl
    End Function

#Region "Menu contestuale delle schede lavori"

    ''' <summary>
    ''' Riempie il sottomenu con le schede lavori che coinvolgono l'unità immobiliare (una voce per
    ''' scheda, dalla più recente, che la apre). Senza unità o schede il menu è disattivato.
    ''' </summary>
    Public Sub MNU_SCHEDALAVORO_ImpostaMenuContestuale(ByVal pMenu As ToolStripMenuItem, ByVal pUI As CUnitàImmobiliare)
        If pMenu Is Nothing Then Exit Sub
        pMenu.DropDownItems.Clear()
        If AssignedAndSet(pUI) Then
            Dim vLegami As New CPerCollection(GetType(CSchedaLavoro_UI), Nothing, MainDB)
            Dim vSchede As New List(Of CSchedaLavoro)
            vLegami.ListaCondizioni.AggiungiFiltro("", "Id_UI", " = ", pUI.Id)
            vLegami.Carica()
            For Each vLegame As CSchedaLavoro_UI In vLegami
                Dim vScheda As CSchedaLavoro = vLegame.LinkSchedaLavoro
                If AssignedAndSet(vScheda) AndAlso Not vSchede.Exists(Function(x) x.Id = vScheda.Id) Then vSchede.Add(vScheda)
            Next
            For Each vScheda As CSchedaLavoro In vSchede.OrderByDescending(Function(x) x.Data)
                Dim vApri As CSchedaLavoro = vScheda
                Dim vVoce As New ToolStripMenuItem(vApri.CreaDescrizioneBreve)
                AddHandler vVoce.Click, Sub(s, e) vApri.RichiamaModifica(s, Nothing)
                pMenu.DropDownItems.Add(vVoce)
            Next
        End If
        pMenu.Enabled = pMenu.DropDownItems.Count > 0
    End Sub

#End Region

End Module
