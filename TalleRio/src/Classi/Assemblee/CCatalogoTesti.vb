''' <summary>
''' Un testo del catalogo dei testi: un testo pronto (oggetto o corpo di un'email, causale, nota
''' di una stampa...) di un tipo (eCausaliCatalogoTesti) e sottotipo, con un codice breve, da
''' scegliere nelle maschere (Txt_AssegnaCausaleDaCatalogoTesti).
''' </summary>
Public Class CCatalogoTesti
    Inherits CPerElement

    ''' <summary>
    ''' Sets up the "CatalogoTesti" table; the sequence name is built from the table name, so it
    ''' becomes "SeqCatalogoTesti" and follows any change to NomeTabella.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "CatalogoTesti"
        Me.DescrizioneTabella = "Catalogo dei testi"
        Me.NomeSingolo = "Testo"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            ' Tipo is stored as an integer, with eCausaliCatalogoTesti.Nessuna as its default
            ' value.
            .CreaEAggiungiCampo("Tipo", PerFieldType.ftInteger, 0, False, False, CInt(eCausaliCatalogoTesti.Nessuna), Nothing, "Tipo")
            .CreaEAggiungiCampo("Sottotipo", PerFieldType.ftString, 50, False, True, "", Nothing, "Sottotipo")
            ' Descrizione_Breve is the short code, labelled "Codice" in the forms, while
            ' Descrizione holds the full text.
            .CreaEAggiungiCampo("Descrizione_Breve", PerFieldType.ftString, 50, False, True, "", Nothing, "Codice")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, False, "", Nothing, "Testo")
        End With
    End Sub

    ''' <summary>
    ''' The short description is the code when one is set; otherwise it falls back to the text,
    ''' shortened to 60 characters.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If Me.Descrizionebreve <> "" Then Return Me.Descrizionebreve
        ' For example, a 75-character text with no code gives its first 60 characters followed by
        ' "...", 63 characters in all.
        Return Txt_TroncaStringaSeServe(Me.Descrizione)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long description joins the code and the full text with " - ", so the text is never
        ' shortened here.
        Return Txt_ConcatenaStringa(Me.Descrizionebreve, Me.Descrizione, " - ")
    End Function

    ''' <summary>
    ''' A Nothing text gives "". A text of up to 60 characters is returned unchanged; a longer one
    ''' is cut to 60 characters and "..." is added.
    ''' </summary>
    Private Shared Function Txt_TroncaStringaSeServe(ByVal pTesto As String) As String
        If pTesto Is Nothing Then Return ""
        If pTesto.Length <= 60 Then Return pTesto
        Return pTesto.Substring(0, 60) & "..."
    End Function

    Public Property Tipo As eCausaliCatalogoTesti
        Get
            ' The enum is stored as its integer value, and the getter converts it back.
            Return Me.getCampo("Tipo").AsInteger
        End Get
        Set(value As eCausaliCatalogoTesti)
            Me.getCampo("Tipo").AsInteger = value
        End Set
    End Property

    Public Property Sottotipo As String
        Get
            Return Me.getCampo("Sottotipo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Sottotipo").AsString = value
        End Set
    End Property

    Public Property Descrizionebreve As String
        Get
            Return Me.getCampo("Descrizione_Breve").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione_Breve").AsString = value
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
