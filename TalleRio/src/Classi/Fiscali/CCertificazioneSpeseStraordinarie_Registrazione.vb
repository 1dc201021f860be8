''' <summary>
''' One payment of the fiscal year of a registration certified as extraordinary (bonus) expense:
''' the registration, the payment (type, bank) and the amount paid.
''' </summary>
Public Class CCertificazioneSpeseStraordinarie_Registrazione
    Inherits CVirtualElement

    ' Values given by hand (a simulated registration, not in the archive) win over the ones read
    ' from the registration and its payment.
    Private mCodiceTipoCertificazione As String
    ''' <summary>
    ''' Each override field starts as Nothing, which makes its property fall back to the linked
    ''' registration or payment. Assigning Nothing restores that fallback. An empty string is kept
    ''' as an override, because the getters test IsNot Nothing.
    ''' </summary>
    Private mDescrizioneTipoCertificazione As String
    Private mCodiceTipoIntervento18 As String
    Private mDescrizioneTipoIntervento18 As String
    Private mCondominioNome As String
    Private mLinkTipoPagamento As CCatalogo
    Private mLinkTipoBanca As CCatalogo
    ''' <summary>
    ''' Nullable, so that False given by hand can be told apart from a value never given. Only
    ''' HasValue decides whether the registration's flag is read.
    ''' </summary>
    Private mSuperbonus As Boolean?

    ''' <summary>
    ''' Registers the persisted fields (the links to the registration and the payment, and the
    ''' amount paid) and the computed fields. Each computed field is produced on demand by a handler
    ''' that writes its value into the ByRef parameter.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Pagamento di spesa certificata"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Pagamento", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Pagamento), "Pagamento", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Importo_Pagato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo pagato", Nothing, "")
        End With
        With ElencoCampiNonPersistenti
            ' The computed fields hold no data of their own. Each read calls the bound handler
            ' again, so a result always reflects the current links and overrides.
            .CreaEAggiungiCampoNonPersistente("Calc_TipologiaSpesa").EventManager.OnCalcolaCampo = AddressOf CalcolaTipologiaSpesa
            .CreaEAggiungiCampoNonPersistente("Calc_DicituraAnnoInizio").EventManager.OnCalcolaCampo = AddressOf CalcolaDicituraAnnoInizio
            .CreaEAggiungiCampoNonPersistente("Calc_AnnoInizio").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = GetAnnoInizio()
            .CreaEAggiungiCampoNonPersistente("Descrizione").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = Descrizione
            .CreaEAggiungiCampoNonPersistente("Calc_TipoPagamento").EventManager.OnCalcolaCampo = AddressOf CalcolaTipoPagamento
            .CreaEAggiungiCampoNonPersistente("Calc_TipoBanca").EventManager.OnCalcolaCampo = AddressOf CalcolaTipoBanca
            .CreaEAggiungiCampoNonPersistente("Calc_ImportoPagato").EventManager.OnCalcolaCampo = AddressOf CalcolaImportoPagato
            .CreaEAggiungiCampoNonPersistente("Calc_Condominio").EventManager.OnCalcolaCampo = AddressOf CalcolaCondominio
            .CreaEAggiungiCampoNonPersistente("Calc_Esercizio").EventManager.OnCalcolaCampo = AddressOf CalcolaEsercizio
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceCondominioEsercizio").EventManager.OnCalcolaCampo = AddressOf CalcolaCodiceCondominioEsercizio
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceTipologiaSpesaEsercizio").EventManager.OnCalcolaCampo = AddressOf CalcolaCodiceTipologiaSpesaEsercizio
        End With
    End Sub

    ''' <summary>
    ''' Plain property, not one of the field list's persisted fields. GetAnnoInizio and
    ''' CalcolaDicituraAnnoInizio accept it being Nothing and then skip the certification's fiscal
    ''' year.
    ''' </summary>
    Public Property LinkCertificazioneStraordinaria As CCertificazioneSpeseStraordinarie

    ''' <summary>
    ''' Most members below read through this link without checking it. Descrizione, the type-18 and
    ''' Superbonus fallbacks, CondominioNome, GetTrainati, GetAnnoInizio and the Esercizio fields
    ''' all need it set before they are read.
    ''' </summary>
    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return DirectCast(getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkPagamento As CRegistrazioneContabile_Pagamento
        Get
            Return DirectCast(getCampo("Id_Pagamento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile_Pagamento)
            DirectCast(getCampo("Id_Pagamento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a currency field; the displayed forms come from CalcolaImportoPagato and
    ''' CreaDescrizioneBreve.
    ''' </summary>
    Public Property ImportoPagato As Decimal
        Get
            Return getCampo("Importo_Pagato").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Pagato").AsCurrency = value
        End Set
    End Property

    Public ReadOnly Property Descrizione As String
        Get
            Return LinkRegistrazioneContabile.Descrizione
        End Get
    End Property

    ''' <summary>The intervention type of the registration (catalogue TipoSpesaCertificazioneStraordinaria).</summary>
    Public ReadOnly Property LinkTipoIntervento As CCatalogo
        Get
            Return LinkRegistrazioneContabile.LinkTipoCertificazioneStraordinaria
        End Get
    End Property

    ''' <summary>
    ''' Override first, then the intervention catalogue's Valore, else "". An override of ""
    ''' therefore yields "" even when the registration has a catalogue entry.
    ''' </summary>
    Public Property CodiceTipoCertificazione As String
        Get
            If mCodiceTipoCertificazione IsNot Nothing Then Return mCodiceTipoCertificazione
            If AssignedAndSet(LinkTipoIntervento) Then Return LinkTipoIntervento.Valore
            Return ""
        End Get
        Set(value As String)
            mCodiceTipoCertificazione = value
        End Set
    End Property

    ''' <summary>
    ''' Same precedence as the code, but with a fixed text instead of "" when neither an override
    ''' nor a catalogue entry exists.
    ''' </summary>
    Public Property DescrizioneTipoCertificazione As String
        Get
            If mDescrizioneTipoCertificazione IsNot Nothing Then Return mDescrizioneTipoCertificazione
            If AssignedAndSet(LinkTipoIntervento) Then Return LinkTipoIntervento.Descrizione
            Return "Tipologia intervento non indicata"
        End Get
        Set(value As String)
            mDescrizioneTipoCertificazione = value
        End Set
    End Property

    ''' <summary>
    ''' The code decides in CalcolaTipologiaSpesa whether the type-18 description is appended, so an
    ''' override of the code alone can show or hide it.
    ''' </summary>
    Public Property CodiceTipoIntervento18 As String
        Get
            If mCodiceTipoIntervento18 IsNot Nothing Then Return mCodiceTipoIntervento18
            If AssignedAndSet(LinkRegistrazioneContabile.LinkTipoIntervento18) Then Return LinkRegistrazioneContabile.LinkTipoIntervento18.Valore
            Return ""
        End Get
        Set(value As String)
            mCodiceTipoIntervento18 = value
        End Set
    End Property

    Public Property DescrizioneTipoIntervento18 As String
        Get
            If mDescrizioneTipoIntervento18 IsNot Nothing Then Return mDescrizioneTipoIntervento18
            If AssignedAndSet(LinkRegistrazioneContabile.LinkTipoIntervento18) Then Return LinkRegistrazioneContabile.LinkTipoIntervento18.Descrizione
            Return ""
        End Get
        Set(value As String)
            mDescrizioneTipoIntervento18 = value
        End Set
    End Property

    ''' <summary>
    ''' A value given by hand wins; otherwise the registration's own Superbonus flag is returned.
    ''' </summary>
    Public Property Superbonus As Boolean
        Get
            If mSuperbonus.HasValue Then Return mSuperbonus.Value
            Return LinkRegistrazioneContabile.Superbonus
        End Get
        Set(value As Boolean)
            mSuperbonus = value
        End Set
    End Property

    ''' <summary>
    ''' Reaches the condominium through the registration's exercise. It gives "" when either the
    ''' exercise or its condominium is unset, instead of failing.
    ''' </summary>
    Public Property CondominioNome As String
        Get
            If mCondominioNome IsNot Nothing Then Return mCondominioNome
            Dim lEs As CEsercizio = LinkRegistrazioneContabile.LinkEsercizio
            If AssignedAndSet(lEs) AndAlso AssignedAndSet(lEs.LinkCondominio) Then Return lEs.LinkCondominio.Nome
            Return ""
        End Get
        Set(value As String)
            mCondominioNome = value
        End Set
    End Property

    ''' <summary>
    ''' Without an override, the type comes from the payment link, which may be unset. The Nothing
    ''' result is turned into a fixed text by CalcolaTipoPagamento.
    ''' </summary>
    Public Property LinkTipoPagamento As CCatalogo
        Get
            If mLinkTipoPagamento IsNot Nothing Then Return mLinkTipoPagamento
            If AssignedAndSet(LinkPagamento) Then Return LinkPagamento.LinkTipoPagamento
            Return Nothing
        End Get
        Set(value As CCatalogo)
            mLinkTipoPagamento = value
        End Set
    End Property

    ''' <summary>The kind of institution (catalogue TipiBanca) of the account the payment was made from.</summary>
    Public Property LinkTipoBanca As CCatalogo
        Get
            If mLinkTipoBanca IsNot Nothing Then Return mLinkTipoBanca
            If Not AssignedAndSet(LinkPagamento) Then Return Nothing
            Dim lConto As CPonteEsercizioConto = LinkPagamento.LinkContoEsercizio
            If Not AssignedAndSet(lConto) OrElse Not AssignedAndSet(lConto.LinkContoCondominio) Then Return Nothing
            Dim lCC As CContoCorrente = lConto.LinkContoCondominio.LinkConto
            If AssignedAndSet(lCC) AndAlso AssignedAndSet(lCC.LinkFiliale) AndAlso AssignedAndSet(lCC.LinkFiliale.LinkBanca) Then Return lCC.LinkFiliale.LinkBanca.LinkTipo
            Return Nothing
        End Get
        Set(value As CCatalogo)
            mLinkTipoBanca = value
        End Set
    End Property

    ''' <summary>
    ''' The registrations whose leading intervention is this registration.
    ''' </summary>
    Public Function GetTrainati() As CPerCollection
        ' Collection tied to this element and the main database. The element type must be set
        ' before the filter is added and before Carica runs the query.
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CRegistrazioneContabile))
        ' Selects the registrations whose Id_Registrazione_CLPC_Trainante holds this
        ' registration's Id. A registration that leads nothing gives an empty collection.
        lColl.ListaCondizioni.AggiungiFiltro("", "Id_Registrazione_CLPC_Trainante", " = ", LinkRegistrazioneContabile.Id)
        lColl.Carica()
        Return lColl
    End Function

    Public Function GetAnnoInizio() As Integer
        ' A non-zero AnnoCLPC wins. Otherwise the certification's fiscal year is used. Without a
        ' certification, the year of the registration's date is used. Example: AnnoCLPC 0 and no
        ' certification gives the registration date's year.
        If LinkRegistrazioneContabile.AnnoCLPC <> 0 Then Return LinkRegistrazioneContabile.AnnoCLPC
        If LinkCertificazioneStraordinaria IsNot Nothing Then Return LinkCertificazioneStraordinaria.AnnoFiscale
        Return LinkRegistrazioneContabile.Data.Year
    End Function

    Public Sub CalcolaTipologiaSpesa(ByRef Sender As Object)
        ' Example: code "A", description "B", a type-18 code with description "C", and Superbonus
        ' set give "A - B (C) - Superbonus". The type-18 code only decides whether its description
        ' is appended.
        Dim lRit As String = CodiceTipoCertificazione & " - " & DescrizioneTipoCertificazione
        If CodiceTipoIntervento18 <> "" Then lRit &= " (" & DescrizioneTipoIntervento18 & ")"
        If Superbonus Then lRit &= " - Superbonus"
        Sender = lRit
    End Sub

    Public Sub CalcolaDicituraAnnoInizio(ByRef Sender As Object)
        Dim lAnno As Integer = GetAnnoInizio()
        ' A start year earlier than the certification's fiscal year means continued work. Example:
        ' start one year before the fiscal year gives "Prosecuzione lavori iniziati nel" followed
        ' by that year. Without a certification the plain wording is always used.
        If LinkCertificazioneStraordinaria IsNot Nothing AndAlso lAnno < LinkCertificazioneStraordinaria.AnnoFiscale Then
            Sender = "Prosecuzione lavori iniziati nel " & lAnno
        Else
            Sender = "Lavori iniziati nel " & lAnno
        End If
    End Sub

    Public Sub CalcolaTipoPagamento(ByRef Sender As Object)
        If AssignedAndSet(LinkTipoPagamento) Then
            Sender = LinkTipoPagamento.Descrizione
        Else
            Sender = "Tipo pagamento non indicato"
        End If
    End Sub

    Public Sub CalcolaTipoBanca(ByRef Sender As Object)
        If AssignedAndSet(LinkTipoBanca) Then
            Sender = LinkTipoBanca.Descrizione
        Else
            Sender = "Conto non indicato"
        End If
    End Sub

    Public Sub CalcolaImportoPagato(ByRef Sender As Object)
        ' CStr gives the bare decimal in the current culture, unlike the FormattaValuta form used
        ' in CreaDescrizioneBreve.
        Sender = CStr(ImportoPagato)
    End Sub

    Public Sub CalcolaCondominio(ByRef Sender As Object)
        Sender = CondominioNome
    End Sub

    Public Sub CalcolaEsercizio(ByRef Sender As Object)
        ' Needs the registration's exercise to be set; unlike CondominioNome, there is no fallback
        ' here.
        Sender = LinkRegistrazioneContabile.LinkEsercizio.Nome
    End Sub

    Public Sub CalcolaCodiceCondominioEsercizio(ByRef Sender As Object)
        ' Condominium name and exercise name, joined with " - " by Txt_ConcatenaStringa.
        Sender = Txt_ConcatenaStringa(CondominioNome, LinkRegistrazioneContabile.LinkEsercizio.Nome, " - ")
    End Sub

    Public Sub CalcolaCodiceTipologiaSpesaEsercizio(ByRef Sender As Object)
        Sender = Txt_ConcatenaStringa(CodiceTipoCertificazione, LinkRegistrazioneContabile.LinkEsercizio.Nome, " - ")
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The registration's own short description, followed by the amount formatted as currency.
        Return LinkRegistrazioneContabile.CreaDescrizioneBreve & " - " & FormattaValuta(ImportoPagato, True)
    End Function
End Class
