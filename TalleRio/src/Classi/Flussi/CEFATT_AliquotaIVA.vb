''' <summary>
''' Un riepilogo IVA di una fattura elettronica: aliquota (o natura dell'esenzione), imponibile, imposta e scissione dei pagamenti.
''' </summary>
Public Class CEFATT_AliquotaIVA
    Inherits CVirtualElement

    ''' <summary>
    ''' Aliquota, Imponibile_Importo and Imposta are currency fields defaulting to 0. Natura_Codice
    ''' holds up to 10 characters. Split_Payment is stored as a string boolean defaulting to "N" and
    ''' read back through AsBoolean.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Aliquota", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Imponibile_Importo", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Imposta", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Natura_Codice", PerFieldType.ftString, 10, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Split_Payment", PerFieldType.ftStrBool, 1, False, True, "N")
    End Sub

    Public Property Aliquota As Decimal
        Get
            Return getCampo("Aliquota").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Aliquota").AsCurrency = value
        End Set
    End Property

    Public Property ImponibileImporto As Decimal
        Get
            Return getCampo("Imponibile_Importo").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Imponibile_Importo").AsCurrency = value
        End Set
    End Property

    Public Property Imposta As Decimal
        Get
            Return getCampo("Imposta").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Imposta").AsCurrency = value
        End Set
    End Property

    Public Property Natura_Codice As String
        Get
            Return getCampo("Natura_Codice").AsString
        End Get
        Set(value As String)
            getCampo("Natura_Codice").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the Split_Payment string field, whose default "N" is read back here as a Boolean.
    ''' </summary>
    Public Property SplitPayment As Boolean
        Get
            Return getCampo("Split_Payment").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Split_Payment").AsBoolean = value
        End Set
    End Property

End Class
