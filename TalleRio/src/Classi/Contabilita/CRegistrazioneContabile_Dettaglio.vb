''' <summary>
''' Represents one persisted line of an accounting entry. The line links to its entry, a fiscal
''' year, a sub-account, a person's quota and an instalment group, and stores an instalment number,
''' a description, an amount and an "RA" flag. Typed properties read and write these values through
''' the field list built in the constructor. Non-persistent fields are filled on demand by the
''' Calcola* callbacks, which build text from the linked elements. CreaDescrizioneBreve reuses the
''' reference calculation, and validation rejects a line that has neither a sub-account nor a person
''' before running the base checks.
''' </summary>
Public Class CRegistrazioneContabile_Dettaglio
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Dettagli delle registrazioni contabili"
        NomeTabella = "RegistrazioniContabiliDettagli"
        NomeSingolo = "Dettaglio registrazione contabile"
        ' The sequence name is built from NomeTabella, so it must be set after the table name;
        ' here it becomes "SeqRegistrazioniContabiliDettagli".
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            ' The properties below look these fields up by the exact names given here, so renaming
            ' a field means changing the matching getCampo string as well.
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Sottocapitolo", PerFieldType.ftInteger, GetType(CSottocapitolo), "Sottocapitolo", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona), "Nominativo", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate", PerFieldType.ftInteger, GetType(CGruppoRate), "Gruppo rate", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Numero_Rata", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            ' Stored as a one-character string field with default "N", but read and written as a
            ' Boolean through IgnoraInRA.
            .CreaEAggiungiCampo("Ignora_In_RA", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With

        With ElencoCampiNonPersistenti
            ' These fields are never stored: each is computed by calling the assigned method,
            ' which writes its result into its ByRef argument.
            .CreaEAggiungiCampoNonPersistente("Calc_Riferimento").EventManager.OnCalcolaCampo = AddressOf CalcolaRiferimento
            .CreaEAggiungiCampoNonPersistente("Calc_RiferimentoEsteso").EventManager.OnCalcolaCampo = AddressOf CalcolaRiferimentoEsteso
            .CreaEAggiungiCampoNonPersistente("Calc_DescrizioneSpesa").EventManager.OnCalcolaCampo = AddressOf CalcolaDescrizioneSpesaConDettaglio
        End With
    End Sub

    ''' <summary>In memory only: the line takes no part in the assignment of the rounding remainder.</summary>
    Public Property EscludiDaAssegnamentoScarto As Boolean

    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            ' The DirectCast assumes the field was created with CreaEAggiungiCampoLinker in the
            ' constructor; the same pattern holds for every Link property below.
            Return DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkSottocapitolo As CSottocapitolo
        Get
            Return DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSottocapitolo)
            DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkQuota As CQuotaPersona
        Get
            Return DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement
        End Get
        Set(value As CQuotaPersona)
            DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkGruppoRate As CGruppoRate
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate)
            DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property NumeroRata As Integer
        Get
            Return Me.getCampo("Numero_Rata").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Numero_Rata").AsInteger = value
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

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property IgnoraInRA As Boolean
        Get
            Return Me.getCampo("Ignora_In_RA").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Ignora_In_RA").AsBoolean = value
        End Set
    End Property

    ''' <summary>What the line is charged to: the sub-account, or the person for a personal line.</summary>
    Public Sub CalcolaRiferimento(ByRef Sender As Object)
        ' The sub-account takes priority: if both a sub-account and a person are set, only the
        ' sub-account is shown. With neither set, the line's own Descrizione is used.
        If AssignedAndSet(Me.LinkSottocapitolo) Then
            Sender = Me.LinkSottocapitolo.CreaDescrizioneBreve()
        ElseIf AssignedAndSet(Me.LinkQuota) Then
            Sender = Me.LinkQuota.CreaDescrizioneBreve()
        Else
            Sender = Me.Descrizione
        End If
    End Sub

    ''' <summary>The reference with the chapter, the millesimal table and the person when there are.</summary>
    Public Sub CalcolaRiferimentoEsteso(ByRef Sender As Object)
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkSottocapitolo) Then
            ' The parts are joined through Txt_ConcatenaStringa, with " / " between the chapter
            ' name and the sub-account description and " - " before the millesimal table and the
            ' person. Unlike CalcolaRiferimento, the person is added even when a sub-account is
            ' present.
            If AssignedAndSet(Me.LinkSottocapitolo.LinkCapitolo) Then lTesto = Me.LinkSottocapitolo.LinkCapitolo.Nome
            lTesto = Txt_ConcatenaStringa(lTesto, Me.LinkSottocapitolo.Descrizione, " / ")
            If AssignedAndSet(Me.LinkSottocapitolo.LinkTabellaMillesimale) Then lTesto = Txt_ConcatenaStringa(lTesto, "tabella " & Me.LinkSottocapitolo.LinkTabellaMillesimale.CreaDescrizioneBreve(), " - ")
        End If
        If AssignedAndSet(Me.LinkQuota) Then lTesto = Txt_ConcatenaStringa(lTesto, Me.LinkQuota.CreaDescrizioneBreve(), " - ")
        ' Reached when no sub-account and no person are set, or when the parts joined above came
        ' out empty.
        If lTesto = "" Then lTesto = Me.Descrizione
        Sender = lTesto
    End Sub

    ''' <summary>The entry's description followed by the line's own when it differs.</summary>
    Public Sub CalcolaDescrizioneSpesaConDettaglio(ByRef Sender As Object)
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkRegistrazioneContabile) Then lTesto = Me.LinkRegistrazioneContabile.Descrizione
        ' The comparison is case-insensitive, so an entry "Luce" with a line description "LUCE"
        ' gives just "Luce". An empty line description adds nothing. Without a linked entry, the
        ' line description is compared with the empty string.
        If Me.Descrizione <> "" AndAlso Me.Descrizione.ToLower <> lTesto.ToLower Then lTesto = Txt_ConcatenaStringa(lTesto, Me.Descrizione, " - ")
        Sender = lTesto
    End Sub

    ''' <summary>A grouping key: the unit of the person, the instalment number and the description.</summary>
    Public Sub CalcolaIdUIScadenzaDescrizione(ByRef Sender As Object)
        Dim lIdUI As Integer = 0
        ' Both the quota and its unit must be set; otherwise the unit part is 0. For example, unit
        ' 12, instalment 3 and description "Acconto" give "12_3_Acconto".
        If AssignedAndSet(Me.LinkQuota) AndAlso AssignedAndSet(Me.LinkQuota.LinkUI) Then lIdUI = Me.LinkQuota.LinkUI.Id
        Sender = lIdUI & "_" & Me.NumeroRata & "_" & Me.Descrizione
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Declared as Object because CalcolaRiferimento takes its result ByRef As Object; it is
        ' converted back with CStr below.
        Dim lRif As Object = ""
        CalcolaRiferimento(lRif)
        ' The reference is followed by the amount formatted by FormattaValuta, for example the
        ' sub-account's short description, then " - ", then the formatted Importo.
        Return Txt_ConcatenaStringa(CStr(lRif), FormattaValuta(Me.Importo, True), " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The entry's short description comes first, so lines from the same entry share a common
        ' prefix.
        If AssignedAndSet(Me.LinkRegistrazioneContabile) Then Return Me.LinkRegistrazioneContabile.CreaDescrizioneBreve() & " - " & Me.CreaDescrizioneBreve()
        Return Me.CreaDescrizioneBreve()
    End Function

    ''' <summary>A line is charged either to a sub-account or to a person.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' The message box is shown and False is returned before the base validation runs, so no
        ' other check is reached for such a line.
        If Not AssignedAndSet(Me.LinkSottocapitolo) AndAlso Not AssignedAndSet(Me.LinkQuota) Then
            MSMsgBox("Dettaglio di registrazione senza sottocapitolo o nominativo", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' This class's VerificaElemento runs first and already includes the base VerificaElemento;
        ' the base CheckDati runs only if it passes.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
