''' <summary>A late instalment with the interest it bears: balance, days late, rate and interest.</summary>
Public Class CInteressiDiMora_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' The constructor declares the stored fields: two integer-id links, to an instalment and to a
    ''' person's quota, and three numeric values that default to 0. The properties below reach each
    ''' field through the same string name, so renaming a field means changing both places.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Rata", PerFieldType.ftInteger, GetType(CRata))
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona))
            .CreaEAggiungiCampo("Saldo", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Giorni", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Interesse", PerFieldType.ftCurrency, 0, False, True, 0)
        End With
    End Sub

    Public Property LinkRata As CRata
        Get
            Return DirectCast(Me.getCampo("Id_Rata"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRata)
            DirectCast(Me.getCampo("Id_Rata"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkQuotaPersona As CQuotaPersona
        Get
            Return DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement
        End Get
        Set(value As CQuotaPersona)
            DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Saldo As Decimal
        Get
            Return Me.getCampo("Saldo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo").AsCurrency = value
        End Set
    End Property

    Public Property Giorni As Integer
        Get
            Return Me.getCampo("Giorni").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Giorni").AsInteger = value
        End Set
    End Property

    Public Property Interesse As Decimal
        Get
            Return Me.getCampo("Interesse").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Interesse").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' The text is built as "quota - instalment - N gg - interessi amount". Each link part is added
    ''' only when that link is set, and Txt_ConcatenaStringa joins the parts with " - ". The days
    ''' and interest part is always appended, whatever the links hold. For example, with no
    ''' instalment linked, 30 days and an interest of 12.50, the result is "quota - 30 gg -
    ''' interessi" followed by the formatted 12.50.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkQuotaPersona) Then lTesto = Me.LinkQuotaPersona.CreaDescrizioneBreve()
        If AssignedAndSet(Me.LinkRata) Then lTesto = Txt_ConcatenaStringa(lTesto, Me.LinkRata.CreaDescrizioneBreve(), " - ")
        Return lTesto & " - " & Me.Giorni & " gg - interessi " & FormattaValuta(Me.Interesse, True)
    End Function
End Class
