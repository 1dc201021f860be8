''' <summary>
''' Un fornitore principale di un condominio (tabella FornitoriCondomini).
''' </summary>
Public Class CFornitoreCondominio
    Inherits CPerElement

    ''' <summary>
    ''' Sets up the table metadata and two link fields: the condominium and the supplier's
    ''' CAnagrafica, labelled "Fornitore".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "FornitoriCondomini"
        DescrizioneTabella = "Fornitori dei condomini"
        NomeSingolo = "Fornitore del condominio"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, False, False, 0, "", "")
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

    ''' <summary>
    ''' The short description is the supplier's own short description. The base description is used
    ''' only when no supplier is linked.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(LinkAnagrafica) Then Return LinkAnagrafica.CreaDescrizioneBreve
        Return MyBase.CreaDescrizioneBreve(vFromEditor)
    End Function

    ''' <summary>
    ''' Puts the supplier first and the condominium second, e.g. "supplier - condominium"; if no
    ''' condominium is linked, vCond stays "".
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vCond As String = ""
        If AssignedAndSet(LinkCondominio) Then vCond = LinkCondominio.CreaDescrizioneBreve
        Return Txt_ConcatenaStringa(CreaDescrizioneBreve(vFromEditor), vCond, " - ")
    End Function

End Class
