''' <summary>Un'unità immobiliare coinvolta da una scheda lavoro.</summary>
Public Class CSchedaLavoro_UI
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "SchedeLavoriUI"
        Me.DescrizioneTabella = "Unità immobiliari delle schede lavori"
        Me.NomeSingolo = "Unità immobiliare della scheda"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        ' The unit is chosen among those of the work order's condominium (a calculated field, not shown); a unit made
        ' new from that list takes the condominium in its Id_Condominio, so that its staircase can be chosen.
        Dim vCondominio As New CPerField("Id_Condominio", PerFieldType.ftInteger)
        ' The condominium comes straight from the work order here, one link fewer than in
        ' CSchedaLavoro_Intervento.
        vCondominio.EventManager.OnCalcolaCampo = AddressOf CalcolaIdCondominio
        Dim vFiltri As New CPerListaFiltriSql
        ' These filters use the same join chain, unit to staircase to building, as in
        ' CSchedaLavoro_Intervento.
        vFiltri.Add(New CPerFiltro("Scale", "Id", " = ", "UnitaImmobiliari.Id_Scala"))
        vFiltri.Add(New CPerFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio"))
        vFiltri.Add(New CPerFiltro("Edifici", "Id_Condominio", " = ", "", True, "", "FiltroCondominio", vCondominio))
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Scheda_Lavoro", PerFieldType.ftInteger, GetType(CSchedaLavoro))
            .CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, False, , , , vFiltri)
            .CreaEAggiungiCampo("Note", PerFieldType.ftString, -1, False, True, "", Nothing, "Note")
        End With
    End Sub

    Private Sub CalcolaIdCondominio(ByRef Sender As Object)
        Dim vScheda As CSchedaLavoro = Me.LinkSchedaLavoro
        ' If no work order or no condominium is linked, the value is 0.
        Sender = If(vScheda IsNot Nothing AndAlso vScheda.LinkCondominio IsNot Nothing, vScheda.LinkCondominio.Id, 0)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The unit supplies its own short description. Without a linked unit the row describes
        ' itself as an empty string.
        If AssignedAndSet(Me.LinkUI) Then Return Me.LinkUI.CreaDescrizioneBreve(vFromEditor)
        Return ""
    End Function

    Public Property LinkSchedaLavoro As CSchedaLavoro
        Get
            Return DirectCast(Me.getCampo("Id_Scheda_Lavoro"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSchedaLavoro)
            DirectCast(Me.getCampo("Id_Scheda_Lavoro"), CPerLinkField).LinkedElement = value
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

    Public Property Note As String
        Get
            Return Me.getCampo("Note").AsString
        End Get
        Set(value As String)
            Me.getCampo("Note").AsString = value
        End Set
    End Property
End Class
