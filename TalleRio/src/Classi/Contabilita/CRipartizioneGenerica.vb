''' <summary>
''' An amount of a generic allocation: split by a millesimal table over a period, or all to one
''' person (LinkAnagrafica, on that person's quotas in the table's year).
''' </summary>
Public Class CRipartizioneGenerica
    Inherits CMiniBase_Dettaglio

    ''' <summary>
    ''' Id_Padre ties the amount to its CRipartizioniGeneriche container. The table and person
    ''' linkers also carry the captions "Tabella millesimale" and "Nominativo" and two further
    ''' arguments, which are passed to CreaEAggiungiCampoLinker as they are.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Padre", PerFieldType.ftInteger, GetType(CRipartizioniGeneriche))
            .CreaEAggiungiCampoLinker("Id_Tabella_Millesimale", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "Tabella millesimale", 0, True)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
            ' Both ends of the period default to Date.MinValue; the class itself does not check
            ' that Data_Inizio precedes Data_Fine.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
    End Sub

    ''' <summary>
    ''' The table and the single person are separate links, and nothing here prevents both, or
    ''' neither, from being set.
    ''' </summary>
    Public Property LinkTabellaMillesimale As CTabellaMillesimale
        Get
            Return DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CTabellaMillesimale)
            DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            ' Reads only its own field; unlike CRipartizione.LinkAnagrafica there is no fallback
            ' through a quota.
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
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

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Descrizione and formatted Importo joined by " - ".
        Return Txt_ConcatenaStringa(Me.Descrizione, FormattaValuta(Me.Importo, True), " - ")
    End Function
End Class
