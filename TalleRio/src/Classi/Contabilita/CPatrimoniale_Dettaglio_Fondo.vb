''' <summary>A fund (an account of fund type) in the balance sheet, with its balance at the end date.</summary>
Public Class CPatrimoniale_Dettaglio_Fondo
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' Points to the fund's account; GetTestoRiferimento and the description read it.
            .CreaEAggiungiCampoLinker("Id_Fondo", PerFieldType.ftInteger, GetType(CContoCorrente))
            ' This class has no method that computes its two balances; CPatrimoniale_ContiCasse
            ' sums them by field name, and there a fund adds nothing to the fields it lacks.
            .CreaEAggiungiCampo("Saldo_Parziale", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Saldo_Finale", PerFieldType.ftCurrency, 0, False, True, 0)
        End With
    End Sub

    Public Property LinkFondo As CContoCorrente
        Get
            Return DirectCast(Me.getCampo("Id_Fondo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CContoCorrente)
            DirectCast(Me.getCampo("Id_Fondo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property SaldoParziale As Decimal
        Get
            Return Me.getCampo("Saldo_Parziale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Parziale").AsCurrency = value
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

    Public ReadOnly Property ImportoDopoFineParziale As Decimal
        Get
            ' Example: a partial balance of 400 and a final balance of 450 give 50 moved after the
            ' partial end date.
            Return Me.SaldoFinale - Me.SaldoParziale
        End Get
    End Property

    Public ReadOnly Property GetTestoRiferimento As String
        Get
            ' The text falls back in order: empty without a fund, then the fund's Descrizione,
            ' then its short description.
            If Not AssignedAndSet(Me.LinkFondo) Then Return ""
            If Me.LinkFondo.Descrizione <> "" Then Return Me.LinkFondo.Descrizione
            Return Me.LinkFondo.CreaDescrizioneBreve()
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Same "reference: amount" shape as the bank/cash detail.
        Return Txt_ConcatenaStringa(Me.GetTestoRiferimento, FormattaValuta(Me.SaldoFinale, True), ": ")
    End Function
End Class
