''' <summary>
''' Una riga (dettaglio) di una fattura telematica: descrizione, importo imponibile, aliquota IVA o natura dell'esenzione, periodo di fornitura, soggezione a ritenuta.
''' </summary>
Public Class CFattureTelematiche_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' Every line points back to its telematic invoice through Id_Fattura_Telematica. Its IVA is
    ''' either a rate or, for exempt lines, a nature chosen from the NaturaEsenzioneIVA catalog.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fattura_Telematica", PerFieldType.ftInteger, GetType(CFattureTelematiche_Fattura), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
        ' The rate is stored as a fraction, not a percentage. The electronic invoice reader
        ' divides AliquotaIVA by 100, so 22 in the XML is stored as 0,22.
        ElencoCampi.CreaEAggiungiCampo("Aliquota_IVA", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Natura_Esenzione_IVA", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "NaturaEsenzioneIVA")
        ElencoCampi.CreaEAggiungiCampo("Periodo_Inizio", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Periodo_Fine", PerFieldType.ftDateTime, 0, False, True, "null")
        ' The value is stored as a one-character string that defaults to "N", so a new line is not
        ' subject to withholding until it is set.
        ElencoCampi.CreaEAggiungiCampo("Soggetto_Ritenuta", PerFieldType.ftStrBool, 1, False, True, "N")
    End Sub

    Public Property LinkFattura As CFattureTelematiche_Fattura
        Get
            Return getCampo("Id_Fattura_Telematica").LinkedElement
        End Get
        Set(value As CFattureTelematiche_Fattura)
            getCampo("Id_Fattura_Telematica").LinkedElement = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' The taxable amount is already multiplied by the invoice's Moltiplicatore. For a simplified
    ''' invoice the tax is taken out: 122 at 22% with no Imposta gives 122 - 122/1,22 = 22 of tax,
    ''' so the amount is 100.
    ''' </summary>
    Public Property Importo As Decimal
        Get
            Return getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property AliquotaIVA As Decimal
        Get
            Return getCampo("Aliquota_IVA").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Aliquota_IVA").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' This is Nothing when the XML line carries no Natura code.
    ''' </summary>
    Public Property LinkNaturaEsenzioneIVA As CCatalogo
        Get
            Return getCampo("Id_Natura_Esenzione_IVA").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Natura_Esenzione_IVA").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The invoice reader stores Date.MinValue when the XML date is missing or not in yyyy-MM-dd
    ''' form, so MinValue here means no period.
    ''' </summary>
    Public Property PeriodoInizio As Date
        Get
            Return getCampo("Periodo_Inizio").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Periodo_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property PeriodoFine As Date
        Get
            Return getCampo("Periodo_Fine").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Periodo_Fine").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' This is True only when the XML element Ritenuta reads SI, in any letter case, and it is
    ''' always False on simplified lines. AssegnaImportoNonSoggettoRA_MaSoggettoIVA adds up the
    ''' taxable lines where this is False.
    ''' </summary>
    Public Property SoggettoRitenuta As Boolean
        Get
            Return getCampo("Soggetto_Ritenuta").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Soggetto_Ritenuta").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' The short text of the line is the description and the formatted amount, joined by " - ".
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(Descrizione, FormattaValuta(Importo, True), " - ")
    End Function

End Class
