''' <summary>
''' One credit a condominium can offset in the F24 forms being created: its year and tax code
''' (6782 credit of the 770, 1628 withholding paid in excess), the starting amount and what the
''' forms offset.
''' </summary>
Public Class CCreaF24_Compensazioni_Dettaglio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' The year of the credit appears after the description in CreaDescrizioneBreve.
            .CreaEAggiungiCampo("Anno", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Anno", Nothing, "")
            ' The tax code is picked from the catalogue "CodiciTributoF24". Its Valore alone
            ' chooses the description in GetDescrizioneCredito.
            .CreaEAggiungiCampoLinker("Id_Tributo", PerFieldType.ftInteger, GetType(CCatalogo), "Codice tributo", 0, True, False, 0, "CodiciTributoF24", Nothing)
            ' The credit available at the start; Residuo subtracts the offset amount from it.
            .CreaEAggiungiCampo("Importo_Iniziale", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Credito", Nothing, "")
            ' What the forms have offset so far; raising it lowers Residuo by the same amount.
            .CreaEAggiungiCampo("Importo_Compensato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Compensato", Nothing, "")
        End With
    End Sub

    Public Property Anno As Integer
        Get
            Return Me.getCampo("Anno").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Anno").AsInteger = value
        End Set
    End Property

    Public Property LinkTributo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tributo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tributo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property ImportoIniziale As Decimal
        Get
            Return Me.getCampo("Importo_Iniziale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Iniziale").AsCurrency = value
        End Set
    End Property

    Public Property ImportoCompensato As Decimal
        Get
            Return Me.getCampo("Importo_Compensato").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Compensato").AsCurrency = value
        End Set
    End Property

    ''' <summary>Credit still to offset.</summary>
    Public ReadOnly Property Residuo As Decimal
        Get
            ' No lower bound is applied. A credit of 1000.00 with 350.00 offset leaves 650.00, and
            ' an offset above the credit gives a negative value.
            Return ImportoIniziale - ImportoCompensato
        End Get
    End Property

    Public Function GetDescrizioneCredito() As String
        Dim lCodice As String = ""
        ' Without a tax code lCodice stays empty, so the Case Else branch gives "Credito".
        If AssignedAndSet(LinkTributo) Then lCodice = LinkTributo.Valore
        ' Only the exact Valore strings "6782" and "1628" get a specific text; any other code gets
        ' the generic one.
        Select Case lCodice
            Case "6782"
                Return "Credito del modello 770"
            Case "1628"
                Return "Credito da versamenti di ritenute in eccesso"
            Case Else
                Return "Credito"
        End Select
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' A code-6782 credit with Anno Y and Residuo 650 gives "Credito del modello 770 Y: "
        ' followed by 650 as formatted by FormattaValuta, so the list shows what is still left to
        ' offset.
        Return GetDescrizioneCredito() & " " & Anno & ": " & FormattaValuta(Residuo, True)
    End Function
End Class
