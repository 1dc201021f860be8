''' <summary>A row of the attachments search: an attachment found.</summary>
Public Class CAllegati_Dettaglio
    Inherits CMiniBase_Dettaglio

    ''' <summary>
    ''' The field names match the columns aliased in CAllegati.Ricerca's query, so each loaded row
    ''' fills them; Id_Padre ties the row to its search.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Padre", PerFieldType.ftInteger, GetType(CAllegati))
            .CreaEAggiungiCampoLinker("Id_Allegato", PerFieldType.ftInteger, GetType(CAllegato))
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
    End Sub

    ''' <summary>
    ''' May be unassigned; CAllegati.Postalizza skips such rows.
    ''' </summary>
    Public Property LinkAllegato As CAllegato
        Get
            Return DirectCast(Me.getCampo("Id_Allegato"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAllegato)
            DirectCast(Me.getCampo("Id_Allegato"), CPerLinkField).LinkedElement = value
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

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The row reads as its date followed by its description, joined by " - ", the same shape as
    ''' CAllegato's short description.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano), Me.Descrizione, " - ")
    End Function
End Class
