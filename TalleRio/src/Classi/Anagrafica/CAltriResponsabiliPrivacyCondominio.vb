''' <summary>
''' Un responsabile del trattamento dei dati di un condominio oltre a quello principale (tabella
''' AltriResponsabiliPrivacyCondomini).
''' </summary>
Public Class CAltriResponsabiliPrivacyCondominio
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "AltriResponsabiliPrivacyCondomini"
        DescrizioneTabella = "Altri responsabili privacy dei condomini"
        NomeSingolo = "Responsabile privacy del condominio"
        ' The sequence name is built from NomeTabella, so NomeTabella must be set before this line
        ' and renaming the table also renames the sequence.
        NomeSequence = "Seq" & NomeTabella

        ' Two link fields tie each row to a CCondominio and a CAnagrafica by Id. LinkCondominio
        ' and LinkAnagrafica read and write the linked elements through these fields.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Responsabile", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Ruolo", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Ruolo As String
        Get
            Return getCampo("Ruolo").AsString
        End Get
        Set(value As String)
            getCampo("Ruolo").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the linked person's own short description and the role with " - ". When no person is
    ''' set, the name part is an empty string.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vNome As String = ""
        If AssignedAndSet(LinkAnagrafica) Then vNome = LinkAnagrafica.CreaDescrizioneBreve
        Return Txt_ConcatenaStringa(vNome, Ruolo, " - ")
    End Function

End Class
