Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniEStampeBralaTix
Imports TalleRio.FunzioniFrameWorkMS

''' <summary>
''' Represents a supplier document received for a condominium. It holds the document's persisted
''' fields, its lines, payments and attachments, and two expense splits, one condominial and one
''' personal, that become an accounting registration. Lines, payments and attachments are built by
''' the Crea helpers and checked by DoVerificaElemento and its helpers. CreaSpesaConsuntiva then
''' books the document by creating or reusing a CRegistrazioneContabile and copying the invoice,
''' lines, payments and attachments into it. ImportaDaRendiconto works the other way, pulling splits
''' and payments back from an existing registration. The ImportoNetto and LinkEsercizio setters are
''' the two places where state is shared: netto is re-split across both splits, and an exercise
''' change moves splits, payment accounts and attachment rights together.
''' </summary>
Public Class CFattureTelematiche_Fattura
    Inherits CVirtualElement
    ''' <summary>
    ''' GetPDFCortesia finds the courtesy PDF only through this exact description.
    ''' </summary>
    Public Const cNOME_PDF_CORTESIA As String = "PDF Cortesia"

    ''' <summary>
    ''' Cached detail collections, loaded lazily by the Dettagli, Pagamenti and Allegati getters
    ''' from the definitions registered by name in DoLoadDetails. Nothing means the collection has
    ''' not been requested yet. After the first read, the same object is returned on each later
    ''' access.
    ''' </summary>
    Private mDettagli As CPerDetails
    Private mPagamenti As CPerDetails
    Private mAllegati As CPerDetails
    ''' <summary>
    ''' In-memory message list exposed through LOG. Each instance starts with an empty list, and the
    ''' LOG setter can replace the list object as a whole.
    ''' </summary>
    Private mLog As New List(Of CMessaggio)

    ''' <summary>
    ''' Declares the document's persisted fields in order, each with its type, size, default and,
    ''' for linkers, the linked class or catalogue. The property accessors further down read and
    ''' write these fields by the same string names, so renaming a field here means renaming it in
    ''' its accessor and in every getCampo call that uses it.
    ''' </summary>
    Public Sub New()
        Dim vCampo As CField

        Dim vFiltri As New CPerListaFiltriSql
        ' Link to the manager object that LinkGestore reads. Many methods reach the global
        ' settings through LinkGestore.LinkImpostazioniGlobali without checking it, so processing
        ' expects this link to be set.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Gestore", PerFieldType.ftInteger, GetType(TalleRio.CGestoreFattureTelematiche), "", 0, False, False, CType(0, Object), "", Nothing) '0601
        ' Partner starts as Non_Definito. Validation, payment checks, the processability rules and
        ' the invoice copy all branch on it, and postal and CAF_Pagamenti_F24 documents follow
        ' their own rules there.
        Me.ElencoCampi.CreaEAggiungiCampo("Partner", PerFieldType.ftInteger, 0, False, True, eFattureTelematiche_Partner.Non_Definito) '0601
        ' The condominium field is kept in vCampo because the exercise filter built next is bound
        ' to it as its source field.
        vCampo = Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(TalleRio.CCondominio), "", 0, False, False, CType(0, Object), "", Nothing) '0601
        vFiltri = New CPerListaFiltriSql
        ' The filter name FiltroCondominio is looked up by name in DoAggiornaListaEsercizi, so
        ' both must match.
        Dim vFiltro As New CPerFiltro("Esercizi", "Id_Condominio", " = ", "", True, "", "FiltroCondominio", vCampo) '3448
        vFiltri.Add(vFiltro)
        ' The exercise link receives the condominium filter, so the exercises offered for
        ' selection are those of the chosen condominium. DoAggiornaListaEsercizi changes the
        ' filter value when the condominium changes.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(TalleRio.CEsercizio), "", 0, False, False, CType(0, Object), "", vFiltri) '0601
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(TalleRio.CFattureTelematiche_Fornitore), "", 0, False, False, CType(0, Object), "", Nothing) '0601
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Fattura_Web", PerFieldType.ftInteger, GetType(TalleRio.CEFATT_FatturaWeb), "", 0, False, False, CType(0, Object), "", Nothing) '0601
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Fattura_Rendiconto", PerFieldType.ftInteger, GetType(TalleRio.CFattura), "", 0, False, False, CType(0, Object), "", Nothing) '0633
        Me.ElencoCampi.CreaEAggiungiCampo("Identificatore_Fornitore", PerFieldType.ftString, -1, False, False, "") '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Identificatore_Fattura", PerFieldType.ftString, -1, False, False, "") '0601
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Regola_Ripartizione", PerFieldType.ftInteger, GetType(TalleRio.CRegolaDiRipartizione), "", 0, False, False, CType(0, Object), "", Nothing) '0601
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(TalleRio.CRegistrazioneContabile), "", 0, False, False, CType(0, Object), "", Nothing) '0601
        ' Document type, taken from the TipiFattura catalogue. It opens the comparison key and the
        ' invoice reference text, and without it CalcolaRiferimentoFattura yields an empty string.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Documento", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo fattura", 0, False, False, CType(0, Object), "TipiFattura", "") '0614
        ' Stato starts at NessunErrore. CreaSpesaConsuntiva books a document only in that state,
        ' and DatoElaborabile maps each state to processable or not.
        Me.ElencoCampi.CreaEAggiungiCampo("Stato", PerFieldType.ftInteger, 0, False, False, eFattureTelematiche_Stato.NessunErrore) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("CF_Condominio", PerFieldType.ftString, -1, False, False, "") '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Condominio", PerFieldType.ftString, -1, False, False, "") '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Codice_Flusso", PerFieldType.ftString, -1, False, False, "") '0601
        ' Date fields default to DateTime.MinValue, which is the Visual Basic value of Nothing for
        ' a date. The many "= Nothing" and "<> Nothing" date tests in this class therefore treat
        ' this default as "no date".
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Documento", PerFieldType.ftDateTime, 6, False, False, DateTime.MinValue) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Numero_Documento", PerFieldType.ftString, -1, False, False, "") '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Scadenza", PerFieldType.ftDateTime, 6, False, False, DateTime.MinValue) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, False, "") '0601
        ' Amounts are stored as currency. ImportoTotale, ImportoNetto and the withholding amounts
        ' drive the import check, the split proportions and the invoice written into the
        ' registration.
        Me.ElencoCampi.CreaEAggiungiCampo("Importo_Imponibile", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Importo_Non_Imponibile", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Importo_Non_Soggetto_RA_Ma_Soggetto_IVA", PerFieldType.ftCurrency, 0, False, False, 0) '0633
        ' vCampo is reused so that the netto field's event manager can be reached right after the
        ' field is created.
        vCampo = Me.ElencoCampi.CreaEAggiungiCampo("Importo_Netto", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        ' Editing netto in a grid cell re-splits the amount through DoImportoNettoChange.
        vCampo.EventManager.OnControlChange = New CFieldEventManager.ControlChangeEvent(AddressOf DoImportoNettoChange)
        Me.ElencoCampi.CreaEAggiungiCampo("Importo_Rit_Acc", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Percentuale_Rit_Acc", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Importo_Rit_Prev", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Percentuale_Rit_Prev", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Importo_IVA", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Percentuale_IVA", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        vCampo = Me.ElencoCampi.CreaEAggiungiCampo("Importo_Totale", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Importo_Pagato", PerFieldType.ftCurrency, 0, False, False, 0) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Fornitura_Dal", PerFieldType.ftDateTime, 6, False, False, DateTime.MinValue) '0601
        Me.ElencoCampi.CreaEAggiungiCampo("Fornitura_Al", PerFieldType.ftDateTime, 6, False, False, DateTime.MinValue) '0601
        ' Stored as a string-backed boolean starting at N, that is false. IsPagamentoDaConfermare
        ' tests it before any global setting, so setting it forces confirmation for every payment
        ' built afterwards.
        Me.ElencoCampi.CreaEAggiungiCampo("Forza_Conferma_Pagamento", PerFieldType.ftStrBool, 1, False, False, "N") '0629
        ' The two split fields link CDistribuzioneSpesa objects. Their getters give each split its
        ' element type and this document as parent on first read, and CambiaImportoNetto
        ' apportions netto between them.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Distribuzione_Spesa_Personale", PerFieldType.ftInteger, GetType(TalleRio.CDistribuzioneSpesa), "", 0, False, False, CType(0, Object), "", Nothing) '0629
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Distribuzione_Spesa_Condominiale", PerFieldType.ftInteger, GetType(TalleRio.CDistribuzioneSpesa), "", 0, False, False, CType(0, Object), "", Nothing) '0629
        Me.ElencoCampi.CreaEAggiungiCampo("Gruppo", PerFieldType.ftString, -1, False, True, "") '3496
        ' When this disposition link is set, CreaSpesaConsuntiva dates a new registration on the
        ' document date. InserisciPagamentiInRegistrazione then takes new payment dates from the
        ' disposition's operation date instead of each payment's own date.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Disposizione_Da_Rendicontare", PerFieldType.ftInteger, GetType(TalleRio.CFlussoTelematicoRendicontazione_Disposizione), "", 0, True, False, CType(0, Object), "", Nothing) '2716
        ' New documents start selected.
        Me.ElencoCampi.CreaEAggiungiCampo("Seleziona", PerFieldType.ftStrBool, 1, False, True, "S") '1241
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Regime_Fiscale", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, CType(0, Object), "RegimeFiscale", "") '0614 '3038
        ' The multiplier defaults to 1.
        Me.ElencoCampi.CreaEAggiungiCampo("Moltiplicatore", PerFieldType.ftInteger, 0, False, False, 1) '0615
        Me.ElencoCampi.CreaEAggiungiCampo("Id_Web", PerFieldType.ftString, -1, False, True, "") '0630
        Me.ElencoCampi.CreaEAggiungiCampo("Causale_Pagamento_RA", PerFieldType.ftString, -1, False, True, "") '3294 '3321
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Cassa_Previdenziale", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, CType(0, Object), "TipoCassaPrevidenziale", "") '0660
        ' The certification type, Anno_CLPC, the leading registration, the intervention type and
        ' Superbonus are copied as a group between document and registration by
        ' ImportaDaRendiconto and CreaSpesaConsuntiva.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Certificazione_Straordinaria", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, CType(0, Object), "TipoSpesaCertificazioneStraordinaria") '4914
        Me.ElencoCampi.CreaEAggiungiCampo("Anno_CLPC", PerFieldType.ftInteger, 0, False, True, 0) '4914
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Registrazione_CLPC_Trainante", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "", 0, True, False) '5298
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Intervento_18", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, CType(0, Object), "TipoIntervento18") '5237
        Me.ElencoCampi.CreaEAggiungiCampo("Superbonus", PerFieldType.ftStrBool, 1, False, True, "N") '5237

    End Sub

    ''' <summary>
    ''' The key combines type, number, Italian-format date and supplier registry Id, so two
    ''' suppliers using the same number and date do not collide.
    ''' </summary>
    Public Function GetChiaveDocumentoPerConfronto() As Object
        '20250127 aggiunto controllo fornitore per correggere bug che in casi molto raro (3 eventi in 3 anni) qualche fattura non veniva inserita
        Dim vChiave = LinkTipoDocumento.Valore + "_" + NumeroDocumento + "_" + FunzioniGlobali.FormattaData(DataDocumento, eTipoFormatoData.eTFD_Italiano) & "_" & LinkFornitore.LinkAnagrafica.Id

        ' With no supplier registry the key ends in _0 and can match another supplier's document.
        If MainController.IsDebugging AndAlso LinkFornitore.LinkAnagrafica.Id = 0 Then Stop

        ' Trimmed and lowercased so comparisons ignore case and outer spaces.
        Return vChiave.Trim.ToLower
    End Function

    '4755
    Public Property LinkTipoIntervento18 As CCatalogo
        Get
            ' This getter reads through GetControlValueValido while the setter writes
            ' LinkedElement. The link properties further down read LinkedElement for both
            ' directions.
            Return CType(getCampo("Id_Tipo_Intervento_18"), CPerLinkField).GetControlValueValido()
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Tipo_Intervento_18"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    '4628
    Public Property LinkRegistrazioneCLPCTrainante As CRegistrazioneContabile
        Get
            Return CType(getCampo("Id_Registrazione_CLPC_Trainante"), CPerLinkField).GetControlValueValido()
        End Get
        Set(value As CRegistrazioneContabile)
            CType(getCampo("Id_Registrazione_CLPC_Trainante"), CPerLinkField).LinkedElement = value
        End Set
    End Property


    Public Property Superbonus As Boolean
        Get
            ' Read through GetControlValueValido. ForzaConfermaPagamento and Seleziona read
            ' AsBoolean directly instead.
            Return getCampo("Superbonus").GetControlValueBooleanoValido()
        End Get
        Set(value As Boolean)
            getCampo("Superbonus").AsBoolean = value
        End Set
    End Property

    '4628
    Public Property AnnoCLPC As Integer
        Get
            ' Integer year that is copied to the registration only together with a certification
            ' type. Without a type, CreaSpesaConsuntiva writes 0 to the registration.
            Return getCampo("Anno_CLPC").GetControlValueValido()
        End Get
        Set(value As Integer)
            getCampo("Anno_CLPC").AsInteger = value
        End Set
    End Property

    '4643
    Public Function EsisteCodiceFlusso(ByRef pTipo As CCatalogo, pValore As String) As CFattureTelematiche_CodiceFlusso
        ' Returns the first available flow code whose value equals pValore, ignoring case, or
        ' Nothing. The search is linear over the in-memory collection in insertion order.
        For Each vElementoC In Me.CodiciFlussoDisponibili
            Dim vElemento = CType(vElementoC, CFattureTelematiche_CodiceFlusso)
            ' When pTipo is not set, an entry of any type matches on value.
            If AssignedAndSet(pTipo) AndAlso Not CPERELEMENT_RappresentaStessoElemento(vElemento.LinkTipo, pTipo) Then Continue For
            If vElemento.Valore.ToLower = pValore.ToLower Then
                Return vElemento
            End If
        Next

        Return Nothing
    End Function

    '4643
    Public Function AggiungiCodiceFlusso(ByRef pTipo As CCatalogo, pValore As String) As CFattureTelematiche_CodiceFlusso
        ' An empty pValore returns Nothing without searching. Otherwise an existing code with the
        ' same type and value is reused, so repeated calls with the same pair keep a single entry.
        Dim vCodice As CFattureTelematiche_CodiceFlusso = Nothing

        If pValore <> "" Then
            vCodice = EsisteCodiceFlusso(pTipo, pValore)
            If vCodice Is Nothing Then
                ' The new entry is appended to CodiciFlussoDisponibili first, then given its type
                ' and value.
                vCodice = CType(Me.CodiciFlussoDisponibili.AggiungiNuovo(), CFattureTelematiche_CodiceFlusso)
                vCodice.LinkTipo = pTipo
                vCodice.Valore = pValore
            End If
        End If

        Return vCodice
    End Function

    '0638
    Public Function IsFatturaFlussoDP() As Boolean
        ' True when the data attachment located by file-path suffix is present. IsFatturaFlussoMD
        ' does the same test through the description lookup.
        Return GetAllegatoDatiFlussiDP() IsNot Nothing
    End Function

    '2736
    Public Function IsFatturaFlussoMD() As Boolean
        Return GetAllegatoDatiFlussiMD() IsNot Nothing
    End Function

    '2736
    Public Function GetNomeAllegatoDatiFlussiMD() As String
        ' Fixed description that GetAllegatoDatiFlussiMD looks for among the attachments. Changing
        ' it changes which attachment IsFatturaFlussoMD detects.
        Return "Netbuilder"
    End Function

    '0638
    Public Function GetNomeAllegatoDatiFlussiDP() As String
        ' Fixed base name. GetAllegatoDatiFlussiDP lowercases it and appends .xml before comparing
        ' it with the end of each attachment path.
        Return "PERSONAL"
    End Function

    '2736
    Public Function GetAllegatoDatiFlussiMD() As CAllegato
        ' The MD attachment is found by its description, unlike the DP one.
        Return CType(Me.Allegati.TrovaIlPrimoDalValoreDelCampo("Descrizione", GetNomeAllegatoDatiFlussiMD(), False), CAllegato)
    End Function

    '0639 '2736
    Public Function GetAllegatoDatiFlussiDP() As CAllegato
        ' Matched on the file path suffix, not on the description, so any path ending in
        ' personal.xml counts, whatever precedes it.
        Dim vNomeFile = GetNomeAllegatoDatiFlussiDP.ToLower + ".xml"
        For Each vElementoC In Me.Allegati '2382
            Dim vAllegato = CType(vElementoC, CAllegato)
            ' The first attachment in collection order whose lowercased path ends with the name is
            ' returned, and later matches are not examined.
            If vAllegato.Percorso.ToLower.EndsWith(vNomeFile) Then
                Return vAllegato
            End If
        Next
        Return Nothing
    End Function

    '0633
    Public Overridable Function IsPagamentoDaCreare(pTipo As String) As Boolean
        ' With NonCrearePagamenti off, every payment type is created. With it on, only types whose
        ' catalogue Valore appears in ListaIdTipoPagamentiDaImportareSempre are created, and an
        ' empty type is refused without a lookup.
        If LinkGestore.LinkImpostazioniGlobali.NonCrearePagamenti Then
            ' Example: with NonCrearePagamenti on and a type listed in the always-import list, the
            ' result is True. The same type with the setting off is True as well, while an
            ' unlisted type with the setting on is False.
            If pTipo <> "" AndAlso AssignedAndSet(CATALOGO_GetDaListaID(LinkGestore.LinkImpostazioniGlobali.ListaIdTipoPagamentiDaImportareSempre).TrovaIlPrimoDalValoreDelCampo("Valore", pTipo, False)) Then
                Return True
            End If
            Return False
        End If

        Return True
    End Function

    '0633
    Public Overridable Function IsPagamentoDaConfermare(pTipo As String, pData As DateTime) As Boolean
        ' Order of precedence: the per-document force flag, then the global ConfermaIPagamenti
        ' setting, then the list of payment types to confirm.
        If Me.ForzaConfermaPagamento Then Return True

        ' The global switch confirms a payment whatever its type and date, after the per-document
        ' flag and before the type list.
        If LinkGestore.LinkImpostazioniGlobali.ConfermaIPagamenti Then Return True

        ' Past the two overrides, a payment type must appear in ListaIdTipoPagamentiDaConfermare,
        ' matched by catalogue Valore, to be confirmed. A type missing from the list returns
        ' False.
        If AssignedAndSet(CATALOGO_GetDaListaID(LinkGestore.LinkImpostazioniGlobali.ListaIdTipoPagamentiDaConfermare).TrovaIlPrimoDalValoreDelCampo("Valore", pTipo, False)) Then
            If LinkGestore.LinkImpostazioniGlobali.ConfermaSoloIPagamentiScaduti Then '16722
                ' Exit Function returns False here. A listed type with no date, or due today or
                ' later, is not confirmed. One due yesterday is.
                If pData = Nothing OrElse pData >= Today.Date Then Exit Function '16722
            End If
            Return True
        End If

        Return False
    End Function

    '0630
    Public Function GetPDFCortesia() As CFattureTelematiche_Allegato
        ' Looks up the first attachment whose Descrizione equals the constant and returns Nothing
        ' when none does. The result is cast to CFattureTelematiche_Allegato.
        Return CType(Me.Allegati.TrovaIlPrimoDalValoreDelCampo("Descrizione", cNOME_PDF_CORTESIA, False), CFattureTelematiche_Allegato)
    End Function

    '0601
    Public Property Partner As eFattureTelematiche_Partner
        Get
            ' Stored as an integer and returned as the enum. The setter writes the raw number.
            Return getCampo("Partner").GetControlValueValido()
        End Get
        Set(value As eFattureTelematiche_Partner)
            getCampo("Partner").AsInteger = value
        End Set
    End Property

    '3321
    Public Property CausalePagamentoRA As String
        Get
            ' Read through GetControlValueValido, like the other fields declared with the fifth
            ' constructor flag set to True.
            Return getCampo("Causale_Pagamento_RA").GetControlValueValido()
        End Get
        Set(value As String)
            getCampo("Causale_Pagamento_RA").AsString = value
        End Set
    End Property

    '0633
    Public Property LinkFatturaRendiconto As CFattura
        Get
            Return CType(getCampo("Id_Fattura_Rendiconto"), CPerLinkField).GetControlValueValido()
        End Get
        Set(value As CFattura)
            CType(getCampo("Id_Fattura_Rendiconto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    '0614 '3038
    Public Property LinkRegimeFiscale As CCatalogo
        Get
            Return CType(getCampo("Id_Regime_Fiscale"), CPerLinkField).GetControlValueValido()
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Regime_Fiscale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    '0660
    Public Property LinkTipoCassaPrevidenziale As CCatalogo
        Get
            Return CType(getCampo("Id_Tipo_Cassa_Previdenziale"), CPerLinkField).GetControlValueValido()
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Tipo_Cassa_Previdenziale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    '4100
    'Da utilizzare con gestori senza identificativo documento (Promemoria, FT) e senza identificativo fornitore (FT... anche da web)
    Public Overridable Function GetIdentificativoPerIgnoraDocumento() As String
        ' Partner is converted with CType, which yields the enum's number, not its name.
        Return Txt_ConcatenaStringa(Txt_ConcatenaStringa(CType(Me.Partner, String), Me.IdentificatoreFattura, "-"), Me.IdentificatoreFornitore, "-")
    End Function

#Region "Calcolati"
    '4643
    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        ' The base class creates its fields first. CambiaImportoNetto also fetches three of these
        ' names to refresh grid cells, so renaming one here breaks that refresh as well as the
        ' wiring.
        MyBase.DoCreaCampiNonPersistenti(vSender)

        ' Each calculated field created here needs a handler wired in DoAssegnaEventiACampi under
        ' exactly the same name.
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_ImportoNetto")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RiferimentoFattura")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RiferimentoAllegati")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RiferimentoPagamenti")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RiferimentoDistribuzioneSpesaPersonale")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RiferimentoDistribuzioneSpesaCondominiale")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Ordinamento")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Esercizio")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Fornitore")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Condominio")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_CondominioCF")

        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_DataDocumento")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Descrizione_Su_Unica_Riga")

        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_CLPC")
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_OrdinamentoRicevutaIl")
    End Sub

    '4643
    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        ' Runs after the base wiring. Each OnCalcolaCampo handler receives the display value by
        ' reference and assigns it, which is why the Calcola methods write into Sender instead of
        ' returning a value.
        MyBase.DoAssegnaEventiACampi(vSender)

        Me.ElencoCampiNonPersistenti.getCampo("Calc_OrdinamentoRicevutaIl").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaOrdinamentoRicevutaIl)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_ImportoNetto").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaImportoNetto)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_RiferimentoFattura").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRiferimentoFattura)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_RiferimentoAllegati").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRiferimentoAllegati)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_RiferimentoPagamenti").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRiferimentoPagamenti)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_RiferimentoDistribuzioneSpesaPersonale").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRiferimentoDistribuzioneSpesaPersonale)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_RiferimentoDistribuzioneSpesaCondominiale").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRiferimentoDistribuzioneSpesaCondominiale)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_Ordinamento").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaOrdinamento)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_Esercizio").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaEsercizio)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_Fornitore").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaFornitore)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_Condominio").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominio)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_CondominioCF").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominioCF)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_DataDocumento").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaDataDocumento)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_Descrizione_Su_Unica_Riga").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaDescrizioneSuUnicaRiga)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_CLPC").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCLPC)
    End Sub

    '5237
    'pDistribuzione = distribuzione target
    Public Overridable Function CreaRipartizioneDaDettagli(pDistribuzione As CDistribuzioneSpesa, pCondominiale As Boolean) As Boolean
        ' Never overwrites an existing split: returns False without changes if either share
        ' already has an amount or valid lines.
        If EsisteDistribuzioneSpesa(False) Then Return False
        '5251
        'Trova capitolo unico esistente
        Dim vCapitoliUnici As New CPerCollection(GetType(CSottocapitolo))
        ' Subchapters are loaded only when an exercise is set and the target is condominial. The
        ' three filters join subchapter to chapter to thousandths table to exercise, so the query
        ' returns the subchapters that belong to this exercise.
        If AssignedAndSet(LinkEsercizio) Then
            If pCondominiale Then
                vCapitoliUnici.ListaCondizioni.AggiungiFiltro("", "id_capitolo", " = ", "capitoli.id")
                vCapitoliUnici.ListaCondizioni.AggiungiFiltro("capitoli", "id_tabella_millesimale", " = ", "tabellemillesimali.id")
                vCapitoliUnici.ListaCondizioni.AggiungiFiltro("tabellemillesimali", "id_esercizio", " = ", LinkEsercizio.Id)
                vCapitoliUnici.Carica(True, )
            End If
        End If

        ' Each non-zero document line becomes one line of the target split, copying description
        ' and amount. Zero-amount lines are skipped, so a document whose lines are all zero leaves
        ' the target empty.
        For Each vDettaglioC In Me.Dettagli
            Dim vDettaglio = CType(vDettaglioC, CFattureTelematiche_Dettaglio)
            If vDettaglio.Importo = 0 Then Continue For
            Dim vNuovoDettaglio = CType(pDistribuzione.Dettagli.AggiungiNuovo(), CRegistrazioneContabile_Dettaglio)
            vNuovoDettaglio.Descrizione = vDettaglio.Descrizione
            vNuovoDettaglio.Importo = vDettaglio.Importo

            ' A line counts for withholding only when its exemption nature is taxable, and,
            ' outside the minimum regime, also marked SoggettoRitenuta.
            vNuovoDettaglio.IgnoraInRA = Not FISCALI_IsNaturaEsenzione_Imponibile(vDettaglio.LinkNaturaEsenzioneIVA)

            ' Example: a line with a taxable nature and SoggettoRitenuta False under an ordinary
            ' regime gets IgnoraInRA True. The same line under the minimum regime keeps IgnoraInRA
            ' False.
            If Not FISCALI_IsRegimeMinimi(LinkRegimeFiscale) AndAlso Not vDettaglio.SoggettoRitenuta Then vNuovoDettaglio.IgnoraInRA = True
            'Collega sottocapitolo
            If vCapitoliUnici.Count = 1 Then
                ' A subchapter is assigned only when the exercise has exactly one. With none or
                ' several, the line stays without a subchapter, and VerificaDistribuzioneSpesa
                ' rejects it until one is set. Personal targets never get a subchapter here
                ' because the collection stays empty for them.
                vNuovoDettaglio.LinkSottocapitolo = CType(vCapitoliUnici.Item(0), CSottocapitolo)
            End If
        Next

        If pDistribuzione.Dettagli.Count = 1 Then
            Dim vDettaglio As CRegistrazioneContabile_Dettaglio = CType(pDistribuzione.Dettagli.Item(0), CRegistrazioneContabile_Dettaglio)
            ' A single line that repeats the document description, ignoring case, is blanked. The
            ' check for a missing description accepts an empty line description only while the
            ' document's own Descrizione is not empty.
            If vDettaglio.Descrizione.ToLower = Me.Descrizione.ToLower Then
                vDettaglio.Descrizione = ""
            End If
        End If

        ' Re-applies the current netto so the new lines are scaled to it. CambiaImportoNetto
        ' divides by the sum of the split lines, so it has to run after they exist.
        Me.CambiaImportoNetto(Me.ImportoNetto)

        Return True
    End Function

    Public Overridable Function ServizioAbilitato(pMostraStatoServizio As Boolean, pMostraAvvisoHacker As Boolean, Optional pForzaDisabilitazioneAvvisoTolleranza As Boolean = False) As Boolean
        ' Returns True in this class. The method is Overridable, so derived classes can replace
        ' the answer.
        Return True
    End Function

    '3496
    Public Function CreaRipartizioniDaRegistrazioneContabile(ByRef pRegistrazione As CRegistrazioneContabile) As Boolean
        ' The old split objects are replaced, not cleared. Lines with a subchapter become
        ' condominial and all others become personal.
        Me.LinkDistribuzioneSpesa_Condominiale = New CDistribuzioneSpesa
        Me.LinkDistribuzioneSpesa_Personale = New CDistribuzioneSpesa
        For Each vDettaglioC In pRegistrazione.Dettagli
            Dim vDettaglio = CType(vDettaglioC, CRegistrazioneContabile_Dettaglio)
            Dim vNuovoDettaglio As CRegistrazioneContabile_Dettaglio
            ' Example: registration lines A with a subchapter for 600 and B with a quota for 400
            ' produce a condominial split of 600 and a personal split of 400. Each line keeps the
            ' link that decided its side.
            If AssignedAndSet(vDettaglio.LinkSottocapitolo) Then
                vNuovoDettaglio = CType(Me.LinkDistribuzioneSpesa_Condominiale.Dettagli.AggiungiNuovo(), CRegistrazioneContabile_Dettaglio)
                vNuovoDettaglio.LinkSottocapitolo = vDettaglio.LinkSottocapitolo
            Else
                vNuovoDettaglio = CType(Me.LinkDistribuzioneSpesa_Personale.Dettagli.AggiungiNuovo(), CRegistrazioneContabile_Dettaglio)
                vNuovoDettaglio.LinkQuota = vDettaglio.LinkQuota
            End If
            vNuovoDettaglio.Descrizione = vDettaglio.Descrizione
            vNuovoDettaglio.Importo = vDettaglio.Importo
            ' The withholding flag is copied from the registration line. It is not recomputed from
            ' the exemption nature, as CreaRipartizioneDaDettagli does.
            vNuovoDettaglio.IgnoraInRA = vDettaglio.IgnoraInRA
        Next

        Me.CambiaImportoNetto(Me.ImportoNetto)

        Return True
    End Function

    '4755 '3496
    Public Function CreaPagamentiDaRegistrazioneContabile(ByRef pRegistrazione As CRegistrazioneContabile) As Boolean
        ' Existing document payments are cleared first, so the call replaces the payment list
        ' instead of merging into it.
        Me.Pagamenti.Clear()
        For Each vPagamentoC In pRegistrazione.Pagamenti
            Dim vPagamento = CType(vPagamentoC, CRegistrazioneContabile_Pagamento)
            ' Payments with amount zero come back as Nothing and are dropped.
            Dim vDocTel = CreaPagamentoTelematico(vPagamento.Importo, vPagamento.Data,, , , vPagamento.LinkEsercizio, vPagamento.LinkContoEsercizio)

            If vDocTel IsNot Nothing Then
                ' The link makes InserisciPagamentiInRegistrazione update this payment instead of
                ' adding a new one.
                vDocTel.LinkPagamentoEsistente = vPagamento '4755
                ' Confirmation and mode are taken from the registration, replacing what
                ' CreaPagamentoTelematico derived.
                vDocTel.Confermato = vPagamento.Confermato '4680
                vDocTel.LinkModalitàPagamento = vPagamento.LinkTipoPagamento '4461
                Me.Pagamenti.AggiungiNuovo(vDocTel) '4461
            End If
        Next
        ' Returns True even when no payment was copied, which lets ImportaDaRendiconto go on to
        ' link the registration.
        Return True
    End Function

    '3496 '4643
    Public Function ImportaDaRendiconto(ByRef pRegistrazione As CRegistrazioneContabile, pMostraMessaggi As Boolean) As Boolean
        ' An unset registration returns False straight away. Otherwise three checks can cancel the
        ' import in turn: amount mismatch, different supplier and closed exercise. Each later
        ' check runs only while no earlier one has cancelled.
        If AssignedAndSet(pRegistrazione) Then
            Dim vAnnullaImportazione As Boolean = False
            '2755 '4048
            Dim vDovutoTotale As Decimal = pRegistrazione.Dovuto()

            ' The withholding registration is looked up only when the registration has a linked
            ' invoice, so without an invoice the amount due is the registration's alone.
            Dim vFattura = pRegistrazione.GetFatturaCollegata() '4234
            Dim vRitenutaAcconto As CRegistrazioneContabile = Nothing
            If AssignedAndSet(vFattura) Then
                vRitenutaAcconto = pRegistrazione.GetRegistrazioneConRitenutaAcconto(eTipoRitenutaAcconto.eTRA_Ritenuta)
            End If
            If AssignedAndSet(vRitenutaAcconto) Then
                vDovutoTotale += vRitenutaAcconto.Dovuto()
            End If
            ' The registration's amount due, plus the linked withholding registration when an
            ' invoice is linked, must match ImportoTotale within 0.01. Example: total 1000.00,
            ' registration 800.00 plus withholding 200.00 matches.
            If Math.Abs(vDovutoTotale - Me.ImportoTotale) > 0.01 Then
                If pMostraMessaggi Then
                    Dim vMsg = "Importo fattura importata: " + FormattaValuta(Me.ImportoTotale, True, , " ") + vbCrLf
                    '4048
                    vMsg += "Importo spesa in bilancio"
                    If AssignedAndSet(vRitenutaAcconto) Then
                        vMsg += " + R.A.: " + FormattaValuta(pRegistrazione.Dovuto() + vRitenutaAcconto.Dovuto, True, , " ") + vbCrLf
                    Else
                        vMsg += ": " + FormattaValuta(pRegistrazione.Dovuto(), True, , " ") + vbCrLf
                    End If
                    vMsg += vbCrLf
                    vMsg += "Gli importi non corrispondono: si desidera proseguire ugualmente con l'aggiornamento delle spese inserite a bilancio utilizzando gli importi"
                    vMsg += " presenti nella fattura da importare?"

                    If MSMsgBox(vMsg, , vbQuestion + vbYesNo) <> vbYes Then
                        vAnnullaImportazione = True
                    End If
                Else
                    ' In silent mode an amount mismatch never cancels the import.
                    vAnnullaImportazione = False
                End If
            End If
            ' Compares the registry Id of the registration's invoice with that of this document's
            ' supplier. Without a linked invoice the check is skipped.
            If Not vAnnullaImportazione AndAlso AssignedAndSet(vFattura) AndAlso vFattura.LinkAnagrafica.Id <> Me.LinkFornitore.LinkAnagrafica.Id Then
                If pMostraMessaggi Then
                    Dim vMsg = "Fattura importata intestata a:" & vbCrLf
                    vMsg += Me.LinkFornitore.LinkAnagrafica.RagioneSociale + vbCrLf + vbCrLf
                    vMsg += "Fattura inserita nel rendiconto - intesta a:" & vbCrLf
                    vMsg += vFattura.LinkAnagrafica.RagioneSociale + vbCrLf + vbCrLf
                    vMsg += "Si desidera proseguire ugualmente?"

                    ' vbDefaultButton2 makes No the default answer for the supplier and
                    ' closed-exercise questions, unlike the amount question.
                    If MSMsgBox(vMsg, , vbQuestion + vbYesNo + vbDefaultButton2) <> vbYes Then
                        vAnnullaImportazione = True
                    End If
                Else
                    ' In silent mode a different supplier always cancels.
                    vAnnullaImportazione = True
                End If
            End If
            ' An inactive exercise on the registration, or on the withholding registration when
            ' there is one, starts the closed-exercise check.
            If Not vAnnullaImportazione AndAlso (Not pRegistrazione.LinkEsercizio.Attivo OrElse (AssignedAndSet(vRitenutaAcconto) AndAlso Not vRitenutaAcconto.LinkEsercizio.Attivo)) Then
                If pMostraMessaggi Then
                    Dim vMsg = "Le modifiche saranno applicate a registrazioni inserite in esercizi chiusi, proseguire con l'operazione?"

                    If MSMsgBox(vMsg, , vbQuestion + vbYesNo + vbDefaultButton2) <> vbYes Then
                        vAnnullaImportazione = True
                    End If
                Else
                    '2325
                    vAnnullaImportazione = True
                    ' In silent mode a closed exercise is accepted only when the registration's
                    ' first invoice total equals ImportoTotale exactly. Example: invoice 1000.00
                    ' against total 1000.00 proceeds, 1000.01 cancels. With no invoices the import
                    ' stays cancelled.
                    If pRegistrazione.Fatture.Count > 0 Then
                        vFattura = CType(pRegistrazione.Fatture(0), CFattura)
                        If vFattura.Totale = Me.ImportoTotale Then vAnnullaImportazione = False
                    End If
                End If
            End If

            If Not vAnnullaImportazione Then
                '4926
                Me.LinkTipoCertificazioneStraordinaria = pRegistrazione.LinkTipoCertificazioneStraordinaria
                ' The certification fields are copied from the registration before the splits and
                ' payments are rebuilt from it.
                Me.AnnoCLPC = pRegistrazione.AnnoCLPC
                Me.LinkRegistrazioneCLPCTrainante = pRegistrazione.LinkRegistrazioneCLPCTrainante '5298
                Me.Superbonus = pRegistrazione.Superbonus
                Me.LinkTipoIntervento18 = pRegistrazione.LinkTipoIntervento18
                ' Both calls replace the document's splits and payments. The registration is
                ' linked only after both return True.
                If Me.CreaRipartizioniDaRegistrazioneContabile(pRegistrazione) AndAlso Me.CreaPagamentiDaRegistrazioneContabile(pRegistrazione) Then
                    ' Setting the registration also clears LinkPagamentoEsistente on payments that
                    ' belong to another registration.
                    Me.LinkRegistrazioneContabile = pRegistrazione
                    Dim vCambiaEsercizio = False
                    If AssignedAndSet(Me.LinkEsercizio) AndAlso AssignedAndSet(pRegistrazione.LinkEsercizio) Then
                        vCambiaEsercizio = (Me.LinkEsercizio.Id = pRegistrazione.LinkEsercizio.Id)
                    End If
                    Me.LinkEsercizio = pRegistrazione.LinkEsercizio
                    ' vCambiaEsercizio is True only when the two exercises already have the same
                    ' Id. The assignment above then skips CambiaEsercizio, so it is forced here.
                    ' Either way the new splits and payments are aligned to the exercise exactly
                    ' once.
                    Me.CambiaEsercizio(Me.LinkEsercizio, False, vCambiaEsercizio)
                    ' A non-empty registration description replaces the document's, and an empty
                    ' one keeps the current text.
                    If pRegistrazione.Descrizione <> "" Then Me.Descrizione = pRegistrazione.Descrizione '2976
                    ' The withholding is taken from the registration only when the document has
                    ' none. Netto then becomes total minus withholding, for example 1000 - 200 =
                    ' 800, and the setter re-splits it.
                    If Me.ImportoRitenutaAcconto = 0 AndAlso AssignedAndSet(vRitenutaAcconto) AndAlso vRitenutaAcconto.Dovuto <> 0 Then
                        Me.ImportoRitenutaAcconto = vRitenutaAcconto.Dovuto()
                        Me.ImportoNetto = ImportoTotale - ImportoRitenutaAcconto
                    End If
                    Return True
                End If
            End If
        End If

        ' Reached when the registration is unset, when a check cancelled, or when either rebuild
        ' call returns False.
        Return False
    End Function

    '3496
    Public Function EsisteDistribuzioneSpesa(ByRef pDistribuzioneSpesa As CDistribuzioneSpesa, pFalsoSeEsistonoDettagliNonCollegati As Boolean) As Boolean
        ' A split whose lines sum to zero still exists while it has valid lines. Only zero amount
        ' together with no valid lines counts as missing.
        If pDistribuzioneSpesa.GetImportoDaDettagli() = 0 AndAlso pDistribuzioneSpesa.Dettagli.Validi().Count = 0 Then Return False
        ' With the flag set, a split that has any unlinked lines also counts as missing, so a
        ' half-assigned split can be treated as absent.
        If pFalsoSeEsistonoDettagliNonCollegati AndAlso pDistribuzioneSpesa.GetDettagliNonCollegati().Count > 0 Then Return False
        Return True
    End Function

    '3496
    Public Function EsisteDistribuzioneSpesa(pFalsoSeEsistonoDettagliNonCollegati As Boolean) As Boolean
        ' Either split existing is enough. CreaRipartizioneDaDettagli passes False here, so a
        ' split that has lines counts as existing even when some lines are unlinked.
        If EsisteDistribuzioneSpesa(Me.LinkDistribuzioneSpesa_Condominiale, pFalsoSeEsistonoDettagliNonCollegati) Then Return True
        If EsisteDistribuzioneSpesa(Me.LinkDistribuzioneSpesa_Personale, pFalsoSeEsistonoDettagliNonCollegati) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Only a non-empty invoice identifier makes the document valid.
    ''' </summary>
    Public Function IsValida() As Boolean
        Return Me.IdentificatoreFattura <> ""
    End Function

    '3496
    Public Function GetPrimaDataPagamento() As DateTime
        ' This is the first payment in collection order, not the earliest. With no payments it is
        ' Nothing.
        Dim vData As DateTime = Nothing
        If Me.Pagamenti.Count > 0 Then
            vData = CType(Me.Pagamenti(0), CFattureTelematiche_Pagamento).Data
        End If
        Return vData
    End Function

    '18041
    Public Function GetDataPagamentoPiùVecchia() As DateTime
        ' Example: payments that are undated, dated day 10 and dated day 3 of the same month
        ' return day 3. With no dated payment the result is the same Nothing as with no payments
        ' at all.
        Dim vDataMin As DateTime = Nothing
        ' An undated payment leaves vDataMin at Nothing, so the next dated payment replaces it.
        ' Undated payments are effectively skipped unless all are undated.
        For Each vPag As CFattureTelematiche_Pagamento In Me.Pagamenti
            If vPag.Data <> Nothing AndAlso (vDataMin = Nothing OrElse vPag.Data < vDataMin) Then vDataMin = vPag.Data
        Next
        Return vDataMin
    End Function

    '4784
    Public Function GetIBAN_Pagamento() As String
        ' Returns the one supplier IBAN shared by the payments that carry one. Payments without an
        ' IBAN are skipped, two different IBANs return an empty string, and so does the absence of
        ' any IBAN. The comparison is exact, so differences in case or spacing count as different
        ' IBANs.
        Dim vIBAN = ""
        For Each vPagamentoC In Me.Pagamenti
            Dim vPagamento = CType(vPagamentoC, CFattureTelematiche_Pagamento)
            If vPagamento.IBAN_Fornitore <> "" Then
                If vIBAN = "" Then
                    vIBAN = vPagamento.IBAN_Fornitore
                ElseIf vIBAN <> vPagamento.IBAN_Fornitore Then
                    Return ""
                End If
            End If
        Next
        Return vIBAN
    End Function

    '4793
    Public Function GetModalitàPagamento(Optional pPermettiAssegnamentoDefault As Boolean = False) As CCatalogo
        ' Works like GetIBAN_Pagamento. Payments without a mode are skipped, and two different
        ' mode Ids return Nothing at once, before the default could be applied.
        Dim vModPag As CCatalogo = Nothing
        For Each vPagamentoC In Me.Pagamenti
            Dim vPagamento = CType(vPagamentoC, CFattureTelematiche_Pagamento)
            If AssignedAndSet(vPagamento.LinkModalitàPagamento) Then
                If vModPag Is Nothing Then
                    vModPag = vPagamento.LinkModalitàPagamento
                ElseIf vModPag.Id <> vPagamento.LinkModalitàPagamento.Id Then
                    Return Nothing
                End If
            End If
        Next

        If pPermettiAssegnamentoDefault AndAlso vModPag Is Nothing Then
            ' The default TipiPagamento entry is used only when no payment carries a mode and the
            ' caller allows it. A conflict between modes still yields Nothing.
            Return Catalogo_TrovaPredefinito("TipiPagamento")
        Else
            Return vModPag
        End If
    End Function

    ''' <summary>
    ''' Only payments with a mode are compared, by account Id. Two different accounts give Nothing.
    ''' </summary>
    Public Function GetPonteEsercizioConto() As CPonteEsercizioConto
        ' Uses the same single-value pattern as GetIBAN_Pagamento and GetModalitàPagamento, but
        ' the value compared is the payment's exercise account.
        Dim vPeCo As CPonteEsercizioConto = Nothing
        For Each vPagamentoC In Me.Pagamenti
            Dim vPagamento = CType(vPagamentoC, CFattureTelematiche_Pagamento)
            If AssignedAndSet(vPagamento.LinkModalitàPagamento) Then
                If vPeCo Is Nothing Then
                    vPeCo = vPagamento.LinkContoEsercizio
                ElseIf vPeCo.Id <> vPagamento.LinkContoEsercizio.Id Then
                    Return Nothing
                End If
            End If
        Next

        Return vPeCo
    End Function

    ''' <summary>
    ''' The base checks run first, and the document checks run only if they pass, with messages
    ''' shown.
    ''' </summary>
    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        If MyBase.CheckDati(vFermaSuErrore, vSender) Then
            Return Me.VerificaElemento(vSender)
        End If
        Return False
    End Function

    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        ' Shows messages in every case. Callers that need a silent check call
        ' DoVerificaElemento(False) directly.
        Return Me.DoVerificaElemento(True)
    End Function

    '3496 '4766 '5085
    Public Function DoVerificaElemento(pMostraMessaggio As Boolean) As Boolean
        Dim vMsgIniziale = ""
        ' The reference header is computed once here and placed in front of each message this
        ' method shows.
        Me.CalcolaRiferimento(vMsgIniziale)

        ' The exercise must be set before the split checks run, because those checks compare each
        ' line's exercise with this one and would dereference an unset exercise.
        If Not AssignedAndSet(Me.LinkEsercizio) Then
            If pMostraMessaggio Then MSMsgBox(Txt_ConcatenaStringa(vMsgIniziale, "Selezionare l'esercizio in cui inserire questa registrazione", vbCrLf + vbCrLf), , vbExclamation)
            Return False
        End If

        ' The condominial split is checked before the personal one, and the first failure ends the
        ' chain after showing its own message.
        If Not VerificaDistribuzioneSpesa(Me.LinkDistribuzioneSpesa_Condominiale, eTipoDistribuzioneSpesa.Condominiale, pMostraMessaggio) Then Return False

        If Not VerificaDistribuzioneSpesa(Me.LinkDistribuzioneSpesa_Personale, eTipoDistribuzioneSpesa.Personale, pMostraMessaggio) Then Return False

        'Controllo registrazioni contabili vuote
        If Me.Partner <> eFattureTelematiche_Partner.Documenti_Postali Then '2618 '4949
            ' An empty split is accepted only when the document is already linked to a
            ' registration, or for postal documents.
            If Not AssignedAndSet(Me.LinkRegistrazioneContabile) AndAlso Me.LinkDistribuzioneSpesa_Condominiale.Dettagli.Count = 0 AndAlso Me.LinkDistribuzioneSpesa_Personale.Dettagli.Count = 0 Then
                If pMostraMessaggio Then
                    MSMsgBox(Txt_ConcatenaStringa(vMsgIniziale, "Non è stata indicata la modalità di ripartizione della spesa", vbCrLf + vbCrLf), , vbExclamation)
                End If
                Return False
            End If
        End If

        '18968
        If Not Me.VerificaDatiPagamenti(pMostraMessaggio) Then Return False

        '4911
        If Me.IsDocumentoGiàPresente(pMostraMessaggio) Then Return False

        ' Reached only after the exercise, both splits, the empty-split rule, the payment data and
        ' the duplicate check have all passed.
        Return True
    End Function

    '5085
    Public Function VerificaDistribuzioneSpesa(ByRef pDistribuzioneSpesa As CDistribuzioneSpesa, pTipo As eTipoDistribuzioneSpesa, pMostraMessaggio As Boolean) As Boolean
        ' Walks the lines of the split and stops at the first problem, so each call shows at most
        ' one message. An empty split passes.
        Dim vMsgIniziale = ""
        ' The label starts as CONDOMINIALE, so an unexpected type still produces readable messages
        ' after the debug stop.
        Dim vTipoS = "CONDOMINIALE"
        If pTipo = eTipoDistribuzioneSpesa.Personale Then
            vTipoS = "PERSONALE"
        ElseIf pTipo = eTipoDistribuzioneSpesa.Condominiale Then
            vTipoS = "CONDOMINIALE"
        ElseIf MainController.IsDebugging Then
            Stop
        End If
        Me.CalcolaRiferimento(vMsgIniziale)

        For Each vDettaglio As CRegistrazioneContabile_Dettaglio In pDistribuzioneSpesa.Dettagli
            ' The check fails only when both the document description and the line description are
            ' empty.
            If Me.Descrizione + vDettaglio.Descrizione = "" Then
                If pMostraMessaggio Then
                    Dim vMsg = vMsgIniziale + vbCrLf + vbCrLf
                    vMsg += "Per una delle quote della ripartizione " + vTipoS + " non è stata indicata la descrizione: "
                    vMsg += "assegnare una descrizione alla singola quota oppure indicare un testo nella casella ""Descrizione"" collegata a questo documento"
                    MSMsgBox(vMsg, , vbExclamation)
                End If
                Return False
            End If

            ' The link checked depends on the split type. Condominial lines need a subchapter and
            ' personal lines need a quota, and each must lead to this document's exercise.
            Select Case pTipo
                Case eTipoDistribuzioneSpesa.Condominiale
                    If Not AssignedAndSet(vDettaglio.LinkSottocapitolo) Then
                        If pMostraMessaggio Then
                            Dim vMsg = vMsgIniziale + vbCrLf + vbCrLf
                            vMsg += "Una delle quote della ripartizione " + vTipoS + " è collegata ad un sottocapitolo non valido"
                            MSMsgBox(vMsg, , vbExclamation)
                        End If
                        Return False
                    Else
                        ' A condominial line must point, through chapter and thousandths table, to
                        ' the document's own exercise.
                        If vDettaglio.LinkSottocapitolo.LinkCapitolo.LinkTabellaMillesimale.LinkEsercizio.Id <> Me.LinkEsercizio.Id Then
                            If pMostraMessaggio Then
                                Dim vMsg = vMsgIniziale + vbCrLf + vbCrLf
                                vMsg += "Una delle quote della ripartizione " + vTipoS + " è collegata all'esercizio " + vDettaglio.LinkSottocapitolo.LinkCapitolo.LinkTabellaMillesimale.LinkEsercizio.NomeEsteso
                                vMsg += " ma la registrazione contabile è impostata per essere inserita nell'esercizio " + Me.LinkEsercizio.NomeEsteso
                                MSMsgBox(vMsg, , vbExclamation)
                            End If
                            Return False
                        End If
                    End If
                Case eTipoDistribuzioneSpesa.Personale
                    If Not AssignedAndSet(vDettaglio.LinkQuota) Then
                        If pMostraMessaggio Then
                            Dim vMsg = vMsgIniziale + vbCrLf + vbCrLf
                            vMsg += "Una delle quote della ripartizione " + vTipoS + " è collegata ad un nominativo non valido"
                            MSMsgBox(vMsg, , vbExclamation)
                        End If
                        Return False
                    Else
                        ' A personal line's quota must belong to the document's own exercise.
                        If vDettaglio.LinkQuota.LinkEsercizio.Id <> Me.LinkEsercizio.Id Then
                            If pMostraMessaggio Then
                                Dim vMsg = vMsgIniziale + vbCrLf + vbCrLf
                                vMsg += "Una delle quote della ripartizione " + vTipoS + " è collegata all'esercizio " + vDettaglio.LinkQuota.LinkEsercizio.NomeEsteso
                                vMsg += " ma la registrazione contabile è impostata per essere inserita nell'esercizio " + Me.LinkEsercizio.NomeEsteso
                                MSMsgBox(vMsg, , vbExclamation)
                            End If
                            Return False
                        End If
                    End If
                Case Else
                    If MainController.IsDebugging Then Stop
            End Select
        Next

        Return True
    End Function

    Public Sub CalcolaCondominio(ByRef Sender As Object)
        ' Shows the condominium name. CalcolaCondominioCF adds the fiscal code after a dash.
        Sender = Me.LinkCondominio.Nome
    End Sub

    Public Sub CalcolaCondominioCF(ByRef Sender As Object)
        ' Example: a condominium named Alfa with fiscal code 123 shows as "Alfa - 123".
        Sender = Me.LinkCondominio.Nome + " - " + Me.LinkCondominio.CodiceFiscale
    End Sub

    Public Sub CalcolaEsercizio(ByRef Sender As Object)
        ' Without an exercise the cell shows five dots, so a missing choice stands out in the
        ' grid.
        If AssignedAndSet(Me.LinkEsercizio) Then
            Sender = Me.LinkEsercizio.Nome
        Else
            Sender = "....."
        End If
    End Sub

    Public Sub CalcolaDataDocumento(ByRef Sender As Object) '5298
        ' A Nothing date gives an empty cell instead of the formatted minimum date.
        If Me.DataDocumento <> Nothing Then
            Sender = FormattaData(Me.DataDocumento)
        Else
            Sender = ""
        End If
    End Sub

    Public Sub CalcolaCLPC(ByRef Sender As Object)
        ' Shows the certification type's short description, or three dots when no type is set.
        If AssignedAndSet(Me.LinkTipoCertificazioneStraordinaria) Then
            Sender = Me.LinkTipoCertificazioneStraordinaria.DescrizioneBreve
        Else
            Sender = "..."
        End If
    End Sub

    '4677
    Public Sub CalcolaDescrizioneSuUnicaRiga(ByRef Sender As Object)
        ' Only CR LF pairs are replaced by spaces. A lone LF or CR stays in the text.
        Sender = Me.Descrizione.Replace(vbCrLf, " ")
    End Sub

    Public Sub CalcolaFornitore(ByRef Sender As Object)
        ' Shows the supplier's company name read straight from the supplier link.
        Sender = Me.LinkFornitore.RagioneSociale
    End Sub

    ''' <summary>
    ''' Builds the header shared by all validation messages: the condominium's short description,
    ''' then the document's long description on a new line.
    ''' </summary>
    Public Sub CalcolaRiferimento(ByRef Sender As Object)
        Sender = Me.LinkCondominio.SysDescrizioneBreve
        Sender = Txt_ConcatenaStringa(Sender, Me.CreaDescrizioneLunga(), vbCrLf)
    End Sub
