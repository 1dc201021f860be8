''' <summary>
''' Un'unità immobiliare di una delega, con i millesimi per cui partecipa all'assemblea. Se non
''' sono dati, sono quelli dell'unità nella tabella millesimale del verbale.
''' </summary>
Public Class CDelegheAssemblea_UI
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "AssembleeDelegheUI"
        Me.DescrizioneTabella = "Unità immobiliari delle deleghe alle assemblee"
        Me.NomeSingolo = "Unità immobiliare della delega"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Delega", PerFieldType.ftInteger, GetType(CDelegheAssemblea))
            .CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, True)
            .CreaEAggiungiCampo("Millesimi", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "Millesimi")
        End With
    End Sub

    ''' <summary>
    ''' Aperto dall'elenco dei dettagli del padre (vSender), si lega all'oggetto padre in memoria,
    ''' così da ritrovarlo anche se non è ancora salvato.
    ''' </summary>
    Private Sub CollegaAlPadre(ByVal vSender As Object)
        Dim vDettagli As CPerDetails = TryCast(vSender, CPerDetails)
        If vDettagli Is Nothing OrElse Not TypeOf vDettagli.ParentElement Is CDelegheAssemblea Then Exit Sub
        DirectCast(Me.getCampo("Id_Delega"), CPerLinkField).LinkedElement = vDettagli.ParentElement
    End Sub

    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        CollegaAlPadre(vSender)
        ' After the base check, which writes the editor's values into the fields.
        If Not MyBase.CheckDati(vFermaSuErrore, vSender) Then Return False
        If Me.Millesimi = 0 Then Me.Millesimi = GetMillesimiDaTabella()
        Return True
    End Function

    ''' <summary>I millesimi dell'unità nella tabella millesimale del verbale (0 se non si trovano).</summary>
    Public Function GetMillesimiDaTabella() As Double
        If Not AssignedAndSet(Me.LinkUI) Then Return 0
        Dim vDelega As CDelegheAssemblea = Me.LinkDelega
        If Not Assigned(vDelega) OrElse Not Assigned(vDelega.LinkPresenza) OrElse Not Assigned(vDelega.LinkPresenza.LinkVerbale) Then Return 0
        Dim vTabella As CTabellaMillesimale = vDelega.LinkPresenza.LinkVerbale.LinkTabellaMillesimale
        If Not AssignedAndSet(vTabella) Then Return 0
        Dim vTab As DataTable = MainDB.CaricaTabella("SELECT Millesimi FROM MillesimiUI WHERE Id_Tabella_Millesimale = @p0 AND Id_UI = @p1 ORDER BY Id DESC", vTabella.Id, Me.LinkUI.Id)
        If vTab.Rows.Count = 0 OrElse IsDBNull(vTab.Rows(0)(0)) Then Return 0
        Return CDbl(vTab.Rows(0)(0))
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vUI As String = ""
        If AssignedAndSet(Me.LinkUI) Then vUI = Me.LinkUI.CreaDescrizioneBreve(vFromEditor)
        Return Txt_ConcatenaStringa(vUI, FormattaNumero(Me.Millesimi, 3, False, True, ","), " - ")
    End Function

    Public Property LinkDelega As CDelegheAssemblea
        Get
            Return DirectCast(Me.getCampo("Id_Delega"), CPerLinkField).LinkedElement
        End Get
        Set(value As CDelegheAssemblea)
            DirectCast(Me.getCampo("Id_Delega"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkUI As CUnitàImmobiliare
        Get
            Return DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CUnitàImmobiliare)
            DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement = value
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
