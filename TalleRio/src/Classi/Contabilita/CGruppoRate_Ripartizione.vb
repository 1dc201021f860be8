''' <summary>
''' An amount a group of instalments is made from: a sub-account's amount (split by its table over
''' its period) or a personal amount of one quota.
''' </summary>
Public Class CGruppoRate_Ripartizione
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Importi da ripartire dei gruppi di rate"
        NomeTabella = "GruppiRateRipartizioni"
        NomeSingolo = "Importo da ripartire"
        ' The sequence name is derived from the table name, giving "SeqGruppiRateRipartizioni".
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate", PerFieldType.ftInteger, GetType(CGruppoRate), "Gruppo rate", 0, False, False, 0, "", Nothing)
            ' The year may be left empty here; CheckDati copies it from the group when missing.
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True, False, 0, "", Nothing)
            ' Sub-account and person are both optional fields; VerificaElemento refuses a row only
            ' when neither is set.
            .CreaEAggiungiCampoLinker("Id_Sotto_Capitolo", PerFieldType.ftInteger, GetType(CSottocapitolo), "Sottocapitolo", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona), "Nominativo", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkGruppoRate As CGruppoRate
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate)
            DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>The sub-account of the amount; a personal amount has none and gives an empty one (Id 0), as CalcolaRate reads its Id.</summary>
    Public Property LinkSottoCapitolo As CSottocapitolo
        Get
            ' The link may hold no element, for instance on a personal amount.
            Dim lSottocapitolo As CSottocapitolo = DirectCast(Me.getCampo("Id_Sotto_Capitolo"), CPerLinkField).LinkedElement
            ' Never returns Nothing; each read with no sub-account builds a new empty object, so
            ' values set on it are not kept.
            If lSottocapitolo Is Nothing Then lSottocapitolo = New CSottocapitolo
            Return lSottocapitolo
        End Get
        Set(value As CSottocapitolo)
            DirectCast(Me.getCampo("Id_Sotto_Capitolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkQuotaPersona As CQuotaPersona
        Get
            Return DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement
        End Get
        Set(value As CQuotaPersona)
            DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement = value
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

    Public Property Importo As Double
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Double)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    ''' <summary>The start of the period the amount is split over: the sub-account's, else the group's period, else the year's.</summary>
    Public Function GetDataInizio() As Date
        ' Sources are tried in order: sub-account start, group's PeriodoDal, year start; a
        ' sub-account with no start and a group starting 1 March give 1 March.
        If AssignedAndSet(Me.LinkSottoCapitolo) AndAlso Me.LinkSottoCapitolo.DataInizio <> Date.MinValue Then Return Me.LinkSottoCapitolo.DataInizio
        If AssignedAndSet(Me.LinkGruppoRate) AndAlso Me.LinkGruppoRate.PeriodoDal <> Date.MinValue Then Return Me.LinkGruppoRate.PeriodoDal
        If AssignedAndSet(Me.LinkEsercizio) Then Return Me.LinkEsercizio.DataInizio
        ' Date.MinValue when no source gives a date.
        Return Date.MinValue
    End Function

    Public Function GetDataFine() As Date
        ' Same order as GetDataInizio, using the sub-account end, the group's PeriodoAl and the
        ' year end.
        If AssignedAndSet(Me.LinkSottoCapitolo) AndAlso Me.LinkSottoCapitolo.DataFine <> Date.MinValue Then Return Me.LinkSottoCapitolo.DataFine
        If AssignedAndSet(Me.LinkGruppoRate) AndAlso Me.LinkGruppoRate.PeriodoAl <> Date.MinValue Then Return Me.LinkGruppoRate.PeriodoAl
        If AssignedAndSet(Me.LinkEsercizio) Then Return Me.LinkEsercizio.DataFine
        Return Date.MinValue
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = Me.Descrizione
        ' The sub-account takes precedence: the person is used only when no sub-account is set.
        If AssignedAndSet(Me.LinkSottoCapitolo) Then
            lTesto = Txt_ConcatenaStringa(Me.LinkSottoCapitolo.CreaDescrizioneBreve(), lTesto, " - ")
        ElseIf AssignedAndSet(Me.LinkQuotaPersona) Then
            lTesto = Txt_ConcatenaStringa(Me.LinkQuotaPersona.CreaDescrizioneBreve(), lTesto, " - ")
        End If
        ' The formatted amount always comes last, after the name and the description.
        Return Txt_ConcatenaStringa(lTesto, FormattaValuta(Me.Importo, True), " - ")
    End Function

    ''' <summary>An amount goes either to a sub-account or to a person.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' Having both a sub-account and a person passes; only having neither is refused.
        If Not AssignedAndSet(Me.LinkSottoCapitolo) AndAlso Not AssignedAndSet(Me.LinkQuotaPersona) Then
            MSMsgBox("Indicare il sottocapitolo o il nominativo dell'importo da ripartire", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' The year is filled from the group before verification, so a row created under a group
        ' needs no year of its own.
        If Not AssignedAndSet(Me.LinkEsercizio) AndAlso AssignedAndSet(Me.LinkGruppoRate) Then Me.LinkEsercizio = Me.LinkGruppoRate.LinkEsercizio
        ' On a failed verification the base checks are skipped and False is returned.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
