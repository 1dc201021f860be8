''' <summary>Un punto dell'ordine del giorno di un'assemblea.</summary>
Public Class COrdineDelGiorno
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "AssembleeOrdiniDelGiorno"
        Me.DescrizioneTabella = "Punti dell'ordine del giorno delle assemblee"
        Me.NomeSingolo = "Punto all'ordine del giorno"
        ' The sequence name is built from the table name, which gives
        ' "SeqAssembleeOrdiniDelGiorno".
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            ' Link to the meeting that owns this agenda item; it is created without a caption.
            .CreaEAggiungiCampoLinker("Id_Assemblea", PerFieldType.ftInteger, GetType(CAssemblea))
            ' The item number defaults to 0, and CreaDescrizioneBreve treats 0 as "no number".
            .CreaEAggiungiCampo("Numero", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Numero")
            .CreaEAggiungiCampo("Titolo", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "Titolo")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione")
        End With
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vNum As String = ""
        ' A zero number adds no prefix. Otherwise the integer becomes text through &, so Numero 3
        ' gives "3.".
        If Me.Numero <> 0 Then vNum = Me.Numero & "."
        ' Example: Numero 3 and Titolo "Bilancio" give "3." and "Bilancio" joined by a space. With
        ' Numero 0, only the title part is non-empty.
        Return Txt_ConcatenaStringa(vNum, Me.Titolo, " ")
    End Function

    Public Property LinkAssemblea As CAssemblea
        Get
            Return DirectCast(Me.getCampo("Id_Assemblea"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAssemblea)
            DirectCast(Me.getCampo("Id_Assemblea"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Numero As Integer
        Get
            Return Me.getCampo("Numero").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Numero").AsInteger = value
        End Set
    End Property

    Public Property Titolo As String
        Get
            Return Me.getCampo("Titolo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Titolo").AsString = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property
End Class
