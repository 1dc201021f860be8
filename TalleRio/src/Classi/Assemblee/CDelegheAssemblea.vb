''' <summary>
''' Una delega rappresentata da un presente in assemblea: la persona rappresentata e le sue unità
''' immobiliari con i millesimi per cui partecipa.
''' </summary>
Public Class CDelegheAssemblea
    Inherits CPerElement

    Private fCollUI As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "AssembleeDeleghe"
        Me.DescrizioneTabella = "Deleghe alle assemblee"
        Me.NomeSingolo = "Delega"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Presenza", PerFieldType.ftInteger, GetType(CPresenzaAssemblea))
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Rappresentato", 0, False)
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vCollDettagli = DirectCast(vSender, CPerCollDetails)
        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Delega", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CDelegheAssemblea_UI), vListaJoins, "Unità immobiliari")
    End Sub

    ''' <summary>I millesimi per cui la delega partecipa all'appello: la somma di quelli delle sue unità.</summary>
    Public Sub CalcolaMillesimiAppello(ByRef pMillesimi As Double)
        pMillesimi = 0
        For Each vUI As CDelegheAssemblea_UI In Me.UnitàImmobiliari.Validi(True)
            pMillesimi += vUI.Millesimi
        Next
    End Sub

    ''' <summary>
    ''' Aperto dall'elenco dei dettagli del padre (vSender), si lega all'oggetto padre in memoria,
    ''' così da ritrovarlo anche se non è ancora salvato.
    ''' </summary>
    Private Sub CollegaAlPadre(ByVal vSender As Object)
        Dim vDettagli As CPerDetails = TryCast(vSender, CPerDetails)
        If vDettagli Is Nothing OrElse Not TypeOf vDettagli.ParentElement Is CPresenzaAssemblea Then Exit Sub
        DirectCast(Me.getCampo("Id_Presenza"), CPerLinkField).LinkedElement = vDettagli.ParentElement
    End Sub

    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        CollegaAlPadre(vSender)
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(Me.LinkAnagrafica) Then Return Me.LinkAnagrafica.RagioneSociale
        Return ""
    End Function

    Public ReadOnly Property UnitàImmobiliari As CPerDetails
        Get
            Me.ElencoDettagli.Carica(fCollUI, GetType(CDelegheAssemblea_UI))
            Return fCollUI
        End Get
    End Property

    Public Property LinkPresenza As CPresenzaAssemblea
        Get
            Return DirectCast(Me.getCampo("Id_Presenza"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPresenzaAssemblea)
            DirectCast(Me.getCampo("Id_Presenza"), CPerLinkField).LinkedElement = value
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
End Class
