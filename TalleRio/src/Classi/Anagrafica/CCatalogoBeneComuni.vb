''' <summary>
''' Una voce del catalogo dei beni comuni (suolo, tetti, impianti...), con la sua categoria dal
''' catalogo TipiCategorieBeniComuni.
''' </summary>
Public Class CCatalogoBeneComuni
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "CatalogoBeniComuni"
        DescrizioneTabella = "Catalogo dei beni comuni"
        NomeSingolo = "Voce del catalogo dei beni comuni"
        NomeSequence = "Seq" & NomeTabella

        ' The category is a link to a catalogue entry limited to the TipiCategorieBeniComuni list,
        ' and CreaDescrizioneLunga puts it first.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Categoria", 0, True, False, 0, "TipiCategorieBeniComuni", "")
        ElencoCampi.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
        ' Descrizione is the descriptive field and is what CBeneComune shows when a good has no
        ' text of its own.
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 250, False, False, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ' Attivo and Predefinito are stored as one-character flags. A new entry starts active
        ' ("S") and not default ("N").
        ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Predefinito", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
    End Sub

    Public Property Codice As String
        Get
            Return getCampo("Codice").AsString
        End Get
        Set(value As String)
            getCampo("Codice").AsString = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Attivo As Boolean
        Get
            Return getCampo("Attivo").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attivo").AsBoolean = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' From the editor it reads what is currently typed in the Descrizione control rather than
        ' the stored value.
        If vFromEditor Then Return CStr(getCampo("Descrizione").GetControlValueValido)
        Return Descrizione
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vCategoria As String = ""
        ' The category text stays empty when no category is linked.
        If AssignedAndSet(LinkTipo) Then vCategoria = LinkTipo.Descrizione
        ' The inner join builds "Codice - Descrizione" and the outer join puts the category before
        ' it with ": ". For example, category "Impianti", code "IMP01" and description "Ascensore"
        ' give "Impianti: IMP01 - Ascensore".
        Return Txt_ConcatenaStringa(vCategoria, Txt_ConcatenaStringa(Codice, CreaDescrizioneBreve(vFromEditor), " - "), ": ")
    End Function

End Class
