''' <summary>A line of a studio invoice: description, amount and VAT rate (with the nature code when exempt).</summary>
Public Class CFatturaStudio_Dettaglio
    Inherits CPerElement

    ''' <summary>
    ''' Percentuale_IVA defaults to 22, and Fuori_Campo_IVA is a string-stored flag defaulting to
    ''' "N". Natura is the text GetAliquoteIVA groups by, while the exemption nature linker beside
    ''' it has no property in this class.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Dettagli delle fatture di studio"
        NomeTabella = "FattureStudioDettagli"
        NomeSingolo = "Dettaglio fattura di studio"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Fattura", PerFieldType.ftInteger, GetType(CFatturaStudio), "Fattura", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Percentuale_IVA", PerFieldType.ftDouble, 0, False, True, 22, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Natura", PerFieldType.ftString, 10, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Fuori_Campo_IVA", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Natura_Esenzione_IVA", PerFieldType.ftInteger, GetType(CCatalogo), "Natura esenzione IVA", 0, True, False, 0, "NaturaEsenzioneIVA", Nothing)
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

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' The line's taxable amount. For an out-of-scope line it adds to the invoice's Totale only.
    ''' </summary>
    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property PercentualeIVA As Double
        Get
            Return Me.getCampo("Percentuale_IVA").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Percentuale_IVA").AsDouble = value
        End Set
    End Property

    Public Property Natura As String
        Get
            Return Me.getCampo("Natura").AsString
        End Get
        Set(value As String)
            Me.getCampo("Natura").AsString = value
        End Set
    End Property

    ''' <summary>A line out of the scope of VAT: it bears no VAT and is not taxable.</summary>
    Public Property FuoriCampoIVA As Boolean
        Get
            Return Me.getCampo("Fuori_Campo_IVA").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Fuori_Campo_IVA").AsBoolean = value
        End Set
    End Property

    ''' <summary>The VAT of the line, to the cent (none out of the scope of VAT).</summary>
    Public Function GetIVA() As Decimal
        ' Out-of-scope lines bear no VAT whatever their rate.
        If Me.FuoriCampoIVA Then Return 0
        ' The rate is converted to Decimal and the result rounded to cents, halves away from zero:
        ' 99.95 at 22% gives 21.989, so 21.99, and 10.25 at 10% gives 1.025, so 1.03.
        Return Math.Round(Me.Importo * CDec(Me.PercentualeIVA) / 100, 2, MidpointRounding.AwayFromZero)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Joins the description and the formatted amount with " - ".
        Return Txt_ConcatenaStringa(Me.Descrizione, FormattaValuta(Me.Importo, True), " - ")
    End Function
End Class
