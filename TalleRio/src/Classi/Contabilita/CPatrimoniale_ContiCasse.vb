''' <summary>
''' A group of accounts of the balance sheet (the banks and post offices, or the cash desks, or the
''' funds): one detail per account with their totals, and one total per year.
''' </summary>
Public Class CPatrimoniale_ContiCasse

    ''' <summary>
    ''' Typed as CVirtualElement so that it can hold bank/cash details and fund details alike; Somma
    ''' reads them only through getCampo by field name.
    ''' </summary>
    Private fDettagli As New CPerCollection(GetType(CVirtualElement))
    Private fTotaliPerEsercizio As New CPerCollection(GetType(CPatrimoniale_TotalePerEsercizio))

    Public Sub New(ByVal pPatrimoniale As CPatrimoniale)
        Me.LinkPatrimoniale = pPatrimoniale
    End Sub

    Public Property LinkPatrimoniale As CPatrimoniale

    ''' <summary>CPatrimoniale_Dettaglio_BancaCassa for banks and cash desks, CPatrimoniale_Dettaglio_Fondo for funds.</summary>
    Public ReadOnly Property Dettagli As CPerCollection
        Get
            Return fDettagli
        End Get
    End Property

    Public ReadOnly Property TotaliPerEsercizio As CPerCollection
        Get
            Return fTotaliPerEsercizio
        End Get
    End Property

    ''' <summary>
    ''' After this call every summed property returns 0, because Somma finds no details.
    ''' </summary>
    Public Sub Svuota()
        fDettagli.Clear()
        fTotaliPerEsercizio.Clear()
    End Sub

    ''' <summary>
    ''' Adds up the currency field named pCampo over all details; a detail for which getCampo gives
    ''' Nothing adds nothing, and with no details the result is 0.
    ''' </summary>
    Private Function Somma(ByVal pCampo As String) As Decimal
        Dim lTotale As Decimal = 0
        For Each lDett As CPerElement In fDettagli
            Dim lCampo As CField = lDett.getCampo(pCampo)
            If lCampo IsNot Nothing Then lTotale += lCampo.AsCurrency
        Next
        Return lTotale
    End Function

    Public ReadOnly Property SaldoIniziale As Decimal
        Get
            Return Somma("Saldo_Iniziale")
        End Get
    End Property

    Public ReadOnly Property TotaleVersamenti As Decimal
        Get
            Return Somma("Totale_Versamenti")
        End Get
    End Property

    Public ReadOnly Property TotaleEntrateDiverse As Decimal
        Get
            Return Somma("Totale_Entrate_Diverse")
        End Get
    End Property

    Public ReadOnly Property TotaleSpeseAttuali As Decimal
        Get
            Return Somma("Totale_Spese_Attuali")
        End Get
    End Property

    Public ReadOnly Property TotaleSpesePrecedenti As Decimal
        Get
            Return Somma("Totale_Spese_Precedenti")
        End Get
    End Property

    Public ReadOnly Property TotaleUsciteDiverse As Decimal
        Get
            Return Somma("Totale_Uscite_Diverse")
        End Get
    End Property

    Public ReadOnly Property SaldoParziale As Decimal
        Get
            Return Somma("Saldo_Parziale")
        End Get
    End Property

    Public ReadOnly Property SaldoFinale As Decimal
        Get
            Return Somma("Saldo_Finale")
        End Get
    End Property

    ''' <summary>
    ''' Subtraction distributes over the sums, so this equals the sum of each detail's own
    ''' difference: details with 100/80 and 50/50 give 150 - 130 = 20.
    ''' </summary>
    Public ReadOnly Property ImportoDopoFineParziale As Decimal
        Get
            Return Me.SaldoFinale - Me.SaldoParziale
        End Get
    End Property

End Class
