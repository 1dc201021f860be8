''' <summary>
''' La percentuale dei millesimi di una riga (CMillesimiUI) attribuita a un ruolo (tabella
''' PercentualiRuoli).
''' </summary>
Public Class CPercentualeRuoli
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "PercentualiRuoli"
        DescrizioneTabella = "Percentuali dei ruoli nei millesimi"
        NomeSingolo = "Percentuale del ruolo"
        NomeSequence = "Seq" & NomeTabella

        ' The parent link is the join column that CMillesimiUI.DoLoadDetails uses to load these
        ' rows for a millesimi row.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Millesimi_UI", PerFieldType.ftInteger, GetType(CMillesimiUI), "Millesimi", 0, False, False, 0, "", "")
        ' The role link is tied to the TipiRuoli catalogue, the same catalogue CMillesimiUI uses
        ' to seed one row per role.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Ruolo", PerFieldType.ftInteger, GetType(CCatalogo), "Ruolo", 0, False, False, 0, "TipiRuoli", "")
        ElencoCampi.CreaEAggiungiCampo("Percentuale", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
    End Sub

    Public Property Percentuale As Double
        Get
            Return getCampo("Percentuale").AsDouble
        End Get
        Set(value As Double)
            getCampo("Percentuale").AsDouble = value
        End Set
    End Property

    Public Property LinkTipoRuolo As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRuolo As String = ""
        If AssignedAndSet(LinkTipoRuolo) Then vRuolo = LinkTipoRuolo.Descrizione
        ' The text is the role description, a space and the percentage. Percentuale & "%" uses the
        ' default Double-to-string conversion, so 33.5 shows in the current culture's format.
        Return Txt_ConcatenaStringa(vRuolo, Percentuale & "%", " ")
    End Function

End Class
