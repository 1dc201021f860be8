''' <summary>
''' One amount waiting to be allocated by a CRipartizioni: by the millesimal table over the period, or
''' all to one person (LinkQuotaPersona) for a personal charge.
''' </summary>
Public Class CRipartizione_DaRipartire
    Inherits CVirtualElement

    ''' <summary>
    ''' Registers the stored fields with their defaults: Importo 0, both dates Date.MinValue,
    ''' Descrizione empty and Fine_Periodo "N". Date.MinValue counts as "not given", and
    ''' CRipartizioni.CalcolaQuoteDaMillesimi replaces it with the start or end of the table's year.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
            ' The millesimal table is used only when Id_Quota_Persona is not set.
            ' RipartisciImporto checks the quota first, so a line with both goes whole to the
            ' quota.
            .CreaEAggiungiCampoLinker("Id_Tabella_Millesimale", PerFieldType.ftInteger, GetType(CTabellaMillesimale))
            ' Dates before year 1900, or before the year's start, become the year's start when the
            ' amount is split.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            ' Dates after year 9000, or after the year's end, become the year's end. Unless
            ' IncludiMillesimiAllaData is set, this clamped end is also the date the millesimi are
            ' read at.
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
            ' Links to a CTabellaMillesimale like Id_Tabella_Millesimale.
            ' CRipartizioniGeneriche.Ripartisci passes the same table for both.
            .CreaEAggiungiCampoLinker("Id_Tabella_Gruppo", PerFieldType.ftInteger, GetType(CTabellaMillesimale))
            .CreaEAggiungiCampoLinker("Id_Capitolo", PerFieldType.ftInteger, GetType(CCapitolo))
            .CreaEAggiungiCampoLinker("Id_Sottocapitolo", PerFieldType.ftInteger, GetType(CSottocapitolo))
            ' When set, the whole amount becomes one share for this quota, and the unit is taken
            ' from the quota's LinkUI.
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona))
            ' Stored as a one-character string flag. When true, CRipartizioni.Ripartisci splits
            ' the line even if Importo is zero and PermettiImportiNulli is off.
            .CreaEAggiungiCampo("Fine_Periodo", PerFieldType.ftStrBool, 1, False, True, "N")
        End With
    End Sub

    ''' <summary>
    ''' Kept as Decimal. AggiungiImportoDaRipartire converts its Double argument with CDec, and the
    ''' cent rounding happens only later, in ArrotondaAlCentesimo.
    ''' </summary>
    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property LinkTabellaMillesimale As CTabellaMillesimale
        Get
            Return DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CTabellaMillesimale)
            DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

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

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property LinkTabellaGruppo As CTabellaMillesimale
        Get
            Return DirectCast(Me.getCampo("Id_Tabella_Gruppo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CTabellaMillesimale)
            DirectCast(Me.getCampo("Id_Tabella_Gruppo"), CPerLinkField).LinkedElement = value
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
    ''' When set, this quota is checked before the millesimal table in RipartisciImporto.
    ''' </summary>
    Public Property LinkQuotaPersona As CQuotaPersona
        Get
            Return DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement
        End Get
        Set(value As CQuotaPersona)
            DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Only changes whether a zero amount is still split; non-zero amounts are split either way.
    ''' </summary>
    Public Property FinePeriodo As Boolean
        Get
            Return Me.getCampo("Fine_Periodo").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Fine_Periodo").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the description and the formatted amount with " - ", e.g. Descrizione "Acqua" and
    ''' Importo 12.5 give the description, " - " and the currency text of 12.5.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(Me.Descrizione, FormattaValuta(Me.Importo, True), " - ")
    End Function
End Class
