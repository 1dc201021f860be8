''' <summary>A stair a sub-account is restricted to.</summary>
Public Class CSottocapitoloScala
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Scale dei sottocapitoli"
        NomeTabella = "SottocapitoliScale"
        NomeSingolo = "Scala del sottocapitolo"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            ' CSottocapitolo.DoLoadDetails joins this column to load the "Scale" rows.
            ' UsaConQuesteScale compares the Id of the linked stair in Id_Scala.
            .CreaEAggiungiCampoLinker("Id_Sottocapitolo", PerFieldType.ftInteger, GetType(CSottocapitolo), "Sottocapitolo", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Scala", PerFieldType.ftInteger, GetType(CScala), "Scala", 0, False, False, 0, "", Nothing)
        End With
    End Sub

    Public Property LinkSottocapitolo As CSottocapitolo
        Get
            Return DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSottocapitolo)
            DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkScala As CScala
        Get
            Return DirectCast(Me.getCampo("Id_Scala"), CPerLinkField).LinkedElement
        End Get
        Set(value As CScala)
            DirectCast(Me.getCampo("Id_Scala"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' With no stair linked the row has no description of its own, and an empty string is
        ' returned.
        If AssignedAndSet(Me.LinkScala) Then Return Me.LinkScala.CreaDescrizioneBreve()
        Return ""
    End Function
End Class
