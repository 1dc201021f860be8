''' <summary>Un utente a cui è assegnata una scadenza dell'agenda.</summary>
Public Class CMSAgenda_Elemento_Utente
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "AgendaElementiUtenti"
        Me.DescrizioneTabella = "Utenti assegnati alle scadenze dell'agenda"
        Me.NomeSingolo = "Utente scadenza"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        ' This is the parent link. Its name matches the join in CMSAgenda_Elemento.DoLoadDetails,
        ' which is how these rows are loaded as the deadline's Utenti.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Elemento_Agenda", PerFieldType.ftInteger, GetType(CMSAgenda_Elemento))
        ' AggiungiUtente and RimuoviUtente search the rows by this field.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Utente", PerFieldType.ftInteger, GetType(CUtente), "Utente")
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The row is described by the user's Username, or by an empty string when no user is set.
        If AssignedAndSet(Me.LinkUtente) Then Return Me.LinkUtente.Username
        Return ""
    End Function

    Public Property LinkElementoAgenda As CMSAgenda_Elemento
        Get
            Return DirectCast(Me.getCampo("Id_Elemento_Agenda"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMSAgenda_Elemento)
            DirectCast(Me.getCampo("Id_Elemento_Agenda"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkUtente As CUtente
        Get
            Return DirectCast(Me.getCampo("Id_Utente"), CPerLinkField).LinkedElement
        End Get
        Set(value As CUtente)
            DirectCast(Me.getCampo("Id_Utente"), CPerLinkField).LinkedElement = value
        End Set
    End Property
End Class
