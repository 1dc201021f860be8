''' <summary>
''' Il voto di un presente in una votazione, con i millesimi che rappresenta (se non dati, quelli
''' delle sue deleghe).
''' </summary>
Public Class CDettaglioVotazioneVerbale
    Inherits CPerElement

    ''' <summary>
    ''' Sets up the "VerbaliVotazioniDettagli" table. A new vote starts as Favorevole, with 0
    ''' thousandths.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "VerbaliVotazioniDettagli"
        Me.DescrizioneTabella = "Voti delle votazioni delle assemblee"
        Me.NomeSingolo = "Voto"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            ' Id_Votazione links to the parent vote, and CollegaAlPadre fills it in when the
            ' record comes from the parent's list.
            .CreaEAggiungiCampoLinker("Id_Votazione", PerFieldType.ftInteger, GetType(CVotazioneVerbale))
            .CreaEAggiungiCampoLinker("Id_Presenza", PerFieldType.ftInteger, GetType(CPresenzaAssemblea), "Presente", 0, False)
            ' The vote is stored as the integer value of eVotoAssemblea, matching the codes listed
            ' in its label.
            .CreaEAggiungiCampo("Voto", PerFieldType.ftInteger, 0, False, False, CInt(eVotoAssemblea.Favorevole), Nothing, "Voto (1 favorevole, 2 contrario, 3 astenuto)")
            ' A value of 0 here means "not given". CheckDati then replaces it with the thousandths
            ' the presence represents.
            .CreaEAggiungiCampo("Millesimi", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "Millesimi")
        End With
    End Sub

    ''' <summary>
    ''' Aperto dall'elenco dei dettagli del padre (vSender), si lega all'oggetto padre in memoria,
    ''' così da ritrovarlo anche se non è ancora salvato.
    ''' </summary>
    Private Sub CollegaAlPadre(ByVal vSender As Object)
        Dim vDettagli As CPerDetails = TryCast(vSender, CPerDetails)
        ' TryCast means that any other sender, or Nothing, leaves the link as it was. The link is
        ' also left alone when the list's parent is not a vote.
        If vDettagli Is Nothing OrElse Not TypeOf vDettagli.ParentElement Is CVotazioneVerbale Then Exit Sub
        ' Links to the parent object in memory rather than to its Id, which works even before the
        ' parent has an Id.
        DirectCast(Me.getCampo("Id_Votazione"), CPerLinkField).LinkedElement = vDettagli.ParentElement
    End Sub

    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        ' The parent is linked before the base check, so the link is already in place when that
        ' check runs.
        CollegaAlPadre(vSender)
        ' After the base check, which writes the editor's values into the fields.
        If Not MyBase.CheckDati(vFermaSuErrore, vSender) Then Return False
        ' This runs only when the base check passes. A stored 0 cannot be told apart from "not
        ' given", so an explicit 0 is always replaced. For example, 0 with a presence representing
        ' 125.5 becomes 125.5.
        If Me.Millesimi = 0 AndAlso AssignedAndSet(Me.LinkPresenza) Then Me.Millesimi = Me.LinkPresenza.GetMillesimiRappresentati()
        Return True
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vNome As String = ""
        ' With no presence, only the vote name is shown.
        If AssignedAndSet(Me.LinkPresenza) Then vNome = Me.LinkPresenza.Nominativo
        Return Txt_ConcatenaStringa(vNome, Enum_GetNomeItem(GetType(eVotoAssemblea), Me.Voto, True, " ", True), " - ")
    End Function

    Public Property LinkVotazione As CVotazioneVerbale
        Get
            Return DirectCast(Me.getCampo("Id_Votazione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CVotazioneVerbale)
            DirectCast(Me.getCampo("Id_Votazione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkPresenza As CPresenzaAssemblea
        Get
            Return DirectCast(Me.getCampo("Id_Presenza"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPresenzaAssemblea)
            DirectCast(Me.getCampo("Id_Presenza"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Voto As eVotoAssemblea
        Get
            Return Me.getCampo("Voto").AsInteger
        End Get
        Set(value As eVotoAssemblea)
            Me.getCampo("Voto").AsInteger = value
        End Set
    End Property

    Public Property Millesimi As Double
        Get
            Return Me.getCampo("Millesimi").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Millesimi").AsDouble = value
        End Set
    End Property
End Class
