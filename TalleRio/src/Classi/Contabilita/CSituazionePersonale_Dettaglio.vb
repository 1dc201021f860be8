''' <summary>A payment in an owner's statement: a collection entry (summed per entry when grouped) with its person.</summary>
Public Class CSituazionePersonale_Dettaglio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' The entry link lets the row lead back to the collection entry it was built from.
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile))
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica))
            ' Data and Descrizione are copied from the entry when the row is built, and are not
            ' kept in step with later changes to it.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
            ' When payments are grouped, CSituazionePersonale.Versamenti adds each further line of
            ' the same entry here, so the amount is the total of that entry's lines for the
            ' quotas.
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

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is the date, then " - " and the amount formatted as currency.
        Return FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano) & " - " & FormattaValuta(Me.Importo, True)
    End Function
End Class
