''' <summary>The instalments of an owner's statement that belong to one group of instalments, by date.</summary>
Public Class CSituazionePersonale_Dettaglio_RatePerGruppoRate
    Inherits CVirtualElement

    Private fRate As CPerCollection

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Gruppo_Rate", PerFieldType.ftInteger, GetType(CGruppoRate))
        fRate = New CPerCollection(GetType(CRata))
    End Sub

    Public Property LinkGruppoRate As CGruppoRate
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate)
            DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Rate As CPerCollection
        Get
            Return fRate
        End Get
    End Property

    ''' <summary>
    ''' The instalments, taken in date order from the first still due, whose balances add up to
    ''' pImporto within pTolleranza; an empty collection when no such run exists.
    ''' </summary>
    Public Function GetRatePerIncassareQuestoImporto(ByVal pImporto As Decimal, ByVal pTolleranza As Decimal) As CPerCollection
        Dim lRisultato As New CPerCollection(GetType(CRata))
        Dim lSomma As Decimal = 0
        For Each lRata As CRata In fRate
            If lRata.SaldoRata = 0 Then Continue For
            lRisultato.AggiungiNuovo(lRata, -1, Nothing, True, Nothing, True)
            lSomma += lRata.SaldoRata
            If Math.Abs(lSomma - pImporto) <= pTolleranza Then Return lRisultato
            If lSomma > pImporto + pTolleranza Then Exit For
        Next
        Return New CPerCollection(GetType(CRata))
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(Me.LinkGruppoRate) Then Return Me.LinkGruppoRate.CreaDescrizioneBreve()
        Return ""
    End Function
End Class
