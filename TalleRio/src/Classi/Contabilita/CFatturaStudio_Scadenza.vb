''' <summary>A payment due date of a studio invoice.</summary>
Public Class CFatturaStudio_Scadenza
    Inherits CPerElement

    ''' <summary>
    ''' Sets the table, display names and sequence name ("SeqFattureStudio"-style, from
    ''' NomeTabella), then registers the link to the invoice, the due date and the amount.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Scadenze delle fatture di studio"
        NomeTabella = "FattureStudioScadenze"
        NomeSingolo = "Scadenza fattura di studio"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Fattura", PerFieldType.ftInteger, GetType(CFatturaStudio), "Fattura", 0, False, False, 0, "", Nothing)
            ' The due date defaults to today; the invoice's Scadenze set is ordered by this field.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today.Date, Nothing, "", Nothing, "")
            ' The amount defaults to 0, and nothing in these classes checks that the due amounts
            ' add up to the invoice's Totale.
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkFattura As CFatturaStudio
        Get
            Return DirectCast(Me.getCampo("Id_Fattura"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFatturaStudio)
            DirectCast(Me.getCampo("Id_Fattura"), CPerLinkField).LinkedElement = value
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

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The due date in Italian format, " - ", then the amount in currency format.
        Return FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano) & " - " & FormattaValuta(Me.Importo, True)
    End Function
End Class
