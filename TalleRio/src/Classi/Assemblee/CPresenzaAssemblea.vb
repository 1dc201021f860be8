''' <summary>
''' Una persona presente in assemblea, con gli orari di arrivo e di uscita e le deleghe che
''' rappresenta (la propria compresa).
''' </summary>
Public Class CPresenzaAssemblea
    Inherits CPerElement

    ''' <summary>
    ''' Cache for the delegations list; the Deleghe getter fills it through ElencoDettagli.Carica.
    ''' </summary>
    Private fCollDeleghe As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "AssembleePresenze"
        Me.DescrizioneTabella = "Presenze alle assemblee"
        Me.NomeSingolo = "Presenza in assemblea"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            ' Link to the minutes (CVerbale), created without a caption. CollegaAlPadre fills it
            ' from the parent list held in memory.
            .CreaEAggiungiCampoLinker("Id_Verbale", PerFieldType.ftInteger, GetType(CVerbale))
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Presente", 0, False)
            ' Arrival and departure are time fields, exposed as Date by OraArrivo and OraUscita.
            .CreaEAggiungiCampo("Ora_Arrivo", PerFieldType.ftTime, 0, False, True, Nothing, Nothing, "Ora arrivo")
            .CreaEAggiungiCampo("Ora_Uscita", PerFieldType.ftTime, 0, False, True, Nothing, Nothing, "Ora uscita")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vCollDettagli = DirectCast(vSender, CPerCollDetails)
        vListaJoins = New CPerListaJoins
        ' Delegations are matched through their Id_Presenza column against this presence's Id.
        vListaJoins.Add(New CPerJoin("Id_Presenza", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CDelegheAssemblea), vListaJoins, "Deleghe")
    End Sub

    ''' <summary>I millesimi rappresentati dal presente: la somma di quelli delle sue deleghe.</summary>
    Public Function GetMillesimiRappresentati() As Double
        ' The total starts at 0, so a presence with no valid delegations represents 0 millesimi.
        Dim vTotale As Double = 0
        Dim vMillesimi As Double
        ' Only the elements returned by Deleghe.Validi(True) are counted.
        For Each vDelega As CDelegheAssemblea In Me.Deleghe.Validi(True)
            ' vMillesimi is read right after the call, so the total depends on
            ' CalcolaMillesimiAppello setting it. Example: delegations worth 120.5 and 80 give a
            ' total of 200.5.
            vDelega.CalcolaMillesimiAppello(vMillesimi)
            vTotale += vMillesimi
        Next
        Return vTotale
    End Function

    ''' <summary>
    ''' Aperto dall'elenco dei dettagli del padre (vSender), si lega all'oggetto padre in memoria,
    ''' così da ritrovarlo anche se non è ancora salvato.
    ''' </summary>
    Private Sub CollegaAlPadre(ByVal vSender As Object)
        Dim vDettagli As CPerDetails = TryCast(vSender, CPerDetails)
        ' The method exits without changing the link when the sender is not a CPerDetails, or when
        ' its parent is not a CVerbale.
        If vDettagli Is Nothing OrElse Not TypeOf vDettagli.ParentElement Is CVerbale Then Exit Sub
        ' Any existing Id_Verbale link is overwritten by the parent of the list that opened this
        ' element.
        DirectCast(Me.getCampo("Id_Verbale"), CPerLinkField).LinkedElement = vDettagli.ParentElement
    End Sub

    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        ' The link to the parent is set before the base check runs, so the base validation already
        ' sees Id_Verbale filled.
        CollegaAlPadre(vSender)
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is just the person's name, and it is empty when no anagrafica is
        ' linked.
        Return Me.Nominativo
    End Function

    Public ReadOnly Property Nominativo As String
        Get
            If AssignedAndSet(Me.LinkAnagrafica) Then Return Me.LinkAnagrafica.RagioneSociale
            Return ""
        End Get
    End Property

    Public ReadOnly Property Deleghe As CPerDetails
        Get
            ' The delegations list is filled on first access through ElencoDettagli.Carica, which
            ' receives the cached field.
            Me.ElencoDettagli.Carica(fCollDeleghe, GetType(CDelegheAssemblea))
            Return fCollDeleghe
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

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property OraArrivo As Date
        Get
            Return Me.getCampo("Ora_Arrivo").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Ora_Arrivo").AsDateTime = value
        End Set
    End Property

    Public Property OraUscita As Date
        Get
            Return Me.getCampo("Ora_Uscita").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Ora_Uscita").AsDateTime = value
        End Set
    End Property
End Class
