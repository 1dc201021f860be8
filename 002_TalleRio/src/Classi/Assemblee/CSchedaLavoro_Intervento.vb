''' <summary>Un intervento svolto per un incarico di una scheda lavoro (data, ora, descrizione, unità).</summary>
Public Class CSchedaLavoro_Intervento
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "SchedeLavoriInterventi"
        Me.DescrizioneTabella = "Interventi degli incarichi delle schede lavori"
        Me.NomeSingolo = "Intervento"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Scheda_Lavoro_Incarico", PerFieldType.ftInteger, GetType(CSchedaLavoro_Incarico))
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today, Nothing, "Data")
            .CreaEAggiungiCampo("Ora", PerFieldType.ftTime, 0, False, True, Nothing, Nothing, "Ora")
            .CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, True)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione")
            .CreaEAggiungiCampo("Approvato", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "Approvato")
        End With
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vData As String = FormattaData(Me.Data)
        If Me.Ora <> Nothing Then vData &= " " & FormattaOra(Me.Ora)
        Return Txt_ConcatenaStringa(vData, Me.Descrizione, " - ")
    End Function

    Public Property LinkSchedaLavoroIncarico As CSchedaLavoro_Incarico
        Get
            Return DirectCast(Me.getCampo("Id_Scheda_Lavoro_Incarico"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSchedaLavoro_Incarico)
            DirectCast(Me.getCampo("Id_Scheda_Lavoro_Incarico"), CPerLinkField).LinkedElement = value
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

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property Ora As Date
        Get
            Return Me.getCampo("Ora").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Ora").AsDateTime = value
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
