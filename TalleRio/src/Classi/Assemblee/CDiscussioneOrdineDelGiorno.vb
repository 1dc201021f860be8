''' <summary>La discussione di un punto all'ordine del giorno nel verbale, con le sue votazioni.</summary>
Public Class CDiscussioneOrdineDelGiorno
    Inherits CPerElement

    ''' <summary>
    ''' Caches the list of votes; it is filled by the Votazioni property.
    ''' </summary>
    Private fCollVotazioni As CPerDetails

    ''' <summary>
    ''' Sets up the "VerbaliDiscussioni" table. Each discussion belongs to a minutes record
    ''' (Id_Verbale) and points to one agenda item.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "VerbaliDiscussioni"
        Me.DescrizioneTabella = "Discussione dei punti all'ordine del giorno"
        Me.NomeSingolo = "Discussione"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Verbale", PerFieldType.ftInteger, GetType(CVerbale))
            .CreaEAggiungiCampoLinker("Id_Ordine_Del_Giorno", PerFieldType.ftInteger, GetType(COrdineDelGiorno), "Punto all'ordine del giorno", 0, True)
            .CreaEAggiungiCampo("Testo", PerFieldType.ftString, -1, False, True, "", Nothing, "Discussione")
        End With
    End Sub

    ''' <summary>
    ''' Registers the votes as a detail list, joined on their Id_Discussione field to this record's
    ''' Id field. vSender must be a CPerCollDetails, or DirectCast throws an InvalidCastException.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vCollDettagli = DirectCast(vSender, CPerCollDetails)
        vListaJoins = New CPerListaJoins
        ' The join is given the Id field object itself, not a value read from it at this moment.
        vListaJoins.Add(New CPerJoin("Id_Discussione", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CVotazioneVerbale), vListaJoins, "Votazioni")
    End Sub

    ''' <summary>
    ''' Aperto dall'elenco dei dettagli del padre (vSender), si lega all'oggetto padre in memoria,
    ''' così da ritrovarlo anche se non è ancora salvato.
    ''' </summary>
    Private Sub CollegaAlPadre(ByVal vSender As Object)
        Dim vDettagli As CPerDetails = TryCast(vSender, CPerDetails)
        ' The sender is ignored unless it is a detail list whose parent is a CVerbale.
        If vDettagli Is Nothing OrElse Not TypeOf vDettagli.ParentElement Is CVerbale Then Exit Sub
        ' Links to the parent minutes object in memory, so the link works even before that record
        ' is saved.
        DirectCast(Me.getCampo("Id_Verbale"), CPerLinkField).LinkedElement = vDettagli.ParentElement
    End Sub

    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        ' The parent is linked before the base check, so the check sees the link in place.
        CollegaAlPadre(vSender)
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' A discussion is described by its agenda item; with no item, the description is empty.
        If AssignedAndSet(Me.LinkOrdineDelGiorno) Then Return Me.LinkOrdineDelGiorno.CreaDescrizioneBreve(vFromEditor)
        Return ""
    End Function

    Public ReadOnly Property Votazioni As CPerDetails
        Get
            ' Every read goes through ElencoDettagli.Carica with the cached field, which fills
            ' fCollVotazioni from the votes detail type.
            Me.ElencoDettagli.Carica(fCollVotazioni, GetType(CVotazioneVerbale))
            Return fCollVotazioni
        End Get
    End Property

    Public Property LinkVerbale As CVerbale
        Get
            Return DirectCast(Me.getCampo("Id_Verbale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CVerbale)
            DirectCast(Me.getCampo("Id_Verbale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkOrdineDelGiorno As COrdineDelGiorno
        Get
            Return DirectCast(Me.getCampo("Id_Ordine_Del_Giorno"), CPerLinkField).LinkedElement
        End Get
        Set(value As COrdineDelGiorno)
            DirectCast(Me.getCampo("Id_Ordine_Del_Giorno"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Testo As String
        Get
            Return Me.getCampo("Testo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Testo").AsString = value
        End Set
    End Property
End Class
