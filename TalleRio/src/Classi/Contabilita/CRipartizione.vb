''' <summary>
''' One line of an allocation: the amount (and the millesimi) that falls to a person, a quota or a
''' unit, kept apart by table, chapter or sub-account as the allocation's grouping asks.
''' </summary>
Public Class CRipartizione
    Inherits CVirtualElement

    ''' <summary>
    ''' Unlike the two classes above, there is no Id_Padre link to a container. Every link is
    ''' optional, and the grouping type decides which of them a line carries.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            .CreaEAggiungiCampo("Codice", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Numero", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
            ' Importo is a currency amount, while Millesimi on the next line is a Double, so the
            ' quota of the table is not rounded to money precision.
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Millesimi", PerFieldType.ftDouble, 0, False, True, 0)
            ' Stored as a plain integer; TipoRaggruppamento converts it to and from the
            ' enumeration.
            .CreaEAggiungiCampo("Tipo_Raggruppamento", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Stringa_UI", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Posizione_UI", PerFieldType.ftString, -1, False, True, "")
            ' Besides its own use, the quota link is the fallback that LinkAnagrafica reads when
            ' Id_Anagrafica is empty.
            .CreaEAggiungiCampoLinker("Id_Quota", PerFieldType.ftInteger, GetType(CQuotaPersona))
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica))
            .CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare))
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio))
            .CreaEAggiungiCampoLinker("Id_Tabella", PerFieldType.ftInteger, GetType(CTabellaMillesimale))
            .CreaEAggiungiCampoLinker("Id_Capitolo", PerFieldType.ftInteger, GetType(CCapitolo))
            .CreaEAggiungiCampoLinker("Id_Sottocapitolo", PerFieldType.ftInteger, GetType(CSottocapitolo))
            .CreaEAggiungiCampoLinker("Id_Rata", PerFieldType.ftInteger, GetType(CRata))
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile_Dettaglio", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Dettaglio))
        End With
    End Sub

    ''' <summary>
    ''' Codice, Numero, Data and Descrizione are plain values with no rule applied in this class.
    ''' Only Descrizione is used here, by CreaDescrizioneBreve.
    ''' </summary>
    Public Property Codice As String
        Get
            Return Me.getCampo("Codice").AsString
        End Get
        Set(value As String)
            Me.getCampo("Codice").AsString = value
        End Set
    End Property

    Public Property Numero As Integer
        Get
            Return Me.getCampo("Numero").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Numero").AsInteger = value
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

    Public Property Millesimi As Double
        Get
            Return Me.getCampo("Millesimi").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Millesimi").AsDouble = value
        End Set
    End Property

    Public Property TipoRaggruppamento As eTipoRaggruppamentoRipartizione
        Get
            ' CType on an enumeration does not validate, so any integer in the field comes back as
            ' an eTipoRaggruppamentoRipartizione value, defined member or not.
            Return CType(Me.getCampo("Tipo_Raggruppamento").AsInteger, eTipoRaggruppamentoRipartizione)
        End Get
        Set(value As eTipoRaggruppamentoRipartizione)
            ' The enumeration is stored as its underlying integer.
            Me.getCampo("Tipo_Raggruppamento").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' StringaUI and PosizioneUI are free text stored next to LinkUI; nothing in this class ties
    ''' them to the linked unit.
    ''' </summary>
    Public Property StringaUI As String
        Get
            Return Me.getCampo("Stringa_UI").AsString
        End Get
        Set(value As String)
            Me.getCampo("Stringa_UI").AsString = value
        End Set
    End Property

    Public Property PosizioneUI As String
        Get
            Return Me.getCampo("Posizione_UI").AsString
        End Get
        Set(value As String)
            Me.getCampo("Posizione_UI").AsString = value
        End Set
    End Property

    Public Property LinkQuotaPersona As CQuotaPersona
        Get
            Return DirectCast(Me.getCampo("Id_Quota"), CPerLinkField).LinkedElement
        End Get
        Set(value As CQuotaPersona)
            DirectCast(Me.getCampo("Id_Quota"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>The person of the line; a line grouped per quota carries only its quota, whose person it is.</summary>
    Public Property LinkAnagrafica As CAnagrafica
        Get
            ' The directly linked person is tried first.
            Dim lAnagrafica As CAnagrafica = DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
            ' The quota's person is used only when no person is linked directly.
            If lAnagrafica Is Nothing AndAlso AssignedAndSet(Me.LinkQuotaPersona) Then lAnagrafica = Me.LinkQuotaPersona.LinkAnagrafica
            Return lAnagrafica
        End Get
        Set(value As CAnagrafica)
            ' Only Id_Anagrafica is written. Setting Nothing therefore does not clear the getter's
            ' result while a quota is linked: reading it back returns the quota's person.
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other Link properties, this reads and writes the element behind its linker field,
    ''' so the stored value is the linked element's id.
    ''' </summary>
    Public Property LinkUI As CUnitàImmobiliare
        Get
            Return DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CUnitàImmobiliare)
            DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Table, chapter and sub-account are independent links; the class does not require any of them
    ''' to be set or to agree with each other.
    ''' </summary>
    Public Property LinkTabella As CTabellaMillesimale
        Get
            Return DirectCast(Me.getCampo("Id_Tabella"), CPerLinkField).LinkedElement
        End Get
        Set(value As CTabellaMillesimale)
            DirectCast(Me.getCampo("Id_Tabella"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCapitolo As CCapitolo
        Get
            Return DirectCast(Me.getCampo("Id_Capitolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCapitolo)
            DirectCast(Me.getCampo("Id_Capitolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkSottocapitolo As CSottocapitolo
        Get
            Return DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSottocapitolo)
            DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The instalment link is stored and returned as it is; nothing in this class reads it.
    ''' </summary>
    Public Property LinkRata As CRata
        Get
            Return DirectCast(Me.getCampo("Id_Rata"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRata)
            DirectCast(Me.getCampo("Id_Rata"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Points back to the accounting entry detail line this allocation line comes from.
    ''' </summary>
    Public Property LinkRegistrazioneContabileDettaglio As CRegistrazioneContabile_Dettaglio
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_Contabile_Dettaglio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile_Dettaglio)
            DirectCast(Me.getCampo("Id_Registrazione_Contabile_Dettaglio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Description and formatted Importo joined by " - ", the same shape CRipartizioneGenerica
        ' uses.
        Return Txt_ConcatenaStringa(Me.Descrizione, FormattaValuta(Me.Importo, True), " - ")
    End Function
End Class
