''' <summary>
''' Una categoria (catalogo TipiCategorie) assegnata a una scheda anagrafica oltre alla principale.
''' </summary>
Public Class CAnagrafica_CategoriaSecondaria
    Inherits CPerElement

    ''' <summary>
    ''' The row is only a link between an anagrafica and a category, so the constructor declares
    ''' just these two linker fields. It also sets the table name and the sequence name. The
    ''' sequence name is "Seq" plus the table name, so it becomes SeqAnagraficheCategorieSecondarie.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "AnagraficheCategorieSecondarie"
        DescrizioneTabella = "Categorie secondarie delle anagrafiche"
        NomeSingolo = "Categoria secondaria"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Anagrafica", 0, False, False, 0, "", "")
        ' The TipiCategorie argument ties the Categoria link to that catalogue, as the class
        ' summary says.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Categoria", PerFieldType.ftInteger, GetType(CCatalogo), "Categoria", 0, False, False, 0, "TipiCategorie", "")
    End Sub

    ''' <summary>
    ''' Both links read and write the element held by the linker field, not a raw Id.
    ''' </summary>
    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCategoria As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Categoria"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Categoria"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The short text is the category's Descrizione once a category is linked and set. A row with
    ''' no category yet falls back to the base description.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(LinkCategoria) Then Return LinkCategoria.Descrizione
        Return MyBase.CreaDescrizioneBreve(vFromEditor)
    End Function

End Class
