''' <summary>A budget line of a sub-account: a description and an amount making up its budget.</summary>
Public Class CSottocapitoloDettaglioPreventivo
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Dettagli del preventivo dei sottocapitoli"
        NomeTabella = "SottocapitoliDettagliPreventivo"
        NomeSingolo = "Dettaglio preventivo"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            ' CSottocapitolo.DoLoadDetails loads these rows as "Dettagli preventivo" by joining
            ' this column to the sub-account's Id.
            .CreaEAggiungiCampoLinker("Id_Sottocapitolo", PerFieldType.ftInteger, GetType(CSottocapitolo), "Sottocapitolo", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkSottocapitolo As CSottocapitolo
        Get
            Return DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSottocapitolo)
            DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement = value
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

    Public Property Importo As Decimal
        Get
            ' The stored currency value is exposed as Decimal in both directions.
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is the description and the amount, formatted as currency, joined
        ' by " - ". It identifies the line in lists of the sub-account's budget.
        Return Txt_ConcatenaStringa(Me.Descrizione, FormattaValuta(Me.Importo, True), " - ")
    End Function
End Class
