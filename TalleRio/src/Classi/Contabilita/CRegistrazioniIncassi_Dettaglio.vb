''' <summary>A row of the collections list: a collection entry with its person, year and amount.</summary>
Public Class CRegistrazioniIncassi_Dettaglio
    Inherits CMiniBase_Dettaglio

    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' Id_Padre links the row to its CRegistrazioniIncassi, matching the join declared
            ' there on that element's Id.
            .CreaEAggiungiCampoLinker("Id_Padre", PerFieldType.ftInteger, GetType(CRegistrazioniIncassi))
            ' The field names match the columns and aliases of the CaricaDettagli query, so a row
            ' fills straight from the query result.
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile))
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica))
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio))
            .CreaEAggiungiCampo("Numero", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            ' The three text fields are declared with length -1, unlike the fixed lengths used for
            ' the payment's columns.
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Ragione_Sociale", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Nome_Esercizio", PerFieldType.ftString, -1, False, True, "")
            ' The amount is the entry's own importo column as read by the query.
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
        End With
    End Sub

    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Numero As Integer
        Get
            Return Me.getCampo("Numero").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Numero").AsInteger = value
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

    Public Property RagioneSociale As String
        Get
            Return Me.getCampo("Ragione_Sociale").AsString
        End Get
        Set(value As String)
            Me.getCampo("Ragione_Sociale").AsString = value
        End Set
    End Property

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The text is "date - name - description - amount". For example, a person "Rossi" with the
        ' description "Quota" gives the date, then "Rossi - Quota", then the formatted amount.
        Return FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano) & " - " & Txt_ConcatenaStringa(Me.RagioneSociale, Me.Descrizione, " - ") & " - " & FormattaValuta(Me.Importo, True)
    End Function
End Class
