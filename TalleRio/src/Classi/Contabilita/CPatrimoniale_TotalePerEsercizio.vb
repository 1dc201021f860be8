''' <summary>
''' One year's part of a balance-sheet item (CPatrimoniale): its opening and closing balance, the
''' closing balance split into its negative and positive parts, and what it refers to
''' (LinkCollegatoA: an account, a fund, the residuals...).
''' </summary>
Public Class CPatrimoniale_TotalePerEsercizio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio))
            .CreaEAggiungiCampo("Saldo_Iniziale", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Saldo_Finale", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Saldo_Finale_Negativo", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Saldo_Finale_Positivo", PerFieldType.ftCurrency, 0, False, True, 0)
        End With
    End Sub

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property SaldoIniziale As Decimal
        Get
            Return Me.getCampo("Saldo_Iniziale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Iniziale").AsCurrency = value
        End Set
    End Property

    Public Property SaldoFinale As Decimal
        Get
            Return Me.getCampo("Saldo_Finale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Finale").AsCurrency = value
        End Set
    End Property

    Public Property SaldoFinale_Negativo As Decimal
        Get
            Return Me.getCampo("Saldo_Finale_Negativo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Finale_Negativo").AsCurrency = value
        End Set
    End Property

    Public Property SaldoFinale_Positivo As Decimal
        Get
            Return Me.getCampo("Saldo_Finale_Positivo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Finale_Positivo").AsCurrency = value
        End Set
    End Property

    ''' <summary>What the total refers to (an account bridge, a balance-sheet detail or item).</summary>
    Public Property LinkCollegatoA As Object

    ''' <summary>Adds pImporto to the closing balance and to its negative or positive part.</summary>
    Public Sub AggiungiSaldoFinale(ByVal pImporto As Decimal)
        Me.SaldoFinale += pImporto
        If pImporto < 0 Then Me.SaldoFinale_Negativo += pImporto Else Me.SaldoFinale_Positivo += pImporto
    End Sub

    ''' <summary>The total of pEsercizio/pCollegatoA in pTotali, added when missing.</summary>
    Public Shared Function Trova(ByVal pTotali As CPerCollection, ByVal pEsercizio As CEsercizio, ByVal pCollegatoA As Object) As CPatrimoniale_TotalePerEsercizio
        For Each lTot As CPatrimoniale_TotalePerEsercizio In pTotali
            If lTot.LinkEsercizio.Id = pEsercizio.Id AndAlso lTot.LinkCollegatoA Is pCollegatoA Then Return lTot
        Next
        Dim lNuovo As New CPatrimoniale_TotalePerEsercizio
        lNuovo.LinkEsercizio = pEsercizio
        lNuovo.LinkCollegatoA = pCollegatoA
        pTotali.AggiungiNuovo(lNuovo, -1, Nothing, True, Nothing, True)
        Return lNuovo
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkEsercizio) Then lTesto = Me.LinkEsercizio.Nome
        Return Txt_ConcatenaStringa(lTesto, FormattaValuta(Me.SaldoFinale, True), ": ")
    End Function
End Class
