''' <summary>
''' A line of a payment slip: an instalment (or a previous balance, or an added charge) of a quota
''' in a group of instalments, with its amount, date and text. GiàPagato is what the instalment has
''' already received (RicaricaStatoPagamento).
''' </summary>
Public Class CBarCodeRata_Dettaglio
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Dettagli dei bollettini delle rate"
        NomeTabella = "BarCodeRateDettagli"
        NomeSingolo = "Dettaglio bollettino"
        ' NomeSequence is derived from the table name, so here it is "SeqBarCodeRateDettagli";
        ' changing NomeTabella changes the sequence name too.
        NomeSequence = "Seq" & NomeTabella

        ' The field names registered here are the same keys the properties below pass to getCampo,
        ' so renaming one without the other breaks the lookup.
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Barcode_Rata", PerFieldType.ftInteger, GetType(CBarCodeRata), "Bollettino", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate", PerFieldType.ftInteger, GetType(CGruppoRate), "Gruppo rate", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona), "Quota", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Rata", PerFieldType.ftInteger, GetType(CRata), "Rata", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Codice", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        End With

        ' These fields are not stored; each one is computed on demand by the handler wired to it,
        ' which writes the text to show into its ByRef Sender.
        With ElencoCampiNonPersistenti
            .CreaEAggiungiCampoNonPersistente("Calc_RiferimentoUI").EventManager.OnCalcolaCampo = AddressOf CalcolaRiferimentoUI
            .CreaEAggiungiCampoNonPersistente("Calc_Importo").EventManager.OnCalcolaCampo = AddressOf CalcolaImporto
            .CreaEAggiungiCampoNonPersistente("Calc_GiàPagato").EventManager.OnCalcolaCampo = AddressOf CalcolaGiàPagato
        End With
    End Sub

    ''' <summary>
    ''' Each Link property reads and writes the LinkedElement of the field. The DirectCast to
    ''' CPerLinkField relies on that field having been created with CreaEAggiungiCampoLinker in the
    ''' constructor.
    ''' </summary>
    Public Property LinkBarCodeRata As CBarCodeRata
        Get
            Return DirectCast(Me.getCampo("Id_Barcode_Rata"), CPerLinkField).LinkedElement
        End Get
        Set(value As CBarCodeRata)
            DirectCast(Me.getCampo("Id_Barcode_Rata"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkGruppoRate As CGruppoRate
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate)
            DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkQuotaPersona As CQuotaPersona
        Get
            Return DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement
        End Get
        Set(value As CQuotaPersona)
            DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRata As CRata
        Get
            Return DirectCast(Me.getCampo("Id_Rata"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRata)
            DirectCast(Me.getCampo("Id_Rata"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Codice As String
        Get
            Return Me.getCampo("Codice").AsString
        End Get
        Set(value As String)
            Me.getCampo("Codice").AsString = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    ''' <summary>In memory: what the instalment of the line has already received.</summary>
    Public Property GiàPagato As Decimal

    ''' <summary>In memory: the instalment whose collection asks for this line.</summary>
    Public Property IsRichiedente As CRata

    ''' <summary>
    ''' A link is overwritten only when its argument is assigned, so passing Nothing keeps any link
    ''' already set. Amount, code, date and description are always overwritten. LinkBarCodeRata is
    ''' not touched here.
    ''' </summary>
    Public Sub Inizializza(ByVal pGruppoRate As CGruppoRate, ByVal pQuotaPersona As CQuotaPersona, ByVal pImporto As Decimal, ByVal pCodice As String, ByVal pData As Date, ByVal pDescrizione As String, ByVal pRata As CRata)
        If Assigned(pGruppoRate) Then Me.LinkGruppoRate = pGruppoRate
        If Assigned(pQuotaPersona) Then Me.LinkQuotaPersona = pQuotaPersona
        If Assigned(pRata) Then Me.LinkRata = pRata
        Me.Importo = pImporto
        Me.Codice = pCodice
        Me.Data = pData
        Me.Descrizione = pDescrizione
    End Sub

    ''' <summary>Reads again what the line's instalment received.</summary>
    Public Sub RicaricaStatoPagamento()
        ' Lines with no linked instalment, such as a previous balance or an added charge, count as
        ' having received 0. GiàPagato is only refreshed by this call.
        If AssignedAndSet(Me.LinkRata) Then
            Me.GiàPagato = Me.LinkRata.Versato
        Else
            Me.GiàPagato = 0
        End If
    End Sub

    ''' <summary>The unit of the line's quota: "int. X".</summary>
    Public Sub CalcolaRiferimentoUI(ByRef Sender As Object)
        Dim lTesto As String = ""
        ' lTesto stays empty when the quota or its unit is missing. For example, a unit whose
        ' GetStringaInterno returns "3" gives "int. 3", which is then joined to Descrizione with "
        ' - ".
        If AssignedAndSet(Me.LinkQuotaPersona) AndAlso AssignedAndSet(Me.LinkQuotaPersona.LinkUI) Then lTesto = "int. " & Me.LinkQuotaPersona.LinkUI.GetStringaInterno()
        Sender = Txt_ConcatenaStringa(lTesto, Me.Descrizione, " - ")
    End Sub

    Public Sub CalcolaImporto(ByRef Sender As Object)
        Sender = FormattaValuta(Me.Importo, True)
    End Sub

    Public Sub CalcolaGiàPagato(ByRef Sender As Object)
        ' Shows the in-memory GiàPagato, so it reflects the most recent RicaricaStatoPagamento
        ' call, or 0 if that was never called.
        Sender = FormattaValuta(Me.GiàPagato, True)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The inner call joins the date in Italian format with the description. The outer call
        ' appends the formatted amount, so the order is date - description - amount.
        Return Txt_ConcatenaStringa(Txt_ConcatenaStringa(FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano), Me.Descrizione, " - "), FormattaValuta(Me.Importo, True), " - ")
    End Function
End Class
