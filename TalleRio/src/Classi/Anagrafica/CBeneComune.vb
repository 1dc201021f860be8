''' <summary>
''' Un bene comune di un condominio (dal catalogo dei beni comuni), con la sua descrizione e le note.
''' </summary>
Public Class CBeneComune
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "BeniComuni"
        DescrizioneTabella = "Beni comuni"
        NomeSingolo = "Bene comune"
        NomeSequence = "Seq" & NomeTabella

        ' The condominium link comes first: CBeniComuni loads these rows by joining Id_Condominio
        ' to the condominium that was chosen.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", "")
        ' The type of good is a link to a CCatalogoBeneComuni entry. Its Descrizione is the
        ' fallback text when this record has none of its own.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Catalogo_Bene", PerFieldType.ftInteger, GetType(CCatalogoBeneComuni), "Tipo di bene", 0, True, False, 0, "", "")
        ' Descrizione is optional and descriptive; Annotazioni is a free note field with no length
        ' limit given.
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCatalogoBene As CCatalogoBeneComuni
        Get
            Return DirectCast(getCampo("Id_Catalogo_Bene"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogoBeneComuni)
            DirectCast(getCampo("Id_Catalogo_Bene"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The fallback chain is the record's own Descrizione, then the catalogue entry's
        ' Descrizione, then the base description. The first two read the stored fields even when
        ' vFromEditor is True.
        Dim vRet As String = Descrizione
        ' The catalogue entry is used only when the link is assigned, so a record with neither
        ' text nor type falls through to the base class.
        If vRet = "" AndAlso AssignedAndSet(LinkCatalogoBene) Then vRet = LinkCatalogoBene.Descrizione
        If vRet = "" Then Return MyBase.CreaDescrizioneBreve(vFromEditor)
        Return vRet
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vCond As String = ""
        ' The condominium's short description is built without vFromEditor, so it always reflects
        ' the stored condominium. The text is empty when no condominium is linked.
        If AssignedAndSet(LinkCondominio) Then vCond = LinkCondominio.CreaDescrizioneBreve
        ' For example, condominium "C01 - Via Roma" with the good "Tetto" gives "C01 - Via Roma -
        ' Tetto".
        Return Txt_ConcatenaStringa(vCond, CreaDescrizioneBreve(vFromEditor), " - ")
    End Function

End Class
