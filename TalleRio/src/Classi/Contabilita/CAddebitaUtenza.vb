''' <summary>
''' Charges a utility (water, heating, gas...) to the owners as one expense entry of the chosen year.
''' With a meter reading, every unit's amount of the reading becomes a personal line of the quota of
''' that unit (the quota of the chosen role, else the one with the largest share, valid at Data);
''' without one, Importo is charged to the single quota chosen, or, with no quota, to the sub-account
''' (then allocated by its millesimal table). Saving it records the entry.
''' </summary>
Public Class CAddebitaUtenza
    Inherits CVirtualElement

    ''' <summary>
    ''' Set only in Persisti, and only when saving the entry returns srOk, so a failed or cancelled
    ''' save leaves the previous value in place.
    ''' </summary>
    Private fRegistrazione As CRegistrazioneContabile

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Addebito utenza"
        NomeSingolo = "Addebito utenza"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Sottocapitolo", PerFieldType.ftInteger, GetType(CSottocapitolo), "Sottoconto", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Contatore_Lettura", PerFieldType.ftInteger, GetType(CContatore_Lettura), "Lettura contatore", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona), "Addebita a", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Ruolo", PerFieldType.ftInteger, GetType(CCatalogo), "Ruolo a cui addebitare", 0, True, False, 0, "TipiRuoli", Nothing)
            ' Data starts as today's date; it filters which quotas are valid in TrovaQuotaUI and
            ' becomes the date of the entry.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today.Date)
            ' This description is copied both to the entry and to every line of it.
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, False, "Addebito utenza")
            ' Importo starts at 0. It is only read when no meter reading is linked, and
            ' VerificaElemento rejects 0 in that case.
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
        End With
    End Sub

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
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

    Public Property LinkContatoreLettura As CContatore_Lettura
        Get
            Return DirectCast(Me.getCampo("Id_Contatore_Lettura"), CPerLinkField).LinkedElement
        End Get
        Set(value As CContatore_Lettura)
            DirectCast(Me.getCampo("Id_Contatore_Lettura"), CPerLinkField).LinkedElement = value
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

    Public Property LinkTipoRuolo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement = value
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

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Ignored when a meter reading is linked, since each unit's amount then comes from the reading
    ''' itself.
    ''' </summary>
    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    ''' <summary>The entry made by the last save (Nothing before).</summary>
    Public ReadOnly Property RegistrazioneCreata As CRegistrazioneContabile
        Get
            Return fRegistrazione
        End Get
    End Property

    ''' <summary>
    ''' The quota of pUI that pays: of the chosen role when given, else the largest share, valid at Data.
    ''' </summary>
    Public Function TrovaQuotaUI(ByVal pUI As CUnitàImmobiliare) As CQuotaPersona
        ' Stays Nothing until some quota passes every filter. Nothing is also returned when the
        ' unit or the year is unassigned.
        Dim lMigliore As CQuotaPersona = Nothing
        If Not AssignedAndSet(pUI) OrElse Not AssignedAndSet(Me.LinkEsercizio) Then Return Nothing
        ' Only the year's valid quotas are scanned. Each must belong to pUI (compared by Id) and
        ' be valid at Data.
        For Each lQP As CQuotaPersona In Me.LinkEsercizio.QuotePersona.Validi(True)
            If Not AssignedAndSet(lQP.LinkUI) OrElse lQP.LinkUI.Id <> pUI.Id Then Continue For
            If Not lQP.ValidaAllaData(Me.Data) Then Continue For
            ' With a role chosen, quotas with no role or a different role are skipped. With no
            ' role chosen, quotas of any role qualify.
            If AssignedAndSet(Me.LinkTipoRuolo) AndAlso (Not AssignedAndSet(lQP.LinkTipoRuolo) OrElse lQP.LinkTipoRuolo.Id <> Me.LinkTipoRuolo.Id) Then Continue For
            ' The comparison is strict, so on equal shares the first quota met wins. With shares
            ' 50 and 50 the first is kept; with 30 then 70 the 70 replaces it.
            If lMigliore Is Nothing OrElse lQP.Percentuale > lMigliore.Percentuale Then lMigliore = lQP
        Next
        Return lMigliore
    End Function

    ''' <summary>Builds the entry (not saved); pLog receives the units left out.</summary>
    Public Function CreaRegistrazione(ByRef pLog As List(Of CMessaggio)) As CRegistrazioneContabile
        ' pLog is passed ByRef and created here when Nothing, so the caller always gets a list
        ' back to inspect.
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        Dim lReg As New CRegistrazioneContabile
        lReg.LinkEsercizio = Me.LinkEsercizio
        ' The entry type is the catalogue item whose Valore equals the integer of eTRC_Consuntivo
        ' written as a string.
        lReg.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)), False, "", False, "")
        lReg.Data = Me.Data
        lReg.Descrizione = Me.Descrizione
        lReg.Numero = lReg.GetNuovoNumeroRegistrazione()

        If AssignedAndSet(Me.LinkContatoreLettura) Then
            ' Keyed by quota Id, so units paid by the same quota share one line instead of getting
            ' one line each.
            Dim lPerQuota As New Dictionary(Of Integer, CRegistrazioneContabile_Dettaglio)
            For Each lLetturaUI As CContatore_Lettura_UI In Me.LinkContatoreLettura.LettureUI
                ' Each unit's total is rounded to cents, halves away from zero: 12.345 becomes
                ' 12.35 and -0.005 becomes -0.01. A total such as 0.004 rounds to 0 and the unit
                ' is skipped.
                Dim lImporto As Decimal = Math.Round(lLetturaUI.ImportoTotale, 2, MidpointRounding.AwayFromZero)
                If lImporto = 0 Then Continue For
                Dim lQuota As CQuotaPersona = TrovaQuotaUI(lLetturaUI.LinkUI)
                ' A unit with no paying quota is logged with its amount and charged nowhere, so
                ' the entry total falls short of the reading by that amount.
                If lQuota Is Nothing Then
                    pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, lLetturaUI.LinkUI.CreaDescrizioneBreve(), "Nessun nominativo a cui addebitare " & FormattaValuta(lImporto, True), "", False))
                    Continue For
                End If
                Dim lRiga As CRegistrazioneContabile_Dettaglio = Nothing
                ' The first unit of a quota creates its line with sub-account and description;
                ' later units only add to it. Units A at 10.00 and B at 5.50, both paid by quota
                ' 7, give one line of 15.50.
                If Not lPerQuota.TryGetValue(lQuota.Id, lRiga) Then
                    lRiga = lReg.Dettagli.AggiungiNuovo()
                    lRiga.LinkQuota = lQuota
                    lRiga.LinkSottocapitolo = Me.LinkSottocapitolo
                    lRiga.Descrizione = Me.Descrizione
                    lPerQuota.Add(lQuota.Id, lRiga)
                End If
                lRiga.Importo += lImporto
            Next
        Else
            ' Without a reading there is exactly one line. The sub-account is copied even when
            ' unassigned, and VerificaElemento has already required at least one of sub-account or
            ' quota.
            Dim lRiga As CRegistrazioneContabile_Dettaglio = lReg.Dettagli.AggiungiNuovo()
            lRiga.LinkSottocapitolo = Me.LinkSottocapitolo
            If AssignedAndSet(Me.LinkQuota) Then lRiga.LinkQuota = Me.LinkQuota
            lRiga.Descrizione = Me.Descrizione
            lRiga.Importo = Me.Importo
        End If
        ' The total is recomputed from the lines, so in the reading case it equals the sum of the
        ' rounded per-unit amounts.
        lReg.Importo = lReg.GetImporto()
        Return lReg
    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure, which shows its message and returns
    ''' False.
    ''' </summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        If Not AssignedAndSet(Me.LinkEsercizio) Then
            MSMsgBox("Indicare l'esercizio", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        If Me.Data = Date.MinValue Then
            MSMsgBox("Indicare la data dell'addebito", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' Amount and target are required only without a reading; with a reading both come from the
        ' reading and the quotas.
        If Not AssignedAndSet(Me.LinkContatoreLettura) Then
            If Me.Importo = 0 Then
                MSMsgBox("Indicare l'importo da addebitare", Me, MsgBoxStyle.Exclamation)
                Return False
            End If
            If Not AssignedAndSet(Me.LinkQuota) AndAlso Not AssignedAndSet(Me.LinkSottocapitolo) Then
                MSMsgBox("Indicare il sottoconto o il nominativo a cui addebitare", Me, MsgBoxStyle.Exclamation)
                Return False
            End If
        End If
        ' A chosen quota must belong to the chosen year; a quota whose year is unassigned passes
        ' this check.
        If AssignedAndSet(Me.LinkQuota) AndAlso AssignedAndSet(Me.LinkQuota.LinkEsercizio) AndAlso Me.LinkQuota.LinkEsercizio.Id <> Me.LinkEsercizio.Id Then
            MSMsgBox("Il nominativo scelto non appartiene all'esercizio", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The base checks run only after all of this class's own checks have passed.
        Return MyBase.VerificaElemento(vSender)
    End Function

    ''' <summary>Records the entry; units without a quota are listed and the user may stop.</summary>
    Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
        ' Validation comes first, because CreaRegistrazione relies on the year and either the
        ' reading or the amount being set.
        If Not VerificaElemento(vSender) Then Return SqlRisultato.srValidazioneFallita
        Dim lLog As New List(Of CMessaggio)
        Dim lReg As CRegistrazioneContabile = CreaRegistrazione(lLog)
        ' Only valid lines count. A reading where every unit rounds to zero or lacks a quota
        ' produces no lines and the save stops here.
        If lReg.Dettagli.Validi(True).Count = 0 Then
            MSMsgBox("Nessun importo da addebitare", Me, MsgBoxStyle.Exclamation)
            Return SqlRisultato.srValidazioneFallita
        End If
        ' Each log entry is one unit left out. The save goes on only if the user answers Yes.
        If lLog.Count > 0 Then
            If MSMsgBox(lLog.Count & " unità non hanno un nominativo a cui addebitare il consumo e saranno escluse. Continuare?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                Return SqlRisultato.srValidazioneFallita
            End If
        End If
        ' Only the entry is saved, together with its lines; this element is never passed to
        ' MyBase.Persisti. vAncheFigli, vOptimisticLock, vRefreshControls and pCaricaCache are not
        ' forwarded.
        Dim lRis As SqlRisultato = lReg.Persisti(True, vLog, vNoTrans, vSender)
        If lRis = SqlRisultato.srOk Then fRegistrazione = lReg
        Return lRis
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Addebito utenza"
    End Function
End Class
