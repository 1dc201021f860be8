''' <summary>
''' The owners' balances in the balance sheet: opening balances (credit and debit apart), closing
''' balances (what each quota still owes: positive a credit of the condominium, negative a debt),
''' the rounding of the closing balances, and one total per year.
''' </summary>
Public Class CPatrimoniale_QuotePersone

    Private fTotaliPerEsercizio As New CPerCollection(GetType(CPatrimoniale_TotalePerEsercizio))

    Public Sub New(ByVal pPatrimoniale As CPatrimoniale)
        Me.LinkPatrimoniale = pPatrimoniale
    End Sub

    Public Property LinkPatrimoniale As CPatrimoniale
    Public Property TotaleSaldiInizialiCredito As Decimal
    Public Property TotaleSaldiInizialiDebito As Decimal
    Public Property TotaleSaldiFinaliCredito As Decimal
    Public Property TotaleSaldiFinaliDebito As Decimal
    ''' <summary>The difference between the closing balances rounded to the cent one by one and their exact sum.</summary>
    Public Property Arrotondamento As Decimal

    Public ReadOnly Property TotaliPerEsercizio As CPerCollection
        Get
            Return fTotaliPerEsercizio
        End Get
    End Property

    Public ReadOnly Property SaldoIniziale As Decimal
        Get
            Return Me.TotaleSaldiInizialiCredito + Me.TotaleSaldiInizialiDebito
        End Get
    End Property

    Public ReadOnly Property SaldoFinale As Decimal
        Get
            Return Me.TotaleSaldiFinaliCredito + Me.TotaleSaldiFinaliDebito
        End Get
    End Property

    ''' <summary>
    ''' Sums the quotas of the years: opening balances, and closing balances (the stored one of a
    ''' closed year, the computed one of an open year).
    ''' </summary>
    Public Sub Calcola(ByVal pEsercizi As CPerCollection)
        fTotaliPerEsercizio.Clear()
        Me.TotaleSaldiInizialiCredito = 0
        Me.TotaleSaldiInizialiDebito = 0
        Me.TotaleSaldiFinaliCredito = 0
        Me.TotaleSaldiFinaliDebito = 0
        Me.Arrotondamento = 0
        For Each lEs As CEsercizio In pEsercizi
            Dim lTot As CPatrimoniale_TotalePerEsercizio = CPatrimoniale_TotalePerEsercizio.Trova(fTotaliPerEsercizio, lEs, Me)
            For Each lQP As CQuotaPersona In lEs.QuotePersona.Validi(True)
                If lQP.SaldoIniziale > 0 Then Me.TotaleSaldiInizialiCredito += lQP.SaldoIniziale Else Me.TotaleSaldiInizialiDebito += lQP.SaldoIniziale
                lTot.SaldoIniziale += lQP.SaldoIniziale
                Dim lSaldo As Decimal = If(lEs.Attivo, lQP.SaldoFinaleCalcolato(), lQP.SaldoFinale)
                Dim lArrotondato As Decimal = Math.Round(lSaldo, 2, MidpointRounding.AwayFromZero)
                Me.Arrotondamento += lArrotondato - lSaldo
                If lArrotondato > 0 Then Me.TotaleSaldiFinaliCredito += lArrotondato Else Me.TotaleSaldiFinaliDebito += lArrotondato
                lTot.AggiungiSaldoFinale(lArrotondato)
            Next
        Next
    End Sub

End Class
