''' <summary>
''' Una disposizione (movimento, bollettino) di un gruppo di un flusso telematico. Tiene il testo del
''' record letto o scritto, il codice bollettino e i collegamenti a bollettino (barcode), nominativo,
''' condominio e conto. Le sottoclassi leggono i dati dal loro tracciato.
''' </summary>
Public Class CFlussoTelematico_Disposizione
    Inherits CPerElement

    ''' <summary>
    ''' Declares the table, names and persistent fields shared by every kind of disposizione;
    ''' subclasses then retarget the Id_Gruppo link class to their own group type.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "FlussiTelematiciDisposizioni"
        DescrizioneTabella = "Flussi telematici - disposizioni"
        NomeSingolo = "Flusso telematico - disposizione"
        ' Built from NomeTabella, so the sequence here is "SeqFlussiTelematiciDisposizioni";
        ' renaming the table also renames the sequence.
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Gruppo", PerFieldType.ftInteger, GetType(CFlussoTelematico_Gruppo))
        ' Testo keeps the raw record text; subclasses such as the RH one cut their fixed-position
        ' fields out of it, so the stored layout must stay as read.
        ElencoCampi.CreaEAggiungiCampo("Testo", PerFieldType.ftString, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_Bollettino", PerFieldType.ftString, 100, False, True, "")
        ' Stato is stored as an integer and starts as Non_Definito until the disposizione is
        ' processed.
        ElencoCampi.CreaEAggiungiCampo("Stato", PerFieldType.ftInteger, 0, False, True, CInt(eFlussoTelematicoStatoDisposizione.Non_Definito))
        ' The four link fields below are optional: every getter in this class checks them with
        ' AssignedAndSet before use, and falls back to another source or to an empty value.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Barcode", PerFieldType.ftInteger, GetType(CBarCodeRata), "Bollettino", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Conto_Corrente", PerFieldType.ftInteger, GetType(CContoCorrente), "Conto corrente", 0, True)
    End Sub

    ''' <summary>
    ''' These calculated fields are not stored; their values come from the handlers hooked up in
    ''' DoAssegnaEventiACampi, which looks them up by these exact names.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoRiferimento")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_GruppoTipo")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Importo")
    End Sub

    ''' <summary>
    ''' Expects the three non-persistent fields created in DoCreaCampiNonPersistenti; each handler
    ''' writes its result into its ByRef argument.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        ElencoCampiNonPersistenti.getCampo("Calc_GruppoRiferimento").EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoRiferimento
        ElencoCampiNonPersistenti.getCampo("Calc_GruppoTipo").EventManager.OnCalcolaCampo = AddressOf CalcolaGruppoTipo
        ElencoCampiNonPersistenti.getCampo("Calc_Importo").EventManager.OnCalcolaCampo = AddressOf CalcolaImporto
    End Sub

#Region "Campi"
    Public Property Testo As String
        Get
            Return getCampo("Testo").AsString
        End Get
        Set(value As String)
            getCampo("Testo").AsString = value
        End Set
    End Property

    Public Property CodiceBollettino As String
        Get
            Return getCampo("Codice_Bollettino").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Bollettino").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' The integer is cast straight back to the enum; .NET does not check the cast, so a stored
    ''' number outside eFlussoTelematicoStatoDisposizione comes back as that number.
    ''' </summary>
    Public Property Stato As eFlussoTelematicoStatoDisposizione
        Get
            Return CType(getCampo("Stato").AsInteger, eFlussoTelematicoStatoDisposizione)
        End Get
        Set(value As eFlussoTelematicoStatoDisposizione)
            getCampo("Stato").AsInteger = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' Typed as the base group class; the concrete group type depends on the ClasseElemento that
    ''' the subclass sets on Id_Gruppo.
    ''' </summary>
    Public Property LinkGruppo As CFlussoTelematico_Gruppo
        Get
            Return getCampo("Id_Gruppo").LinkedElement
        End Get
        Set(value As CFlussoTelematico_Gruppo)
            getCampo("Id_Gruppo").LinkedElement = value
        End Set
    End Property

    Public Property LinkBarcode As CBarCodeRata
        Get
            Return getCampo("Id_Barcode").LinkedElement
        End Get
        Set(value As CBarCodeRata)
            getCampo("Id_Barcode").LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return getCampo("Id_Anagrafica").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Anagrafica").LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return getCampo("Id_Condominio").LinkedElement
        End Get
        Set(value As CCondominio)
            getCampo("Id_Condominio").LinkedElement = value
        End Set
    End Property

    Public Property LinkContoCorrente As CContoCorrente
        Get
            Return getCampo("Id_Conto_Corrente").LinkedElement
        End Get
        Set(value As CContoCorrente)
            getCampo("Id_Conto_Corrente").LinkedElement = value
        End Set
    End Property

    ''' <summary>Stato PagoPA, tenuto in SysUtils (StatoPagoPA=n).</summary>
    Public Property StatoPagoPA As eFlussoTelematicoStatoDisposizionePagoPA
        Get
            ' StatoPagoPA and the four PagoPA properties after it all live in the one SysUtils
            ' string; each setter copies it, lets the manager change the copy by reference, and
            ' writes it back. Without the write-back the change is lost.
            Return MainGestoreFlussiTelematici.GetStatoPagoPA_DaSysUtils(SysUtils)
        End Get
        Set(value As eFlussoTelematicoStatoDisposizionePagoPA)
            Dim vSys As String = SysUtils
            MainGestoreFlussiTelematici.SetStatoPagoPA_InSysUtils(vSys, value)
            SysUtils = vSys
        End Set
    End Property

    Public Property DescrizioneStatoPagoPA As String
        Get
            Return MainGestoreFlussiTelematici.GetDescrizioneStatoPagoPA_DaSysUtils(SysUtils)
        End Get
        Set(value As String)
            ' Reads SysUtils again before editing it, so values already written there by the other
            ' PagoPA setters are kept.
            Dim vSys As String = SysUtils
            MainGestoreFlussiTelematici.SetDescrizioneStatoPagoPA_InSysUtils(vSys, value)
            SysUtils = vSys
        End Set
    End Property

    ''' <summary>Data di pagamento dell'avviso PagoPA (in SysUtils).</summary>
    Public Property DataPagamentoBollettinoPagoPA As Date
        Get
            Return MainGestoreFlussiTelematici.GetDataPagamentoPagoPA_DaSysUtils(SysUtils)
        End Get
        Set(value As Date)
            Dim vSys As String = SysUtils
            MainGestoreFlussiTelematici.SetDataPagamentoPagoPA_InSysUtils(vSys, value)
            SysUtils = vSys
        End Set
    End Property

    ''' <summary>Codice del riversamento PagoPA (in SysUtils, in minuscolo).</summary>
    Public Property CodiceRiversamento As String
        Get
            ' RH movements find these avvisi with a case-insensitive like-search for
            ' "PPACodiceRiversamento=<code>" inside SysUtils, so this value links an avviso to its
            ' riversamento.
            Return MainGestoreFlussiTelematici.GetCodiceRiversamentoPagoPA_DaSysUtils(SysUtils)
        End Get
        Set(value As String)
            Dim vSys As String = SysUtils
            MainGestoreFlussiTelematici.SetCodiceRiversamentoPagoPA_InSysUtils(vSys, value)
            SysUtils = vSys
        End Set
    End Property

    ''' <summary>Data del riversamento PagoPA (in SysUtils).</summary>
    Public Property DataRiversamento As Date
        Get
            Return MainGestoreFlussiTelematici.GetDataRiversamentoPagoPA_DaSysUtils(SysUtils)
        End Get
        Set(value As Date)
            Dim vSys As String = SysUtils
            MainGestoreFlussiTelematici.SetDataRiversamentoPagoPA_InSysUtils(vSys, value)
            SysUtils = vSys
        End Set
    End Property
#End Region

#Region "Dati della disposizione (le sottoclassi li leggono dal loro tracciato)"
    ''' <summary>
    ''' Base rule: the amount is the sum of the barcode's details, or 0 with no barcode; tracciato
    ''' subclasses such as RH read it from their own record instead.
    ''' </summary>
    Public Overridable Function GetImporto() As Decimal
        If AssignedAndSet(LinkBarcode) Then Return LinkBarcode.TotaleDettagli()
        Return 0
    End Function

    ''' <summary>
    ''' The base class ignores pUsaCriteriDaOpzioni and returns the barcode due date, or
    ''' Date.MinValue with no barcode; overrides may use the flag to pick the date by the options.
    ''' </summary>
    Public Overridable Function GetDataValuta(Optional pUsaCriteriDaOpzioni As Boolean = True) As Date
        If AssignedAndSet(LinkBarcode) Then Return LinkBarcode.Scadenza
        Return Date.MinValue
    End Function

    Public Overridable Function GetDataOperazione() As Date
        ' Passes False so the raw value date is used; the RH override, when its flag is True, asks
        ' GetDataOperazione for the date it compares against.
        Return GetDataValuta(False)
    End Function

    Public Overridable Function GetDescrizione() As String
        If AssignedAndSet(LinkBarcode) Then Return LinkBarcode.Causale
        Return ""
    End Function

    Public Overridable Function GetDescrizioneAggiuntiva() As String
        Return GetRagioneSociale()
    End Function

    Public Overridable Function GetDescrizioneCompleta() As String
        ' Description first, then the ragione sociale from GetDescrizioneAggiuntiva, joined by " -
        ' ".
        Return Txt_ConcatenaStringa(GetDescrizione(), GetDescrizioneAggiuntiva(), " - ")
    End Function

    Public Overridable Function GetRagioneSociale() As String
        ' Prefers the disposizione's own nominativo, then the barcode's; "" when neither is set.
        Dim vAna As CAnagrafica = GetAnagrafica(True, True)
        If AssignedAndSet(vAna) Then Return vAna.RagioneSociale
        Return ""
    End Function

    Public Overridable Function GetIBAN() As String
        ' The disposizione's own bank account comes first, then the account of the linked barcode;
        ' "" when neither exists.
        If AssignedAndSet(LinkContoCorrente) Then Return LinkContoCorrente.GetIBANPulito
        If AssignedAndSet(LinkBarcode) AndAlso AssignedAndSet(LinkBarcode.LinkContoCorrente) Then Return LinkBarcode.LinkContoCorrente.GetIBANPulito
        Return ""
    End Function

    ''' <summary>La causale CBI (codice) della disposizione; la base non ne ha.</summary>
    Public Overridable Function GetCausale() As String
        Return ""
    End Function

    Public Overridable Function GetTipoCausale() As eTipoCausaleDisposizione
        ' Every base disposizione counts as paid; subclasses that read a causale may return
        ' another type.
        Return eTipoCausaleDisposizione.Pagata
    End Function

    Public Overridable Function GetDescrizioneCausale() As String
        Dim vCat As CCatalogo = GetCatalogoCausaleCBI()
        If AssignedAndSet(vCat) Then Return vCat.Descrizione
        Return ""
    End Function

    ''' <summary>La causale CBI dal catalogo CausaliCBI: per la base quella degli incassi da bollettino (ZT).</summary>
    Public Overridable Function GetCatalogoCausaleCBI() As CCatalogo
        ' Looks up the "ZT" entry by its Valore in the global CausaliCBI collection; when it is
        ' absent, GetDescrizioneCausale gets nothing assigned and returns "".
        Return CType(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "ZT", False, "", False, ""), CCatalogo)
    End Function

    ''' <summary>Il tipo di pagamento (TipiPagamento) con cui registrare il movimento: bonifico (MP05).</summary>
    Public Overridable Function GetCatalogoTipoPagamento() As CCatalogo
        Dim vColl As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiPagamento")
        Dim vCat As CCatalogo = CType(vColl.TrovaIlPrimoDalValoreDelCampo("Valore", "MP05", False, "", False, ""), CCatalogo)
        ' If "MP05" is not in TipiPagamento, the first catalog entry is used; the result is
        ' Nothing only when nothing matches and the collection is empty. IncassaFlusso uses this
        ' as the payment type of its incassi.
        If vCat Is Nothing AndAlso vColl.Count > 0 Then vCat = CType(vColl.Element(0), CCatalogo)
        Return vCat
    End Function

    ''' <summary>Il codice con cui cercare il bollettino da incassare.</summary>
    Public Overridable Function GetCodiceBollettinoPerIncasso() As String
        Return CodiceBollettino
    End Function

    ''' <summary>
    ''' Il riferimento scritto nelle registrazioni create da questa disposizione (per ritrovarle):
    ''' FLTD=&lt;id disposizione&gt;, o il codice bollettino se la disposizione non è salvata.
    ''' </summary>
    Public Overridable Function GetTAG_OggettoCollegato() As String
        ' A saved disposizione with Id 57 gives "FLTD=57". IncassaFlusso writes this tag into the
        ' SysUtils of each registrazione it creates, using "|" as separator.
        If Me.Id <> 0 Then Return "FLTD=" & Me.Id
        Return CodiceBollettino
    End Function

    ''' <summary>
    ''' Il codice bollettino di un ordine di pagamento scritto dal programma nei bonifici: "F&lt;id flusso&gt;D&lt;id
    ''' disposizione&gt;" oppure "F&lt;id flusso&gt;R&lt;id disposizione 10&gt;". Un codice d'altra forma dà tutti 0.
    ''' </summary>
    Public Function ScorporaCodiceBollettinoOrdinePagamento() As STRUCT_CodiceBollettinoOrdinePagamento
        ' Parses GetCodiceBollettinoPerIncasso rather than the raw field, so subclasses that
        ' override that code also change what is parsed here.
        Return STRUCT_CodiceBollettinoOrdinePagamento.Scorpora(GetCodiceBollettinoPerIncasso)
    End Function

    ''' <summary>I pagamenti di prima nota pagati con l'ordine di pagamento indicato dal codice.</summary>
    Public Function GetPagamentiDaCodiceOrdinePagamento(pCodice As STRUCT_CodiceBollettinoOrdinePagamento) As CPerCollection
        Dim vRis As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))
        ' A disposizione-10 id wins over a payment-order id: with it only that one line's payments
        ' are returned. When both ids are 0 the result is an empty collection, and no query is
        ' run.
        If pCodice.IdDisposizione10 <> 0 Then
            Dim vD10 As CDisposizione10 = CType(MainDB.CaricaOggettoDaCampoNumerico(GetType(CDisposizione10), "id", pCodice.IdDisposizione10), CDisposizione10)
            If AssignedAndSet(vD10) Then vRis.AggiungiSottoCollezione(vD10.GetPagamenti, True, False, False, True)
        ElseIf pCodice.IdDisposizione <> 0 Then
            Dim vDisp As CDisposizionePagamento = CType(MainDB.CaricaOggettoDaCampoNumerico(GetType(CDisposizionePagamento), "id", pCodice.IdDisposizione), CDisposizionePagamento)
            If AssignedAndSet(vDisp) Then
                ' Collects the payments of every disposizione 10 in the order into one collection.
                For Each vD10 As CDisposizione10 In vDisp.Disposizioni10
                    vRis.AggiungiSottoCollezione(vD10.GetPagamenti, True, False, False, True)
                Next
            End If
        End If
        Return vRis
    End Function

    ''' <summary>Il nominativo: quello della disposizione e/o quello del bollettino collegato.</summary>
    Public Function GetAnagrafica(pCercaInLinkAnagrafica As Boolean, pCercaInLinkBarcode As Boolean) As CAnagrafica
        ' Each source is used only when its flag is True, and the disposizione's own link wins;
        ' with both flags False the result is always Nothing.
        If pCercaInLinkAnagrafica AndAlso AssignedAndSet(LinkAnagrafica) Then Return LinkAnagrafica
        If pCercaInLinkBarcode AndAlso AssignedAndSet(LinkBarcode) AndAlso AssignedAndSet(LinkBarcode.LinkAnagrafica) Then Return LinkBarcode.LinkAnagrafica
        Return Nothing
    End Function

    Public Overridable Function GetDescrizioneGruppo() As String
        ' Joins the short description of the group's condominio (if any) with the IBAN from
        ' GetIBAN, separated by " - ".
        Dim vCond As CCondominio = Nothing
        If AssignedAndSet(LinkGruppo) Then vCond = LinkGruppo.GetCondominio
        Dim vTmp As String = ""
        If AssignedAndSet(vCond) Then vTmp = vCond.SysDescrizioneBreve
        Return Txt_ConcatenaStringa(vTmp, GetIBAN, " - ")
    End Function

    ''' <summary>Le registrazioni create da questa disposizione.</summary>
    Public Overridable Function GetOggettiCollegati() As CPerCollection
        Dim vColl As New CPerCollection(GetType(CRegistrazioneContabile))
        ' An empty code skips the query, so the collection stays empty and PuòEssereCancellata
        ' then returns True.
        Dim vCodice As String = GetCodiceBollettinoPerIncasso()
        If vCodice <> "" Then
            ' Matches registrazioni whose Barcode column equals the code exactly.
            vColl.ListaCondizioni.AggiungiFiltro("", "Barcode", " = ", MainDB.SqlString(vCodice))
            vColl.Carica()
        End If
        Return vColl
    End Function

    ''' <summary>True se la disposizione deve ancora essere elaborata (stati di lavorazione RH).</summary>
    Public Overridable Function IsInLavorazione() As Boolean
        ' Treated as in progress only when Stato is one of the states the manager lists for RH
        ' processing.
        Return MainGestoreFlussiTelematici.RH_GetStatiInLavorazione.Contains(Me.Stato)
    End Function

    Public Overridable Function PuòCambiareStato() As Boolean
        Return True
    End Function

    Public Overridable Function PuòEssereStampata() As Boolean
        Return True
    End Function

    Public Overridable Function PuòEssereCancellata() As Boolean
        ' Runs a query each time it is called: a disposizione can be deleted only while no
        ' registrazione is found for its code.
        Return GetOggettiCollegati().Count = 0
    End Function

    Public Overridable Sub CalcolaGruppoRiferimento(ByRef Sender As Object)
        ' The computed value replaces Sender, which the calculated-field machinery then reads as
        ' the field's value.
        Sender = GetDescrizioneGruppo()
    End Sub

    Public Overridable Sub CalcolaGruppoTipo(ByRef Sender As Object)
        Sender = GetDescrizioneCausale()
    End Sub

    Public Sub CalcolaImporto(ByRef Sender As Object)
        ' Not overridable, but it calls GetImporto, so each subclass's own amount still appears,
        ' formatted as currency.
        Sender = FormattaValuta(GetImporto(), True)
    End Sub
#End Region

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Short form: ragione sociale and formatted amount, joined by " - ".
        Return Txt_ConcatenaStringa(GetRagioneSociale(), FormattaValuta(GetImporto(), True), " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vRis As String = GetRagioneSociale()
        Dim vData As Date = GetDataValuta(False)
        ' A Date.MinValue value date means none is known, so the date is left out instead of
        ' printing the minimum date.
        If vData <> Date.MinValue Then vRis = Txt_ConcatenaStringa(vRis, FormattaData(vData, eTipoFormatoData.eFTD_ItalianoCorto), " - ")
        ' From here the pieces are joined by two spaces, e.g. "Rossi - 05/03/24  € 120,00  <full
        ' description>".
        vRis = Txt_ConcatenaStringa(vRis, FormattaValuta(GetImporto(), True), "  ")
        Return Txt_ConcatenaStringa(vRis, GetDescrizioneCompleta(), "  ")
    End Function

End Class
