''' <summary>
''' Un versamento F24 di ritenute fatto dal CAF: codice tributo, mese e anno di riferimento, importo e data.
''' </summary>
Public Class CFattureTelematiche_CAF_PagamentiF24_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' Each field is created with its default value: an empty tribute code, month and year set to
    ''' 0, an amount of 0 and a "null" payment date.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Codice_Tributo", PerFieldType.ftString, 10, False, True, "")
        ' The month and year of reference are two separate integers. Both are 0 until set, and
        ' nothing here checks that the month lies between 1 and 12.
        ElencoCampi.CreaEAggiungiCampo("Mese_Riferimento", PerFieldType.ftInteger, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Anno_Riferimento", PerFieldType.ftInteger, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
        ' The date column defaults to "null" rather than to a date, so a payment that has not been
        ' dated yet stores no date.
        ElencoCampi.CreaEAggiungiCampo("Data_Versamento", PerFieldType.ftDateTime, 0, False, True, "null")
    End Sub

    ''' <summary>
    ''' Like every property in this class, it reads and writes the field of the same name through
    ''' getCampo. The value lives in the field list, not in a private variable.
    ''' </summary>
    Public Property CodiceTributo As String
        Get
            Return getCampo("Codice_Tributo").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Tributo").AsString = value
        End Set
    End Property

    Public Property MeseRiferimento As Integer
        Get
            Return getCampo("Mese_Riferimento").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Mese_Riferimento").AsInteger = value
        End Set
    End Property

    Public Property AnnoRiferimento As Integer
        Get
            Return getCampo("Anno_Riferimento").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno_Riferimento").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' The amount is kept in a currency field and exposed as a Decimal.
    ''' </summary>
    Public Property Importo As Decimal
        Get
            Return getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property DataVersamento As Date
        Get
            Return getCampo("Data_Versamento").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Versamento").AsDateTime = value
        End Set
    End Property

End Class
