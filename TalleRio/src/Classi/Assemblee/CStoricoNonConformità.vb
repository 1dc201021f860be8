''' <summary>Una non conformità rilevata su un bene comune, con la data in cui è stata risolta.</summary>
Public Class CStoricoNonConformità
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "StoricoNonConformita"
        Me.DescrizioneTabella = "Storico delle non conformità dei beni comuni"
        Me.NomeSingolo = "Non conformità"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Bene_Comune", PerFieldType.ftInteger, GetType(CBeneComune))
            ' The detection date starts as Today.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today, Nothing, "Data rilevazione")
            ' The state can be chosen only from the "TipiStatoNonConformità" catalog. No property
            ' of this class exposes it.
            .CreaEAggiungiCampoLinker("Id_Tipo_Stato", PerFieldType.ftInteger, GetType(CCatalogo), "Stato", 0, True, False, 0, "TipiStatoNonConformità")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione")
            ' The resolution date stays empty while the non-conformity is open. It is exposed as
            ' DataRisoluzione, although the column is Data_Soluzione.
            .CreaEAggiungiCampo("Data_Soluzione", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Risolta il")
        End With
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is the detection date, then the description, joined with " - ".
        Return Txt_ConcatenaStringa(FormattaData(Me.Data), Me.Descrizione, " - ")
    End Function

    Public Property LinkBeneComune As CBeneComune
        Get
            Return DirectCast(Me.getCampo("Id_Bene_Comune"), CPerLinkField).LinkedElement
        End Get
        Set(value As CBeneComune)
            DirectCast(Me.getCampo("Id_Bene_Comune"), CPerLinkField).LinkedElement = value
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

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its column, so searches for "Data_Soluzione" lead here.
    ''' </summary>
    Public Property DataRisoluzione As Date
        Get
            Return Me.getCampo("Data_Soluzione").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Soluzione").AsDateTime = value
        End Set
    End Property
End Class
