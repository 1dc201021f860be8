''' <summary>Una riga dell'agenda (CMSAgenda.Dettagli): la scadenza e i dati da mostrare.</summary>
Public Class CMSAgenda_VirtualDettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' This is a virtual row with no table of its own. Apart from the link to the saved deadline,
    ''' its fields hold display copies such as the type text and the condominium code and name.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.NomeSingolo = "Scadenza"
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Elemento_Agenda", PerFieldType.ftInteger, GetType(CMSAgenda_Elemento), "Scadenza")
            ' The type is kept here as a plain integer next to its text in Tipo, not as a
            ' catalogue link.
            .CreaEAggiungiCampo("Id_Tipo", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Data")
            .CreaEAggiungiCampo("Tipo", PerFieldType.ftString, -1, False, True, "", Nothing, "Tipo")
            .CreaEAggiungiCampo("Codice_Condominio", PerFieldType.ftString, -1, False, True, "", Nothing, "Condominio")
            .CreaEAggiungiCampo("Nome_Condominio", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione")
            ' Priority stays a real catalogue link, on the same catalogue as the deadline's
            ' priority.
            .CreaEAggiungiCampoLinker("Id_Priorita", PerFieldType.ftInteger, GetType(CCatalogo), "Priorità", 0, True, False, 0, CSchedaLavoro.NOME_CATALOGO_PRIORITA)
            ' Nome_Condominio, Id_Priorita and Data_Promemoria have no property in this class.
            ' They are read through getCampo.
            .CreaEAggiungiCampo("Data_Promemoria", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Promemoria")
        End With
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' This uses the same "date - description" form as CMSAgenda_Elemento.CreaDescrizioneBreve.
        Return Txt_ConcatenaStringa(FormattaData(Me.Data), Me.Descrizione, " - ")
    End Function

    ''' <summary>
    ''' All the properties are read-only. Values are set through the fields themselves.
    ''' </summary>
    Public ReadOnly Property LinkElementoAgenda As CMSAgenda_Elemento
        Get
            Return DirectCast(Me.getCampo("Id_Elemento_Agenda"), CPerLinkField).LinkedElement
        End Get
    End Property

    Public ReadOnly Property IdTipo As Integer
        Get
            Return Me.getCampo("Id_Tipo").AsInteger
        End Get
    End Property

    Public ReadOnly Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
    End Property

    Public ReadOnly Property Tipo As String
        Get
            Return Me.getCampo("Tipo").AsString
        End Get
    End Property

    Public ReadOnly Property CodiceCondominio As String
        Get
            Return Me.getCampo("Codice_Condominio").AsString
        End Get
    End Property

    Public ReadOnly Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
    End Property
End Class
