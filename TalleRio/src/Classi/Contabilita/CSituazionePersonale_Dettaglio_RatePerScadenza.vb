''' <summary>The instalments of an owner's statement that fall on one due date (same code and date).</summary>
Public Class CSituazionePersonale_Dettaglio_RatePerScadenza
    Inherits CVirtualElement

    ''' <summary>
    ''' Holds CRata items only; it is created once in the constructor and never replaced, so what
    ''' callers add through Rate is what GetSaldo sums.
    ''' </summary>
    Private fRate As CPerCollection

    Public Sub New()
        MyBase.New()
        With ElencoCampi
            .CreaEAggiungiCampo("Codice", PerFieldType.ftString, -1, False, True, "")
            ' Both fields live only in memory, as with any CVirtualElement; an unset Data reads
            ' back as its default Date.MinValue.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
        fRate = New CPerCollection(GetType(CRata))
    End Sub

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

    Public ReadOnly Property Rate As CPerCollection
        Get
            Return fRate
        End Get
    End Property

    ''' <summary>What is still due on the instalments of the due date.</summary>
    Public Function GetSaldo() As Decimal
        ' Adds each instalment's SaldoRata, so an empty collection gives 0. For example,
        ' instalments with balances 100 and 50.25 give 150.25.
        Dim lTotale As Decimal = 0
        For Each lRata As CRata In fRate
            lTotale += lRata.SaldoRata
        Next
        Return lTotale
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The result is the code and the date in Italian format joined by " - ", which identifies
        ' the due date in lists.
        Return Me.Codice & " - " & FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
