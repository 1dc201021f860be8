''' <summary>
''' A period with its yearly legal interest rate, used for the interest of late F24 payments
''' (ravvedimento): interest is counted day by day with the rate of each period.
''' </summary>
Public Class CRangeDateInteresseF24
    Public Property DataInizio As Date
    Public Property DataFine As Date
    ''' <summary>Yearly rate in percent (e.g. 2.5).</summary>
    Public Property Percentuale As Decimal

    Public Sub New()
    End Sub

    Public Sub New(ByVal pDataInizio As Date, ByVal pDataFine As Date, ByVal pPercentuale As Decimal)
        DataInizio = pDataInizio
        DataFine = pDataFine
        Percentuale = pPercentuale
    End Sub

    Public Function Contiene(ByVal pData As Date) As Boolean
        Return pData.Date >= DataInizio.Date AndAlso pData.Date <= DataFine.Date
    End Function

    ''' <summary>
    ''' Interest on pImporto for the days from the day after pScadenza to pPagamento that fall in
    ''' this period (365-day year).
    ''' </summary>
    Public Function CalcolaInteressi(ByVal pImporto As Decimal, ByVal pScadenza As Date, ByVal pPagamento As Date) As Decimal
        Dim lDal As Date = pScadenza.Date.AddDays(1)
        If DataInizio.Date > lDal Then lDal = DataInizio.Date
        Dim lAl As Date = pPagamento.Date
        If DataFine.Date < lAl Then lAl = DataFine.Date
        If lAl < lDal Then Return 0
        Dim lGiorni As Integer = CInt((lAl - lDal).TotalDays) + 1
        Return pImporto * Percentuale / 100D * lGiorni / 365D
    End Function

    ''' <summary>
    ''' Interest on a late payment over all the periods, rounded to the cent.
    ''' </summary>
    Public Shared Function CalcolaInteressi(ByVal pPeriodi As List(Of CRangeDateInteresseF24), ByVal pImporto As Decimal, ByVal pScadenza As Date, ByVal pPagamento As Date) As Decimal
        Dim lRit As Decimal = 0
        If pPeriodi Is Nothing Then Return 0
        For Each lPeriodo In pPeriodi
            lRit += lPeriodo.CalcolaInteressi(pImporto, pScadenza, pPagamento)
        Next
        Return Math.Round(lRit, 2, MidpointRounding.AwayFromZero)
    End Function
End Class