#End Region

    ''' <summary>
    ''' Only valid payments are summed.
    ''' </summary>
    Public Function GetImportoPagamenti() As Decimal
        Return Me.Pagamenti.Validi().SommaDiCampo("Importo")
    End Function

    ''' <summary>
    ''' Example: netto 800, payments 500 gives a residual of 300.
    ''' </summary>
    Public Function GetResiduo() As Decimal
        Return Me.ImportoNetto - Me.GetImportoPagamenti
    End Function

    '5085
    'pVerificaPagamentoEccessivo = Verifica che i pagamenti non eccedano le spese ripartite
    '
    'Il parametro viene passato a False per due motivi:
    '       - Durante l'inserimento documenti da fatture_cassetto_2_regole
    '       - In caso di inserimento ad esercizi verifica se le fatture possono essere inserite nell'esercizio visualizzato
    Public Function VerificaDatiPagamenti(Optional pMostraMessaggio As Boolean = True, Optional pVerificaPagamentoEccessivo As Boolean = True) As Boolean
        Dim vMsgIniziale = ""
        Me.CalcolaRiferimento(vMsgIniziale)

        For Each vPagamento As CFattureTelematiche_Pagamento In Me.Pagamenti
            ' Payments are checked in collection order, and the first one missing an account or a
            ' date ends the method. Because the account is checked first, a payment missing both
            ' reports the account.
            If Not AssignedAndSet(vPagamento.LinkContoEsercizio) Then
                If pMostraMessaggio Then
                    Dim vMsg = vMsgIniziale + vbCrLf + vbCrLf
                    vMsg += "Selezionare il conto corrente o la cassa da addebitare"
                    MSMsgBox(vMsg, , vbExclamation)
                End If
                Return False
            End If

            If vPagamento.Data = Nothing Then
                If pMostraMessaggio Then
                    Dim vMsg = vMsgIniziale + vbCrLf + vbCrLf
                    vMsg += "Data di pagamento non indicata"
                    MSMsgBox(vMsg, , vbExclamation)
                End If
                Return False
            End If

        Next

        ' CAF_Pagamenti_F24 and Documenti_Postali have empty cases, so they skip the overpayment
        ' question entirely.
        Select Case Partner
            Case eFattureTelematiche_Partner.CAF_Pagamenti_F24

            Case eFattureTelematiche_Partner.Documenti_Postali '4774

            Case Else
                'Verifica che il pagamento non ecceda il valore del documento (Fattura con ritenuta d'acconto)
                If pVerificaPagamentoEccessivo Then
                    ' Both amounts pass through FormattaValuta before comparing, so sub-cent
                    ' differences are rounded away first.
                    Dim vImportoRegistrazione = CType(FormattaValuta(Me.LinkDistribuzioneSpesa_Condominiale.GetImportoDaDettagli() + Me.LinkDistribuzioneSpesa_Personale.GetImportoDaDettagli(), False, , " "), Decimal)
                    Dim vImportoPagato = CType(FormattaValuta(Me.GetImportoPagamenti(), False, , " "), Decimal)
                    ' Only an overpayment of at least 0.01 in absolute value asks the question.
                    ' Example: split 800.00, paid 800.01 asks; paid 500.00 passes silently. The
                    ' question is shown even when pMostraMessaggio is False.
                    If Math.Abs(vImportoPagato) - Math.Abs(vImportoRegistrazione) >= 0.01 Then
                        Dim vMsg = vMsgIniziale + vbCrLf + vbCrLf
                        vMsg += "L'importo pagato (" + FormattaValuta(Math.Abs(vImportoPagato), True, , " ") + ") è diverso dall'importo della registrazione (" + FormattaValuta(Math.Abs(vImportoRegistrazione), True, , " ") + "), si desidera proseguire ugualmente?"
                        If MSMsgBox(vMsg, , vbQuestion + vbYesNo) <> vbYes Then Return False
                    End If
                End If
        End Select

        Return True
    End Function

    Public Function TrovaContoEsercizioPerPagamento(pModalitàPagamento As CCatalogo, ByRef pEsercizio As CEsercizio, Optional pIBAN As String = "") As CPonteEsercizioConto
        Dim vModPagPredef = ""

        ' Without an exercise no account can be chosen, and Nothing is returned whatever the mode.
        If AssignedAndSet(pEsercizio) Then
            If AssignedAndSet(pModalitàPagamento) Then
                vModPagPredef = pModalitàPagamento.Valore.ToUpper
            End If
            ' Only mode value MP01, compared in upper case, selects the exercise's Cassa account.
            ' Any other or missing mode uses the default BancaPosta account matched by IBAN.
            If vModPagPredef = "MP01" Then
                Return pEsercizio.GetContoCorrente_Cassa()
            End If
            Return pEsercizio.GetPonteEsercizioContoPredefinito_BancaPosta(True, pIBAN)
        End If

        Return Nothing
    End Function

    Public Function CreaPagamentoTelematico(pImporto As Decimal, pData As DateTime, Optional pIBAN_Fornitore As String = "", Optional pModalitàPagamento As String = "", Optional pCodicePagamento As String = "", Optional ByRef pEsercizioPagamento As CEsercizio = Nothing, Optional pContoEsercizio As CPonteEsercizioConto = Nothing, Optional pIBAN As String = "") As CFattureTelematiche_Pagamento
        ' Builds a detached payment object. It is not added to Pagamenti here, so callers add it
        ' themselves, as CreaPagamentiDaRegistrazioneContabile does.
        Dim vNuovoPagamento As CFattureTelematiche_Pagamento = Nothing

        ' A zero amount returns Nothing, so every caller must check for Nothing.
        If pImporto <> 0 Then
            vNuovoPagamento = New CFattureTelematiche_Pagamento()
            vNuovoPagamento.Importo = pImporto
            vNuovoPagamento.Data = pData
            vNuovoPagamento.IBAN_Fornitore = pIBAN_Fornitore
            ' The mode string is resolved against the global TipiPagamento catalogue by its Valore
            ' field.
            vNuovoPagamento.LinkModalitàPagamento = CType(MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", pModalitàPagamento, False), CCatalogo)
            vNuovoPagamento.CodicePagamento = pCodicePagamento
            'Esercizio di pagamento
            Dim vEsercizioPagamento = pEsercizioPagamento
            ' Assigned is used, not AssignedAndSet, so any exercise object passed in is used. Only
            ' a missing one is derived from the date.
            If Not Assigned(pEsercizioPagamento) Then
                vEsercizioPagamento = Me.SuggerisciEsercizioPagamento(pData)
            End If
            ' An explicit account passed by the caller takes precedence over the derived one.
            If AssignedAndSet(pContoEsercizio) Then
                vNuovoPagamento.LinkContoEsercizio = pContoEsercizio
            Else
                ' The mode is passed as Nothing here, so the account is always the bank default,
                ' never the one selected by mode.
                vNuovoPagamento.LinkContoEsercizio = TrovaContoEsercizioPerPagamento(Nothing, vEsercizioPagamento, pIBAN)
            End If

            ' Confirmation is decided from the raw mode string and the date as passed, not from
            ' the catalogue entry resolved above.
            vNuovoPagamento.Confermato = IsPagamentoDaConfermare(pModalitàPagamento, pData)
        End If

        Return vNuovoPagamento
    End Function

    Public Function SuggerisciEsercizioPagamento(pData As Date) As CEsercizio
        ' A missing date means today. The exercise comes from the date or from the document
        ' depending on the setting. The ordinary exercise of the condominium found by date is the
        ' fallback, and the result can still be Nothing.
        If pData = Nothing Then pData = Today.Date
        Dim vEsePag As CEsercizio

        ' With EsercizioPagamentoDaData on, the exercise consistent with the date is sought
        ' starting from the document's exercise. With it off, the document's exercise is used as
        ' it is.
        If Me.LinkGestore.LinkImpostazioniGlobali.EsercizioPagamentoDaData Then
            vEsePag = ESERCIZIO_GetCoerente(Me.LinkEsercizio, pData, True, True)
        Else
            vEsePag = Me.LinkEsercizio
        End If

        If vEsePag Is Nothing Then
            vEsePag = ESERCIZIO_Trova(LinkCondominio, pData, ESERCIZIO_GetTipiCoerenti(eCompetenzaEsercizio.Ordinario), True)
        End If

        Return vEsePag
    End Function

    ''' <summary>
    ''' The line is returned but not added to Dettagli.
    ''' </summary>
    Public Function CreaDettaglioTelematico(pDescrizione As String, pImporto As Decimal, pPeriodoInizio As Date, pPeriodoFine As Date, pAliquotaIVA As Decimal, ByRef pNaturaEsenzioneIVA As CCatalogo, pSoggettoRitenuta As Boolean) As CFattureTelematiche_Dettaglio
        ' Fields are copied one to one. No check of amount, period or rate is made here.
        Dim vNuovoDettaglio As New CFattureTelematiche_Dettaglio()
        vNuovoDettaglio.Importo = pImporto
        vNuovoDettaglio.Descrizione = pDescrizione
        vNuovoDettaglio.PeriodoInizio = pPeriodoInizio
        vNuovoDettaglio.PeriodoFine = pPeriodoFine
        vNuovoDettaglio.LinkNaturaEsenzioneIVA = pNaturaEsenzioneIVA
        vNuovoDettaglio.AliquotaIVA = pAliquotaIVA
        vNuovoDettaglio.SoggettoRitenuta = pSoggettoRitenuta

        Return vNuovoDettaglio
    End Function

    ''' <summary>
    ''' The attachment is returned but not added to Allegati. A missing date, description or type
    ''' defaults to the document date, the document description and the DOC type.
    ''' </summary>
    Public Function CreaAllegato(pPercorso As String, pData As Date, pDescrizione As String, Optional pTipo As CCatalogo = Nothing, Optional pIgnoraGecoonline As Boolean = False) As CFattureTelematiche_Allegato
        ' LinkOggetto points at this document. InserisciAllegatiInRegistrazione later points it at
        ' the registration.
        Dim vAllegato As New CFattureTelematiche_Allegato()
        vAllegato.LinkOggetto = Me
        If pData <> Nothing Then
            vAllegato.Data = pData
        Else
            vAllegato.Data = Me.DataDocumento
        End If
        If pDescrizione <> "" Then
            vAllegato.Descrizione = pDescrizione
        Else
            vAllegato.Descrizione = Me.Descrizione
        End If

        If AssignedAndSet(pTipo) Then
            vAllegato.LinkTipo = pTipo
        Else
            ' The fallback type is looked up by Valore DOC in the global TipiAllegato catalogue.
            vAllegato.LinkTipo = CType(MainDB.TrovaCollezioneGlobale("TipiAllegato").TrovaIlPrimoDalValoreDelCampo("Valore", "DOC", False), CCatalogo)
        End If
        vAllegato.Percorso = pPercorso
        '0635
        If Not pIgnoraGecoonline AndAlso Me.LinkGestore.LinkImpostazioniGlobali.Gecoonline Then
            vAllegato.Gecoonline = True
            ' Online rights go to the exercise when one is set, otherwise to the condominium.
            DIRITTI_InizializzaPerGecoonline(vAllegato, vAllegato.DirittiGecoonline, IIf(AssignedAndSet(Me.LinkEsercizio), Me.LinkEsercizio, Me.LinkCondominio))
        End If

        Return vAllegato
    End Function

#Region "0813"
    Public Overridable Function ImpostaComeContabilizzata(pContabilizzata As Boolean, Optional pMostraLog As Boolean = True) As Boolean
        ' Returns False in this class. It is Overridable, so derived classes supply the real
        ' behaviour.
        Return False
    End Function
#End Region

    Public Overrides Sub DoLoadDetails(vSender As Object)
        ' Registers three detail collections, each joined to this document by
        ' Id_Fattura_Telematica equal to Id. The names Pagamenti, Allegati and Dettagli are the
        ' keys that the lazy getters load by.
        MyBase.DoLoadDetails(vSender)

        Dim vNuovoDettaglio As CPerDetail
        Dim vCollection As CPerCollDetails
        Dim vListaJoins As CPerListaJoins

        vCollection = CType(vSender, CPerCollDetails)

        ' A fresh join list and join are built for each collection instead of sharing one.
        vListaJoins = New CPerListaJoins
        Dim vJoin As New CPerJoin("Id_Fattura_Telematica", Me.getCampo("Id"))
        vListaJoins.Add(vJoin)
        'Pagamenti
        vNuovoDettaglio = vCollection.AggiungiDettagli(0, 0, GetType(CFattureTelematiche_Pagamento), vListaJoins, "Pagamenti", False)
        ' With AutoCaricamento False nothing is loaded here, and each collection loads when its
        ' getter first asks for it by name.
        vNuovoDettaglio.AutoCaricamento = False
        'Allegati
        vListaJoins = New CPerListaJoins
        vJoin = New CPerJoin("Id_Fattura_Telematica", Me.getCampo("Id"))
        vListaJoins.Add(vJoin)
        vNuovoDettaglio = vCollection.AggiungiDettagli(0, 0, GetType(CFattureTelematiche_Allegato), vListaJoins, "Allegati", False)
        vNuovoDettaglio.AutoCaricamento = False
        'Dettagli
        vListaJoins = New CPerListaJoins
        vJoin = New CPerJoin("Id_Fattura_Telematica", Me.getCampo("Id"))
        vListaJoins.Add(vJoin)
        vNuovoDettaglio = vCollection.AggiungiDettagli(0, 0, GetType(CFattureTelematiche_Dettaglio), vListaJoins, "Dettagli", False)
        vNuovoDettaglio.AutoCaricamento = False
    End Sub
    ''' <summary>
    ''' Loaded once and cached in mDettagli, so later reads return the same collection and changes
    ''' made through it stay in memory.
    ''' </summary>
    Public ReadOnly Property Dettagli() As CPerDetails
        Get
            ' The name must match the one registered in DoLoadDetails.
            If mDettagli Is Nothing Then Me.ElencoDettagli.CaricaDalNome(mDettagli, "Dettagli", True)
            Return mDettagli
        End Get
    End Property
    ''' <summary>
    ''' Same lazy pattern as Dettagli, keyed by the name Pagamenti.
    ''' </summary>
    Public ReadOnly Property Pagamenti() As CPerDetails
        Get
            If mPagamenti Is Nothing Then Me.ElencoDettagli.CaricaDalNome(mPagamenti, "Pagamenti", True)
            Return mPagamenti
        End Get
    End Property
    Public ReadOnly Property Allegati() As CPerDetails
        Get
            If mAllegati Is Nothing Then Me.ElencoDettagli.CaricaDalNome(mAllegati, "Allegati", True)
            Return mAllegati
        End Get
    End Property

    ''' <summary>
    ''' Exposes mLog. The setter replaces the list object itself, so other holders of the old list
    ''' no longer see new messages.
    ''' </summary>
    Public Property LOG As List(Of CMessaggio)
        Get
            Return mLog
        End Get
        Set(value As List(Of CMessaggio))
            mLog = value
        End Set
    End Property

    '0629
    Public Property ForzaConfermaPagamento As Boolean
        Get
            ' Reads AsBoolean directly, unlike Superbonus, which goes through the control value.
            Return getCampo("Forza_Conferma_Pagamento").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Forza_Conferma_Pagamento").AsBoolean = value
        End Set
    End Property

    '3496
    Public Property Gruppo As String
        Get
            Return getCampo("Gruppo").AsString
        End Get
        Set(value As String)
            getCampo("Gruppo").AsString = value
        End Set
    End Property

    '1241
    Public Property Seleziona As Boolean
        Get
            Return getCampo("Seleziona").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Seleziona").AsBoolean = value
        End Set
    End Property

    Public Sub DoAggiornaListaEsercizi(pCondominio As CCondominio)
        ' Works on the choice list of the exercise field, which holds the FiltroCondominio filter
        ' registered in the constructor. When the field has no list, nothing happens.
        Dim vCampo = CType(getCampo("Id_Esercizio"), CPerLinkField)
        Dim vListaEsercizi As CPerCollection = vCampo.ScegliDaCollection
        If Assigned(vListaEsercizi) Then
            ' The exercise list reloads and the control refreshes only when the condominium filter
            ' actually changes.
            If Not vListaEsercizi.ListaCondizioni.TrovaPerNome("FiltroCondominio").Valore = pCondominio.Id Then
                vListaEsercizi.ListaCondizioni.TrovaPerNome("FiltroCondominio").Valore = pCondominio.Id
                ' The list is reloaded before the refresh so the control shows the exercises of
                ' the new condominium.
                vListaEsercizi.Ricarica(Me, True)
                MainController.RefreshControls(vCampo, Me, True, True)
            End If
        End If
    End Sub

    Private Sub CambiaImportoNetto(pImporto As Decimal)
        Dim vCampoDocNum As CField
        'Ripartisce l'importo netto tra Condominiale e personale sulla base del dovuto
        Dim vDovutoTotale As Decimal = Me.LinkDistribuzioneSpesa_Condominiale.GetImportoDaDettagli() + Me.LinkDistribuzioneSpesa_Personale.GetImportoDaDettagli
        Dim vDovuto As Decimal
        ' With split lines present, each split gets netto times its share of the line total,
        ' rounded through FormattaValuta. Example: condominial 600 and personal 400 with netto 800
        ' give 480 and 320. Rounding each share separately can leave their sum a cent away from
        ' netto.
        If vDovutoTotale <> 0 Then
            vDovuto = Me.LinkDistribuzioneSpesa_Condominiale.GetImportoDaDettagli()
            Me.LinkDistribuzioneSpesa_Condominiale.Importo = FormattaValuta(pImporto * (vDovuto / vDovutoTotale), False, , " ")
            ' ApplicaProporzione then spreads the new split amount over the lines returned by
            ' GetDettagliIgnoraRA_Falso.
            Me.LinkDistribuzioneSpesa_Condominiale.ApplicaProporzione(Nothing, Me.LinkDistribuzioneSpesa_Condominiale.GetDettagliIgnoraRA_Falso())
            ' The recalculated split is marked as not modified, so a change of netto alone does
            ' not flag it as edited.
            Me.LinkDistribuzioneSpesa_Condominiale.ForzaStato(PerState.psNoModificato)
            vDovuto = Me.LinkDistribuzioneSpesa_Personale.GetImportoDaDettagli()
            Me.LinkDistribuzioneSpesa_Personale.Importo = FormattaValuta(pImporto * (vDovuto / vDovutoTotale), False, , " ")
            Me.LinkDistribuzioneSpesa_Personale.ApplicaProporzione(Nothing, Me.LinkDistribuzioneSpesa_Personale.GetDettagliIgnoraRA_Falso())
            Me.LinkDistribuzioneSpesa_Personale.ForzaStato(PerState.psNoModificato)
        ElseIf AssignedAndSet(Me.LinkDistribuzioneSpesa_Condominiale.LinkRegolaScelta) Then
            Me.LinkDistribuzioneSpesa_Condominiale.Importo = pImporto
            Me.LinkDistribuzioneSpesa_Condominiale.ApplicaRegola(Nothing)
            Me.LinkDistribuzioneSpesa_Condominiale.ForzaStato(PerState.psNoModificato)
        End If

        ' When a split reference is on screen in a DataGridViewLinkCell, its text is rewritten
        ' from the recalculated field so the grid matches the new amounts.
        vCampoDocNum = Me.getCampo("Calc_RiferimentoDistribuzioneSpesaCondominiale")
        If vCampoDocNum.Editor IsNot Nothing AndAlso TypeOf vCampoDocNum.Editor Is DataGridViewLinkCell Then
            CType(vCampoDocNum.Editor, DataGridViewLinkCell).Value = vCampoDocNum.getAsString
        End If
        vCampoDocNum = Me.getCampo("Calc_RiferimentoDistribuzioneSpesaPersonale")
        If vCampoDocNum.Editor IsNot Nothing AndAlso TypeOf vCampoDocNum.Editor Is DataGridViewLinkCell Then
            CType(vCampoDocNum.Editor, DataGridViewLinkCell).Value = vCampoDocNum.getAsString
        End If

        ' Only a single payment with amount zero takes the netto. A payment that already has an
        ' amount is never overwritten, and with two or more payments nothing changes.
        If pImporto <> 0 AndAlso Me.Pagamenti.Count = 1 Then '3064
            Dim vPagamento = CType(Me.Pagamenti(0), CFattureTelematiche_Pagamento)
            If vPagamento.Importo = 0 Then
                vPagamento.Importo = pImporto

                vCampoDocNum = Me.getCampo("Calc_RiferimentoPagamenti")
                If vCampoDocNum.Editor IsNot Nothing AndAlso TypeOf vCampoDocNum.Editor Is DataGridViewLinkCell Then
                    CType(vCampoDocNum.Editor, DataGridViewLinkCell).Value = vCampoDocNum.getAsString
                End If
            End If
        End If
    End Sub

    Public Sub DoImportoNettoChange(ByRef Sender As Object) '1241
        ' Grid handler wired to Importo_Netto in the constructor. A sender that is not a text cell
        ' only triggers a debug stop, and a Nothing sender is ignored.
        Dim vCella As DataGridViewTextBoxCell
        If Sender IsNot Nothing Then
            If TypeOf Sender Is DataGridViewTextBoxCell Then
                vCella = CType(Sender, DataGridViewTextBoxCell)
                If IsNumeric(vCella.Value) Then
                    ' This calls CambiaImportoNetto directly, not the ImportoNetto setter, so the
                    ' Importo_Netto field itself is not written here. Non-numeric cell text is
                    ' ignored.
                    CambiaImportoNetto(CType(vCella.Value, Decimal))
                End If
            Else
                If MainController.IsDebugging Then Stop
            End If
        End If
    End Sub

    '1135
    'pForzaCambio = forza cambio esercizio e aggiorna lista conti
    Private Sub CambiaEsercizio(ByRef pEsercizioDaAssegnare As CEsercizio, Optional pMostraLog As Boolean = True, Optional pForzaCambio As Boolean = False) '1294
        ' The old Id is read from the raw field, so an unset exercise compares as 0. Assigning
        ' Nothing over an unset exercise therefore does nothing unless forced.
        Dim vIdEsercizioPrec = Me.getCampo("id_esercizio").AsInteger
        Dim vIdEsercizioNew = 0
        If AssignedAndSet(pEsercizioDaAssegnare) Then vIdEsercizioNew = pEsercizioDaAssegnare.Id

        ' Runs only when the exercise Id changes, unless forced. The LinkEsercizio setter passes
        ' pMostraLog False, so no summary form appears from there.
        If pForzaCambio OrElse (vIdEsercizioPrec <> vIdEsercizioNew) Then
            ' The link is written before the dependent splits, payments and attachment rights are
            ' moved.
            CType(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = pEsercizioDaAssegnare
            Dim vMsg As New List(Of CMessaggio)
            ' Both splits collect their messages into one list, which is shown afterwards as a
            ' single summary.
            Me.LinkDistribuzioneSpesa_Condominiale.CambiaEsercizio(pEsercizioDaAssegnare, vMsg)
            Me.LinkDistribuzioneSpesa_Personale.CambiaEsercizio(pEsercizioDaAssegnare, vMsg)
            For Each vPagamentoC In Me.Pagamenti
                Dim vPagamento = CType(vPagamentoC, CFattureTelematiche_Pagamento)
                If AssignedAndSet(pEsercizioDaAssegnare) Then
                    If AssignedAndSet(vPagamento.LinkContoEsercizio) Then  '4628
                        For Each vContoEsercizio As CPonteEsercizioConto In pEsercizioDaAssegnare.ContiEsercizio
                            ' An existing payment account is replaced by the equivalent account of
                            ' the new exercise. If none is equivalent, the old account stays.
                            If Not CC_VerificaUguaglianza(vContoEsercizio, vPagamento.LinkContoEsercizio) Then Continue For
                            vPagamento.LinkContoEsercizio = vContoEsercizio
                            Exit For
                        Next
                    Else
                        ' Payments without an account get the default account of the new exercise.
                        ' With no exercise, accounts are cleared below.
                        vPagamento.LinkContoEsercizio = TrovaContoEsercizioPerPagamento(Nothing, pEsercizioDaAssegnare)
                    End If
                Else
                    vPagamento.LinkContoEsercizio = Nothing
                End If
            Next
            Dim vListaPermessi As CPerCollection = Nothing '1709
            ' Only attachments with the Gecoonline flag have their rights checked, and the others
            ' are left as they are.
            For Each vAllegatoC In Me.Allegati
                Dim vAllegato = CType(vAllegatoC, CFattureTelematiche_Allegato)
                If Not vAllegato.Gecoonline Then Continue For
                Dim vCorretto = False
                If vAllegato.DirittiGecoonline.Count > 0 Then
                    ' Only rights of type Esercizi are examined. A right whose object Id equals
                    ' the new exercise Id marks the attachment as already correct.
                    vListaPermessi = DIRITTI_GetOggettiPerTipo(vAllegato.DirittiGecoonline, eTipoDiritto.Esercizi)
                    If vListaPermessi.Count > 0 Then
                        For Each vDirittoC In vListaPermessi
                            Dim vDiritto = CType(vDirittoC, CDiritto)
                            If vDiritto.IdOggetto = vIdEsercizioNew Then
                                vCorretto = True '1709
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' When no exercise right matches the new exercise, the old exercise rights are
                ' removed and rights for the new exercise are created.
                If Not vCorretto Then
                    '1709
                    If vListaPermessi IsNot Nothing Then
                        For Each vDirittoC In vListaPermessi
                            Dim vDiritto = CType(vDirittoC, CDiritto)
                            vAllegato.DirittiGecoonline.Remove(vDiritto)
                        Next
                    End If
                    ' With no new exercise, the old exercise rights are removed and none are
                    ' added.
                    If AssignedAndSet(pEsercizioDaAssegnare) Then DIRITTI_InizializzaPerGecoonline(vAllegato, vAllegato.DirittiGecoonline, pEsercizioDaAssegnare)
                End If
            Next
            ' The summary form appears only when the caller asks for it and the splits reported at
            ' least one message.
            If pMostraLog AndAlso vMsg.Count > 0 Then
                Dim vFrm As New frmMessaggio
                vFrm.Carica(eTipoFrmMessaggio.Riepilogo, vMsg, "CAMBIO ESERCIZIO - RIPARTIZIONE SPESA", , "Risultato modifica esercizio", "Dettagli", , "")
            End If
        End If
    End Sub

    '3282
    Public Sub CalcolaOrdinamento(ByRef Sender As Object)
        ' Sort key made of the condominium position formatted with 000000, the condominium name,
        ' the supplier name, the document date and the number, joined by dashes, so rows group by
        ' condominium and then by supplier.
        Sender = Format(Me.LinkCondominio.getCampo("Posizione").AsString, "000000")
        Sender = Txt_ConcatenaStringa(Sender, Me.LinkCondominio.Nome, "-")
        Sender = Txt_ConcatenaStringa(Sender, Me.LinkFornitore.RagioneSociale, "-")
        ' The year-month-day date format keeps documents of one supplier in date order.
        Sender = Txt_ConcatenaStringa(Sender, FormattaData(Me.DataDocumento, eTipoFormatoData.eTFD_AnnoMeseGiorno), "-")
        Sender = Txt_ConcatenaStringa(Sender, Me.NumeroDocumento, "-")
    End Sub

    ''' <summary>
    ''' Tag format is supplier registry Id, number and compact date joined by underscores.
    ''' </summary>
    Public Function GetTagFatturaPerAllegato() As String
        '2529
        Return CStr(Me.LinkFornitore.LinkAnagrafica.Id) + "_" + Me.NumeroDocumento + "_" + FormattaData(Me.DataDocumento, eTipoFormatoData.eFTD_CortaNoSimboli)
    End Function

    '1266
    Public Sub CalcolaRiferimentoPagamenti(ByRef Sender As Object)
        ' Without an exercise the cell is empty. With one payment, that payment's own reference
        ' text is used. With several, the cell shows a total and a count.
        If AssignedAndSet(Me.LinkEsercizio) Then
            If Me.Pagamenti.Count = 0 Then
                Sender = "Nessun pagamento"
            ElseIf Me.Pagamenti.Count = 1 Then
                ' A single payment writes its own reference text into Sender through its
                ' CalcolaRiferimento.
                CType(Me.Pagamenti.Item(0), CFattureTelematiche_Pagamento).CalcolaRiferimento(Sender)
            Else
                '4671
                Dim vSegnoAvanti As String
                Dim vValidato = 0
                Dim vDaValidare = 0
                ' Counts use only valid payments while the shown count includes all of them. With
                ' several payments but none valid, the prefix is *.
                For Each vPagamento As CFattureTelematiche_Pagamento In Me.Pagamenti.Validi
                    If vPagamento.Confermato Then
                        vValidato += 1
                    Else
                        vDaValidare += 1
                    End If
                Next
                ' Example: three payments, two valid and both confirmed, one not valid, give no
                ' prefix. The text is the sum of the two valid payments followed by "(3
                ' pagamenti)".
                Sender = FormattaValuta(Me.GetImportoPagamenti, , , " ") + " (" + CStr(Me.Pagamenti.Count) + " pagamenti)"
                ' ? means nothing is confirmed, * means a mix, and no prefix means all are
                ' confirmed.
                If vValidato = 0 AndAlso vDaValidare > 0 Then
                    vSegnoAvanti = "?"
                ElseIf vValidato > 0 AndAlso vDaValidare = 0 Then
                    vSegnoAvanti = ""
                Else
                    vSegnoAvanti = "*"
                End If
                If vSegnoAvanti <> "" Then
                    Sender = vSegnoAvanti + " " & Sender
                End If
            End If
        Else
            Sender = ""
        End If
    End Sub

    Public Sub CalcolaRiferimentoAllegati(ByRef Sender As Object)
        ' Shows "Nessun allegato", the description of the single attachment, or the count followed
        ' by "allegati" from two attachments up.
        If Me.Allegati.Count = 0 Then
            Sender = "Nessun allegato"
        ElseIf Me.Allegati.Count = 1 Then
            Dim vAllegato = CType(Me.Allegati(0), CFattureTelematiche_Allegato)
            Sender = vAllegato.Descrizione
        Else
            Sender = CStr(Me.Allegati.Count) + " " + "allegati"
        End If
    End Sub

    Public Sub CalcolaRiferimentoDistribuzioneSpesaPersonale(ByRef Sender As Object)
        If AssignedAndSet(Me.LinkEsercizio) Then
            ' The flag is False, so a personal split counts as present even with unlinked lines.
            ' The cell then shows its amount followed by its long description.
            If Not EsisteDistribuzioneSpesa(Me.LinkDistribuzioneSpesa_Personale, False) Then
                Sender = "..."
            Else
                Sender = Me.LinkDistribuzioneSpesa_Personale.CreaDescrizioneLunga()
                Sender = FormattaValuta(Me.LinkDistribuzioneSpesa_Personale.GetImportoDaDettagli(), True, , " ") + " - " & Sender '1241
            End If
        Else
            Sender = ""
        End If
    End Sub

    '3496
    Public Sub CalcolaRiferimentoDistribuzioneSpesaCondominiale(ByRef Sender As Object)
        If AssignedAndSet(Me.LinkEsercizio) Then
            If Not EsisteDistribuzioneSpesa(Me.LinkDistribuzioneSpesa_Condominiale, False) Then
                Sender = "..."
            Else
                ' The rule name is shown only when the rule produced more than one line.
                If AssignedAndSet(Me.LinkDistribuzioneSpesa_Condominiale.LinkRegolaScelta) AndAlso Me.LinkDistribuzioneSpesa_Condominiale.Dettagli.Count > 1 Then
                    Sender = Me.LinkDistribuzioneSpesa_Condominiale.LinkRegolaScelta.Nome
                Else
                    Sender = Me.LinkDistribuzioneSpesa_Condominiale.CreaDescrizioneLunga()
                End If
                Sender = FormattaValuta(Me.LinkDistribuzioneSpesa_Condominiale.GetImportoDaDettagli(), True, , " ") + " - " & Sender '1241
            End If
        Else
            Sender = ""
        End If
    End Sub

    '3496
    Public Overridable Function DatoElaborabileAncheSeGiàRegistrato() As Boolean
        ' Already-booked documents stay processable unless the manager's settings hide booked
        ' ones. Derived classes can override this.
        Return Not Me.LinkGestore.LinkImpostazioniGlobali.NascondiContabilizzate
    End Function

    '4562
    Public Function DatoElaborabile() As Boolean
        ' F24 documents are processable even when already booked, but not when the invoice or the
        ' withholding expense was not found. Unknown states are processable.
        Select Case Me.Stato
            Case eFattureTelematiche_Stato.CondominioNonTrovato, eFattureTelematiche_Stato.CondominioDuplicato
                Return False
            Case eFattureTelematiche_Stato.SpesaRitenutaAccontoNonTrovata
                Return Me.Partner <> eFattureTelematiche_Partner.CAF_Pagamenti_F24 '4781
            Case eFattureTelematiche_Stato.FatturaGiàRegistrata
                ' Example: FatturaGiàRegistrata for a partner other than CAF_Pagamenti_F24, with
                ' NascondiContabilizzate on, returns False.
                If Me.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then Return True '4808
                Return DatoElaborabileAncheSeGiàRegistrato() '3496
            Case eFattureTelematiche_Stato.FatturaNonTrovata
                Return Me.Partner <> eFattureTelematiche_Partner.CAF_Pagamenti_F24 '3496
            ' A payment already present, an already paid expense, wrong amounts, an unreported
            ' expense and an undefined state all block processing.
            Case eFattureTelematiche_Stato.PagamentoGiàPresente, eFattureTelematiche_Stato.SpesaGiàPagata
                Return False
            Case eFattureTelematiche_Stato.ImportiNonCorretti
                Return False
            Case eFattureTelematiche_Stato.RegolaNonTrovata
                Return True
            Case eFattureTelematiche_Stato.NessunErrore
                Return True
            Case eFattureTelematiche_Stato.SpesaNonRendicontata
                Return False
            Case eFattureTelematiche_Stato.FatturaIgnorata
                ' Ignored documents follow the same hide-booked setting but read it directly, so
                ' an override of DatoElaborabileAncheSeGiàRegistrato does not change this case.
                Return Not Me.LinkGestore.LinkImpostazioniGlobali.NascondiContabilizzate
            Case eFattureTelematiche_Stato.NonDefinito
                Return False
            Case eFattureTelematiche_Stato.TrovataSpesaSimile
                Return True
            Case eFattureTelematiche_Stato.FatturaForseGiàRegistrata
                Return True
            Case Else
                If MainController.IsDebugging Then Stop
                Return True
        End Select
    End Function

    '3448
    Public Sub CalcolaRiferimentoFattura(ByRef Sender As Object)
        ' Without a document type the reference is empty, which CreaDescrizioneLunga uses as its
        ' cue to fall back on the description.
        If Not AssignedAndSet(Me.LinkTipoDocumento) Then
            Sender = ""
        Else
            Sender = Me.LinkTipoDocumento.DescrizioneBreve + ". " + Me.NumeroDocumento + " - " + FormattaData(Me.DataDocumento, eTipoFormatoData.eFTD_ItalianoCorto)
        End If
    End Sub

    Public Sub CalcolaImportoNetto(ByRef Sender As Object)
        ' Formats netto with FormattaValuta's second argument False, the same form that other
        ' methods in this class convert back to Decimal or Double.
        Sender = FormattaValuta(Me.ImportoNetto, False, , " ")
    End Sub

    '4643
    Public Function GetDataRicezione() As DateTime
        Dim vDataR As DateTime
        ' The reception date is the flow's date and falls back to the document date.
        If Me.LinkFatturaWeb.LinkFlusso.Data <> Nothing Then
            vDataR = Me.LinkFatturaWeb.LinkFlusso.Data
        Else
            vDataR = Me.DataDocumento
        End If
        Return vDataR
    End Function

    '4643
    Public Sub CalcolaOrdinamentoRicevutaIl(ByRef Sender As Object)
        ' The sort key starts with the reception date in compact year-month-day form, so rows
        ' order by when the flow arrived, then by condominium, supplier, document date and number.
        Sender = FormattaData(Me.GetDataRicezione(), eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli)
        ' The Ids are not zero-padded, so as text _12 sorts before _9.
        Sender &= "_" & Me.LinkCondominio.Id
        Sender &= "_" & Me.LinkFornitore.Id
        Sender &= "_" & FormattaData(Me.DataDocumento, eTipoFormatoData.eTFD_AnnoMeseGiorno)
        Sender &= "_" & Me.NumeroDocumento
    End Sub

    '4766
    Public Function IsDocumentoGiàPresente(pMostraMessaggio As Boolean, Optional ByRef pDocumentoTrovato As CFattura = Nothing) As Boolean
        Dim vMsg = ""
        ' The manager's GetFatturaInRendiconto does the search. This method only decides whether
        ' the hit counts as a duplicate and builds the message.
        pDocumentoTrovato = Me.LinkGestore.GetFatturaInRendiconto(Me, False)

        If AssignedAndSet(pDocumentoTrovato) Then
            ' A matching invoice counts as a duplicate only when it sits in a registration other
            ' than the one already linked, so re-booking the same registration passes.
            ' pDocumentoTrovato is always overwritten.
            If Not AssignedAndSet(Me.LinkRegistrazioneContabile) OrElse Me.LinkRegistrazioneContabile.Id <> pDocumentoTrovato.LinkRegistrazioneContabile.Id Then
                Me.CalcolaRiferimento(vMsg)
                Dim vMsgS = vMsg + vbCrLf + vbCrLf
                vMsgS += "Documento già presente in bilancio: registrazione n.rif " + CStr(pDocumentoTrovato.LinkRegistrazioneContabile.Numero) + " del " + FormattaData(pDocumentoTrovato.LinkRegistrazioneContabile.Data)
                vMsgS += " esercizio " + pDocumentoTrovato.LinkRegistrazioneContabile.LinkEsercizio.Nome + ")"
                ' The result is True whether or not the message is shown, so silent callers still
                ' get a refusal.
                If pMostraMessaggio Then MSMsgBox(vMsgS, , vbExclamation)
                Return True
            End If
        End If

        Return False
    End Function

    '3496 '0635 '3568 '4714
    Public Sub InserisciFatturaInRegistrazione(ByRef pRegistrazione As CRegistrazioneContabile)
        ' Nothing is written without a supplier, a number and a date, and in that case the
        ' registration keeps whatever invoice it already had.
        If AssignedAndSet(Me.LinkFornitore) AndAlso Me.NumeroDocumento <> "" AndAlso Me.DataDocumento <> Nothing Then
            Dim vDocumento = pRegistrazione.GetFatturaCollegata()
            If Not AssignedAndSet(vDocumento) Then
                vDocumento = CType(pRegistrazione.Fatture.AggiungiNuovo(), CFattura)
                ' A new invoice takes the supplier's registry. An invoice already linked keeps its
                ' own registry even if the supplier differs.
                vDocumento.LinkAnagrafica = Me.LinkFornitore.LinkAnagrafica
            End If
            ' Header fields are overwritten on every call, so booking again refreshes an existing
            ' invoice instead of adding another.
            vDocumento.LinkTipoFattura = Me.LinkTipoDocumento
            vDocumento.Numero = Me.NumeroDocumento
            vDocumento.Data = Me.DataDocumento
            ' Amounts pass through FormattaValuta before becoming Double, which rounds them, while
            ' percentages are converted directly with CDbl.
            vDocumento.IVA = CType(FormattaValuta(Me.ImportoIva, False, , " "), Double)
            vDocumento.PercentualeIVA = CDbl(Me.PercentualeIVA)
            vDocumento.RitenutaPrevidenziale = CType(FormattaValuta(Me.ImportoRitenutaPrevidenziale, False, , " "), Double)
            vDocumento.PercentualeRitenutaPrevidenziale = CDbl(Me.PercentualeRitenutaPrevidenziale)
            vDocumento.Imponibile = CType(FormattaValuta(Me.ImportoImponibile, False, , " "), Double)
            vDocumento.RitenutaAcconto = CType(FormattaValuta(Me.ImportoRitenutaAcconto, False, , " "), Double) '2778
            vDocumento.PercentualeRitenutaAcconto = CDbl(Me.PercentualeRitenutaAcconto) '2778
            vDocumento.ImportoNonImponibile = CType(FormattaValuta(Me.ImportoNonImponibile, False, , " "), Double) '2531
            vDocumento.Netto = CType(FormattaValuta(Me.ImportoNetto, False, , " "), Double) '2778 '2532
            vDocumento.Totale = CType(FormattaValuta(Me.ImportoTotale, False, , " "), Double) '2778
            '4794
            Dim vProtetta As Boolean = False
            For Each vDettagliC As CRegistrazioneContabile_Dettaglio In pRegistrazione.Dettagli
                ' The not-subject-to-withholding amount is written only when at least one line is
                ' ignored for withholding. The minimum regime below resets it to zero.
                If vDettagliC.IgnoraInRA Then
                    vProtetta = True
                    Exit For
                End If
            Next
            '4794
            vDocumento.NonSoggettoRA_MaSoggettoIVA = If(vProtetta, Me.ImportoNonSoggettoRA_MaSoggettoIVA, 0) '4727 '4937
            '2628
            If Not AssignedAndSet(vDocumento.LinkTipoCausale) Then
                ' The invoice's causale type is filled from its registry's LinkCausaleFattura only
                ' while empty, so one already chosen is kept.
                vDocumento.LinkTipoCausale = vDocumento.LinkAnagrafica.LinkCausaleFattura
            End If
            '0635
            vDocumento.IdWeb = LinkFatturaWeb.IdFattura
            ' Gestore stores the partner enum value of this document on the invoice.
            vDocumento.Gestore = Me.Partner
            '0614 '3329
            If Me.Partner = eFattureTelematiche_Partner.Fatturazione_Elettronica Then '3329
                ' Electronic invoices carry their own fiscal regime. Other partners take the
                ' regime from the supplier's registry.
                vDocumento.LinkRegimeFiscale = Me.LinkRegimeFiscale
            Else
                vDocumento.LinkRegimeFiscale = Me.LinkFornitore.LinkAnagrafica.LinkRegimeFiscale
            End If
            '3329
            vDocumento.RegimeMinimi = vDocumento.LinkAnagrafica.IsRegimeMinimi(vDocumento.LinkRegimeFiscale)
            ' The registry decides the minimum regime from the regime just set. Under it, the
            ' amount not subject to withholding is zeroed regardless of what the line scan found.
            If vDocumento.RegimeMinimi Then
                vDocumento.NonSoggettoRA_MaSoggettoIVA = 0 '4937
            End If

            '4789
            If GetParametroProgramma("Contabilità", "AssegnaCCFornitoreInFattura", True, "", "").ValoreBooleano Then
                ' The supplier account step runs only while the AssegnaCCFornitoreInFattura
                ' program parameter reads as true.
                Dim vIBAN = Me.GetIBAN_Pagamento()
                Dim vCC As CPonteAnagraficaConto
                ' One IBAN shared by all payments selects the supplier account. Otherwise the
                ' default account is used, and an existing link is kept when neither is found.
                If vIBAN <> "" Then
                    vCC = vDocumento.LinkAnagrafica.GetContoCorrente_IBAN(vIBAN)
                Else
                    vCC = vDocumento.LinkAnagrafica.GetContoCorrentePredefinito()
                End If
                If AssignedAndSet(vCC) Then vDocumento.LinkContoCorrente = vCC
            End If
        End If
    End Sub

    Public Sub InserisciPagamentiInRegistrazione(ByRef pRegistrazione As CRegistrazioneContabile, ByRef pPagamenti As CPerCollection)
        ' Each document payment either creates a new registration payment or updates the one it is
        ' linked to. Nothing is removed here, because CreaSpesaConsuntiva invalidates stale
        ' payments beforehand.
        For Each vPagamentoC In pPagamenti
            Dim vPagamento = CType(vPagamentoC, CFattureTelematiche_Pagamento)
            Dim vPag As CRegistrazioneContabile_Pagamento
            If Not AssignedAndSet(vPagamento.LinkPagamentoEsistente) Then
                vPag = CType(pRegistrazione.Pagamenti.AggiungiNuovo(), CRegistrazioneContabile_Pagamento)
                ' The amount passed to the initializer is overwritten with the document payment's
                ' amount below.
                vPag.InizializzaDaRegistrazioneContabile(Nothing, vPagamento.LinkModalitàPagamento, Nothing, vPagamento.LinkContoEsercizio, Nothing, New Decimal(-999999))

                If AssignedAndSet(Me.LinkDisposizioneDaRendicontare) Then '194
                    ' With a disposition, the date comes from the disposition's operation and the
                    ' value date from the first document payment.
                    vPag.Data = Me.LinkDisposizioneDaRendicontare.GetDataOperazione()
                    ' GetPrimaDataPagamento returns the first payment in collection order, so
                    ' every new payment created in this loop gets the same value date.
                    vPag.Valuta = Me.GetPrimaDataPagamento
                Else
                    vPag.Data = vPagamento.Data
                    '2444
                    vPag.Valuta = vPagamento.Data
                End If
            Else
                vPag = vPagamento.LinkPagamentoEsistente
                ' Data is compared before it is overwritten on the next line. The value date is
                ' kept when the date is unchanged and follows the new date otherwise.
                vPag.DataValuta = CDate(IIf(vPagamento.Data = vPag.Data, vPag.DataValuta, vPagamento.Data))
                vPag.Data = vPagamento.Data
            End If

            ' The exercise comes from the payment's account, which VerificaDatiPagamenti requires
            ' to be set.
            vPag.LinkEsercizio = vPagamento.LinkContoEsercizio.LinkEsercizio
            ' Amount, due date, confirmation and cheque flag are written for both new and linked
            ' payments, and the due date is set equal to the payment date.
            vPag.Importo = vPagamento.Importo
            vPag.DataScadenza = vPag.Data
            vPag.Confermato = vPagamento.Confermato '4575
            vPag.Assegno = vPagamento.Assegno '4687
        Next
    End Sub

    Public Sub InserisciAllegatiInRegistrazione(ByRef pRegistrazione As CRegistrazioneContabile, ByRef pAllegati As CPerCollection, ByRef pLog As List(Of CMessaggio), pGruppoLog As String)
        ' For each attachment, registration attachments with the same description ignoring case,
        ' the same date and the same type are invalidated first. Booking again therefore replaces
        ' a matching attachment instead of duplicating it. The scan runs from the last index down.
        For Each vAllegatoC In pAllegati
            Dim vAllegato = CType(vAllegatoC, CFattureTelematiche_Allegato)
            '4055
            For vXAllegato = pRegistrazione.Allegati.Count - 1 To 0 Step -1
                Dim vAllegatoE = CType(pRegistrazione.Allegati(vXAllegato), CAllegato)
                If vAllegato.Descrizione.ToLower = vAllegatoE.Descrizione.ToLower AndAlso _
                                                                vAllegato.Data = vAllegatoE.Data AndAlso _
                                                                CPERELEMENT_RappresentaStessoElemento(vAllegatoE.LinkTipo, vAllegato.LinkTipo) Then
                    pRegistrazione.Allegati.Invalida(vXAllegato)
                End If
            Next
            ' The same attachment instance is re-parented to the registration.
            vAllegato.LinkOggetto = pRegistrazione
            pRegistrazione.Allegati.AggiungiNuovo(vAllegato)
        Next
    End Sub

    Public Function CreaSpesaConsuntiva() As Boolean 'Il documento è contabilizzato (in bilancio consuntivo)
        ' Only documents without errors are booked. An existing registration is reused and updated
        ' instead of a new one being created.
        If Me.Stato = eFattureTelematiche_Stato.NessunErrore Then
            Dim vRegistrazione As CRegistrazioneContabile
            If Not AssignedAndSet(Me.LinkRegistrazioneContabile) Then '3496
                vRegistrazione = New CRegistrazioneContabile
                Me.LinkRegistrazioneContabile = vRegistrazione
                vRegistrazione.LinkEsercizio = Me.LinkEsercizio
                ' The type is the first TipiRegistrazione catalogue entry whose Valore equals the
                ' eTRC_Consuntivo code.
                vRegistrazione.LinkTipo = CType(MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Consuntivo)(0), CCatalogo)
                If AssignedAndSet(Me.LinkDisposizioneDaRendicontare) Then '194
                    ' With a disposition, the registration takes the document date directly, and
                    ' the date settings below are bypassed.
                    vRegistrazione.Data = Me.DataDocumento
                Else
                    Dim vDataR As DateTime = Nothing
                    ' Registration date priority: the oldest payment date when that setting is on,
                    ' then today when that setting is on, then the document date.
                    If Me.LinkGestore.LinkImpostazioniGlobali.DataRegistrazioneComeDataPagamento AndAlso Me.Pagamenti.Count > 0 Then
                        vDataR = Me.GetDataPagamentoPiùVecchia() '18041
                    End If
                    ' Example: with both settings on and all payments undated, the oldest payment
                    ' date is Nothing, so today is used.
                    If vDataR = Nothing AndAlso Me.LinkGestore.LinkImpostazioniGlobali.DataRegistrazioneOdierna Then vDataR = Today.Date
                    If vDataR = Nothing Then vDataR = Me.DataDocumento
                    vRegistrazione.Data = vDataR
                End If
            Else
                vRegistrazione = Me.LinkRegistrazioneContabile
            End If

            ' The description is overwritten on both new and reused registrations.
            vRegistrazione.Descrizione = Me.Descrizione
            '4914
            If AssignedAndSet(LinkTipoCertificazioneStraordinaria) Then
                vRegistrazione.CertificazioneStraordinaria = True
                vRegistrazione.LinkTipoCertificazioneStraordinaria = Me.LinkTipoCertificazioneStraordinaria
                vRegistrazione.AnnoCLPC = Me.AnnoCLPC
                vRegistrazione.LinkTipoIntervento18 = Me.LinkTipoIntervento18 '5237
                vRegistrazione.Superbonus = Me.Superbonus
                vRegistrazione.LinkRegistrazioneCLPCTrainante = Me.LinkRegistrazioneCLPCTrainante '5298
            Else
                ' Without a certification type the related registration fields are cleared, so
                ' removing the type from the document also removes it from the registration on the
                ' next booking.
                vRegistrazione.CertificazioneStraordinaria = False
                vRegistrazione.LinkTipoCertificazioneStraordinaria = Nothing
                vRegistrazione.AnnoCLPC = 0
                vRegistrazione.LinkTipoIntervento18 = Nothing '5237
                vRegistrazione.Superbonus = False
                vRegistrazione.LinkRegistrazioneCLPCTrainante = Nothing '5298
            End If

            If Me.SysUtils <> "" Then '4257
                ' When the document has SysUtils text, it is merged into the registration's own
                ' value through TestoValore_SetStringa.
                vRegistrazione.SysUtils = TestoValore_SetStringa(vRegistrazione.SysUtils, Me.SysUtils)
            End If
            ' The registration lines are rebuilt on every call: all are invalidated, then the
            ' lines of both splits are added.
            vRegistrazione.Dettagli.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod))
            vRegistrazione.Dettagli.AggiungiSottoCollezione(Me.LinkDistribuzioneSpesa_Condominiale.Dettagli, )
            vRegistrazione.Dettagli.AggiungiSottoCollezione(Me.LinkDistribuzioneSpesa_Personale.Dettagli, )
            ' The invoice is written after the lines are rebuilt because the IgnoraInRA scan
            ' inside InserisciFatturaInRegistrazione reads the registration's new lines, not the
            ' old ones.
            InserisciFatturaInRegistrazione(vRegistrazione)
            'Invalida pagamenti non presenti
            For vXPagamento = vRegistrazione.Pagamenti.Count - 1 To 0 Step -1 '2929
                ' Registration payments that no document payment links to through
                ' LinkPagamentoEsistente, matched by Id, are invalidated. This has to come before
                ' InserisciPagamentiInRegistrazione, whose newly added payments have no such link
                ' and would otherwise be invalidated too.
                Dim vPagamento As CRegistrazioneContabile_Pagamento = CType(vRegistrazione.Pagamenti(vXPagamento), CRegistrazioneContabile_Pagamento)
                Dim vTrovato As Boolean = False
                For Each vPagC In Me.Pagamenti
                    Dim vPag = CType(vPagC, CFattureTelematiche_Pagamento)
                    If AssignedAndSet(vPag.LinkPagamentoEsistente) AndAlso vPag.LinkPagamentoEsistente.Id = vPagamento.Id Then
                        vTrovato = True
                        Exit For
                    End If
                Next
                If Not vTrovato Then vRegistrazione.Pagamenti.Invalida(vXPagamento)
            Next
            Me.InserisciPagamentiInRegistrazione(vRegistrazione, Me.Pagamenti)
            ' Attachments are moved last and receive the manager's log with an empty group name.
            Me.InserisciAllegatiInRegistrazione(vRegistrazione, Me.Allegati, Me.LinkGestore.LOG, "")
            Return True
        Else
            '3496
            Me.LinkRegistrazioneContabile.Ignora = True
            ' Any state other than NessunErrore marks the linked registration as ignored, and the
            ' method reports False.
            Return False
        End If
    End Function

    Public Property LinkOggettoSpecifico As CPerElement '4943
        Get
            ' Plain in-memory reference held in mOggettoSpecifico. It is not one of the fields
            ' declared in the constructor.
            Return mOggettoSpecifico
        End Get
        Set(value As CPerElement)
            mOggettoSpecifico = value
        End Set
    End Property

    Public Property LinkGestore As CGestoreFattureTelematiche
        Get
            Return CType(getCampo("Id_Gestore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGestoreFattureTelematiche)
            CType(getCampo("Id_Gestore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFornitore As CFattureTelematiche_Fornitore
        Get
            Return CType(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFattureTelematiche_Fornitore)
            CType(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ' 0630
    Public Property LinkFatturaWeb As CEFATT_FatturaWeb
        Get
            Return CType(getCampo("Fattura_Web"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEFATT_FatturaWeb)
            CType(getCampo("Fattura_Web"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return CType(getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            CType(getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
            ' An empty exercise is filled from the registration, which also triggers
            ' CambiaEsercizio through the LinkEsercizio setter.
            If Not AssignedAndSet(Me.LinkEsercizio) AndAlso value IsNot Nothing Then Me.LinkEsercizio = Me.LinkRegistrazioneContabile.LinkEsercizio
            '0635
            For Each vPagamentoC In Me.Pagamenti
                Dim vPagamento = CType(vPagamentoC, CFattureTelematiche_Pagamento)
                If AssignedAndSet(vPagamento.LinkPagamentoEsistente) Then
                    ' Payment links to existing registration payments are kept only while they
                    ' belong to the registration being set. Setting Nothing clears them all.
                    If Not AssignedAndSet(value) OrElse value.Id <> vPagamento.LinkPagamentoEsistente.LinkRegistrazioneContabile.Id Then
                        vPagamento.LinkPagamentoEsistente = Nothing
                    End If
                End If
            Next
        End Set
    End Property
    '4914
    Public Property LinkTipoCertificazioneStraordinaria As CCatalogo
        Get
            Return CType(getCampo("Id_Tipo_Certificazione_Straordinaria"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Tipo_Certificazione_Straordinaria"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return CType(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            ' The assignment goes through CambiaEsercizio, so it also moves splits, payment
            ' accounts and attachment rights, and does nothing when the Id is unchanged.
            Me.CambiaEsercizio(value, False)
        End Set
    End Property

    '3496
    Public Property LinkDistribuzioneSpesa_Condominiale As CDistribuzioneSpesa
        Get
            ' On first access the split is given its element type and this document as parent:
            ' CSottocapitolo for the condominial split and CQuotaPersona for the personal one.
            Dim vDistribuzioneSpesa = CType(CType(getCampo("Id_Distribuzione_Spesa_Condominiale"), CPerLinkField).LinkedElement, CDistribuzioneSpesa)
            If vDistribuzioneSpesa.ClasseOggetti Is Nothing Then
                vDistribuzioneSpesa.ClasseOggetti = GetType(CSottocapitolo)
                vDistribuzioneSpesa.AssegnaPadre(Me) '3448
            End If
            Return vDistribuzioneSpesa '3448
        End Get
        Set(value As CDistribuzioneSpesa)
            CType(getCampo("Id_Distribuzione_Spesa_Condominiale"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    '3496
    Public Property LinkDistribuzioneSpesa_Personale As CDistribuzioneSpesa
        Get
            Dim vDistribuzioneSpesa = CType(CType(getCampo("Id_Distribuzione_Spesa_Personale"), CPerLinkField).LinkedElement, CDistribuzioneSpesa)
            If vDistribuzioneSpesa.ClasseOggetti Is Nothing Then
                vDistribuzioneSpesa.ClasseOggetti = GetType(CQuotaPersona)
                vDistribuzioneSpesa.AssegnaPadre(Me) '3448
            End If
            Return vDistribuzioneSpesa '3448
        End Get
        Set(value As CDistribuzioneSpesa)
            CType(getCampo("Id_Distribuzione_Spesa_Personale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoDocumento As CCatalogo
        Get
            Return CType(getCampo("Id_Tipo_Documento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Tipo_Documento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    '2716
    Public Property LinkDisposizioneDaRendicontare As CFlussoTelematicoRendicontazione_Disposizione
        Get
            Return CType(getCampo("Id_Disposizione_Da_Rendicontare"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFlussoTelematicoRendicontazione_Disposizione)
            CType(getCampo("Id_Disposizione_Da_Rendicontare"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    '3448
    Public Property DataDocumento As DateTime
        Get
            Return getCampo("Data_Documento").AsDateTime
        End Get
        Set(value As DateTime)
            getCampo("Data_Documento").AsDateTime = value
        End Set
    End Property

    '3448
    Public Property NumeroDocumento As String
        Get
            Return getCampo("Numero_Documento").AsString
        End Get
        Set(value As String)
            getCampo("Numero_Documento").AsString = value
        End Set
    End Property


    '0605 '2404
    Public Property FornituraDal As DateTime
        Get
            Return getCampo("Fornitura_Dal").AsDateTime
        End Get
        Set(value As DateTime)
            getCampo("Fornitura_Dal").AsDateTime = value
        End Set
    End Property

    Public Property FornituraAl As DateTime
        Get
            Return getCampo("Fornitura_Al").AsDateTime
        End Get
        Set(value As DateTime)
            getCampo("Fornitura_Al").AsDateTime = value
        End Set
    End Property

    '2463 '3496
    'Da utilizzarsi nella ricerca del condominio solo in caso di irreperibilità nei passaggi precedenti e solo dalla procedura del bilancio consuntivo.
    Public Property CodiceFiscaleCondominio As String
        Get
            ' Falls back to the condominium's fiscal code only when none was stored. The setter
            ' stores only the explicit value.
            Dim vCF = getCampo("CF_Condominio").AsString
            If vCF = "" AndAlso AssignedAndSet(Me.LinkCondominio) Then
                vCF = Me.LinkCondominio.CodiceFiscale
            End If
            Return vCF
        End Get
        Set(value As String)
            getCampo("CF_Condominio").AsString = value
        End Set
    End Property

    ' 3496
    Public Property NomeCondominio As String
        Get
            ' Falls back to the condominium's name only when none was stored.
            Dim vNomeCondominio = getCampo("Nome_Condominio").AsString
            If vNomeCondominio = "" AndAlso AssignedAndSet(Me.LinkCondominio) Then
                vNomeCondominio = Me.LinkCondominio.Nome
            End If
            Return vNomeCondominio
        End Get
        Set(value As String)
            getCampo("Nome_Condominio").AsString = value
        End Set
    End Property

    '4643
    Public Property CodiciFlussoDisponibili() As CPerCollection
        Get
            ' Created on demand and never persisted through a field.
            If mCodiciFlussoDisponibili Is Nothing Then mCodiciFlussoDisponibili = New CPerCollection(GetType(CFattureTelematiche_CodiceFlusso))
            Return mCodiciFlussoDisponibili
        End Get
        Set(value As CPerCollection)
            mCodiciFlussoDisponibili = value
        End Set
    End Property

    '4643
    Public Property CodiceFlusso As String
        Get
            Return getCampo("Codice_Flusso").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Flusso").AsString = value
        End Set
    End Property

    '0628
    Public Property IdentificatoreFornitore As String
        Get
            Return getCampo("Identificatore_Fornitore").AsString
        End Get
        Set(value As String)
            getCampo("Identificatore_Fornitore").AsString = value
        End Set
    End Property

    '0628
    Public Property IdentificatoreFattura As String
        Get
            Return getCampo("Identificatore_Fattura").AsString
        End Get
        Set(value As String)
            getCampo("Identificatore_Fattura").AsString = value
        End Set
    End Property

    '0615
    Public Property Moltiplicatore As Integer
        Get
            Return getCampo("Moltiplicatore").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Moltiplicatore").AsInteger = value
        End Set
    End Property


    '3496
    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    '3496 '0634 '4487
    'Importo totale della fattura
    Public Property ImportoTotale As Decimal
        Get
            ' Plain field write, unlike ImportoNetto. Changing the total does not re-split
            ' anything or touch payments.
            Return getCampo("Importo_Totale").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Totale").AsCurrency = value
        End Set
    End Property

    '3496
    'Importo totale o parziale da rendicontare per la fattura
    Public Property ImportoNetto As Decimal
        Get
            Return getCampo("Importo_Netto").AsCurrency
        End Get
        Set(value As Decimal)
            ' Every assignment re-splits the amount and may fill a lone zero payment, so assigning
            ' netto is never a plain field write.
            getCampo("Importo_Netto").AsCurrency = value
            Me.CambiaImportoNetto(value)
        End Set
    End Property

    Public Property ImportoIva As Decimal
        Get
            Return getCampo("Importo_IVA").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_IVA").AsCurrency = value
        End Set
    End Property

    '2778
    Public Property PercentualeRitenutaPrevidenziale As Decimal
        Get
            Return getCampo("Percentuale_Rit_Prev").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Percentuale_Rit_Prev").AsCurrency = value
        End Set
    End Property
    '2778
    Public Property PercentualeRitenutaAcconto As Decimal
        Get
            Return getCampo("Percentuale_Rit_Acc").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Percentuale_Rit_Acc").AsCurrency = value
        End Set
    End Property

    '2778
    Public Property PercentualeIVA As Decimal
        Get
            Return getCampo("Percentuale_IVA").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Percentuale_IVA").AsCurrency = value
        End Set
    End Property

    '0625
    Public Property ImportoRitenutaAcconto As Decimal
        Get
            Return getCampo("Importo_Rit_Acc").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Rit_Acc").AsCurrency = value
        End Set
    End Property

    '0625
    Public Property ImportoRitenutaPrevidenziale As Decimal
        Get
            Return getCampo("Importo_Rit_Prev").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Rit_Prev").AsCurrency = value
        End Set
    End Property

    '0625
    Public Property ImportoImponibile As Decimal
        Get
            Return getCampo("Importo_Imponibile").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Imponibile").AsCurrency = value
        End Set
    End Property

    '4727
    Public Property ImportoNonSoggettoRA_MaSoggettoIVA As Decimal
        Get
            Return getCampo("Importo_Non_Soggetto_RA_Ma_Soggetto_IVA").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Non_Soggetto_RA_Ma_Soggetto_IVA").AsCurrency = value
        End Set
    End Property

    '0625
    Public Property ImportoNonImponibile As Decimal
        Get
            Return getCampo("Importo_Non_Imponibile").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Non_Imponibile").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' Without a document type this falls back to the document description alone.
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vDes As String = ""
        CalcolaRiferimentoFattura(vDes)
        If vDes <> "" Then
            ' Example: with a type, the result is CalcolaRiferimentoFattura's text, the short type
            ' description, a dot, the number, a dash and the short date, followed by a dash and
            ' the supplier's company name.
            vDes += " - " + Me.LinkFornitore.RagioneSociale
        Else
            vDes = Me.Descrizione
        End If
        Return vDes
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "??????"
    End Function

    '3448 '3496
    Public Function GetDescrizioneRiferimento(pIncludiDescrizione As Boolean) As String
        ' Type, number, date and optionally the description are each appended only when present,
        ' each behind its own separator: a space, " n. ", " del " and " - ".
        Dim vRiferimento As String = ""
        If AssignedAndSet(Me.LinkTipoDocumento) Then
            vRiferimento = Txt_ConcatenaStringa(vRiferimento, Me.LinkTipoDocumento.DescrizioneBreve, " ")
        End If
        If Me.NumeroDocumento <> "" Then
            vRiferimento = Txt_ConcatenaStringa(vRiferimento, Me.NumeroDocumento, " n. ")
        End If
        If Me.DataDocumento <> Nothing Then
            vRiferimento = Txt_ConcatenaStringa(vRiferimento, FormattaData(Me.DataDocumento), " del ")
        End If
        If pIncludiDescrizione Then
            vRiferimento = Txt_ConcatenaStringa(vRiferimento, Me.Descrizione, " - ")
        End If

        Return vRiferimento
    End Function

    Public Property Stato As eFattureTelematiche_Stato
        Get
            ' Stored as an integer and returned as the enum. DatoElaborabile and
            ' CreaSpesaConsuntiva branch on it.
            Return getCampo("Stato").AsInteger
        End Get
        Set(value As eFattureTelematiche_Stato)
            getCampo("Stato").AsInteger = value
        End Set
    End Property


    ''' <summary>
    ''' Backing field for LinkOggettoSpecifico. It is not one of the fields declared in the
    ''' constructor.
    ''' </summary>
    Private mOggettoSpecifico As CPerElement '4943
    ''' <summary>
    ''' Backing store for CodiciFlussoDisponibili. The setter can replace it, including with
    ''' Nothing, after which the next read creates a fresh empty collection.
    ''' </summary>
    Private mCodiciFlussoDisponibili As CPerCollection

End Class
