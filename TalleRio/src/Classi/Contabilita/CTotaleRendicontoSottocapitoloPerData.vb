''' <summary>The expense total of a sub-account over one period (a month with monthly statements).</summary>
Public Class CTotaleRendicontoSottocapitoloPerData
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' These totals are never stored. CSottocapitolo.TotaliImportiConsuntivo fills one per
            ' period: a single one, or one a month.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
            ' The "N" default leaves the flag off. TotaliImportiConsuntivo sets it on every total
            ' it builds, so only rows made elsewhere keep it off.
            .CreaEAggiungiCampo("Fine_Periodo", PerFieldType.ftStrBool, 1, False, True, "N")
        End With
    End Sub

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

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property FinePeriodo As Boolean
        Get
            Return Me.getCampo("Fine_Periodo").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Fine_Periodo").AsBoolean = value
        End Set
    End Property
End Class
