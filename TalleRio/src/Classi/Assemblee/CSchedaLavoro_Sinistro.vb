''' <summary>Un sinistro denunciato per una scheda lavoro, sulla polizza del condominio.</summary>
Public Class CSchedaLavoro_Sinistro
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "SchedeLavoriSinistri"
        Me.DescrizioneTabella = "Sinistri delle schede lavori"
        Me.NomeSingolo = "Sinistro"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Scheda_Lavoro", PerFieldType.ftInteger, GetType(CSchedaLavoro))
            ' The claim is linked to the condominium's policy. No rule in this class checks that
            ' the policy belongs to the work order's condominium.
            .CreaEAggiungiCampoLinker("Id_Polizza", PerFieldType.ftInteger, GetType(CPolizza), "Polizza", 0, True)
            ' The claim number is a string limited to 50 characters.
            .CreaEAggiungiCampo("Numero_Sinistro", PerFieldType.ftString, 50, False, True, "", Nothing, "Numero sinistro")
            .CreaEAggiungiCampo("Data_Denuncia", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Data denuncia")
            ' The column is labelled "Danneggiato" for the user, while the property that exposes
            ' it is LinkNominativoEsterno.
            .CreaEAggiungiCampoLinker("Id_Nominativo_Esterno", PerFieldType.ftInteger, GetType(CAnagrafica), "Danneggiato", 0, True)
            ' The paid-out amount is a currency field that starts at 0 rather than empty.
            .CreaEAggiungiCampo("Importo_Liquidato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo liquidato")
            .CreaEAggiungiCampo("Note", PerFieldType.ftString, -1, False, True, "", Nothing, "Note")
        End With
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is the claim number, then the formatted report date, joined with "
        ' - ".
        Return Txt_ConcatenaStringa(Me.NumeroSinistro, FormattaData(Me.DataDenuncia), " - ")
    End Function

    Public Property LinkSchedaLavoro As CSchedaLavoro
        Get
            Return DirectCast(Me.getCampo("Id_Scheda_Lavoro"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSchedaLavoro)
            DirectCast(Me.getCampo("Id_Scheda_Lavoro"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkPolizza As CPolizza
        Get
            Return DirectCast(Me.getCampo("Id_Polizza"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPolizza)
            DirectCast(Me.getCampo("Id_Polizza"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkNominativoEsterno As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Nominativo_Esterno"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Nominativo_Esterno"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property NumeroSinistro As String
        Get
            Return Me.getCampo("Numero_Sinistro").AsString
        End Get
        Set(value As String)
            Me.getCampo("Numero_Sinistro").AsString = value
        End Set
    End Property

    Public Property DataDenuncia As Date
        Get
            Return Me.getCampo("Data_Denuncia").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Denuncia").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Currency is read and written as Decimal through AsCurrency.
    ''' </summary>
    Public Property ImportoLiquidato As Decimal
        Get
            Return Me.getCampo("Importo_Liquidato").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Liquidato").AsCurrency = value
        End Set
    End Property

    Public Property Note As String
        Get
            Return Me.getCampo("Note").AsString
        End Get
        Set(value As String)
            Me.getCampo("Note").AsString = value
        End Set
    End Property
End Class
