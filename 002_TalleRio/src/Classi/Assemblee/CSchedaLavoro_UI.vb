''' <summary>Un'unità immobiliare coinvolta da una scheda lavoro.</summary>
Public Class CSchedaLavoro_UI
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "SchedeLavoriUI"
        Me.DescrizioneTabella = "Unità immobiliari delle schede lavori"
        Me.NomeSingolo = "Unità immobiliare della scheda"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Scheda_Lavoro", PerFieldType.ftInteger, GetType(CSchedaLavoro))
            .CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, False)
            .CreaEAggiungiCampo("Note", PerFieldType.ftString, -1, False, True, "", Nothing, "Note")
        End With
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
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
