''' <summary>
''' An owner's statement up to DataFine over the chosen years and quotas: instalments with what is
''' still due on them, payments made (grouped per entry with RaggruppaVersamenti), personal
''' expenses with IncludiSpesePersonali, and the total still to pay.
''' </summary>
Public Class CSituazionePersonale
    Inherits CVirtualElement

    ''' <summary>
    ''' fEsercizi and fQuotePersona are the inputs of the statement; fRate and fVersamenti are
    ''' computed from them on first use and stay Nothing until then or after Svuota.
    ''' </summary>
    Private fEsercizi As CPerCollection
    Private fQuotePersona As CPerCollection
    Private fRate As CPerCollection
    Private fVersamenti As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Situazione personale"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True)
            ' DataFine starts at today; a value of Date.MinValue removes the date limit in
            ' GetRate, Versamenti and TotaleDaVersare.
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Today.Date)
            ' Payments are grouped per entry by default; personal expenses are left out of the
            ' total unless Includi_Spese_Personali is set.
            .CreaEAggiungiCampo("Raggruppa_Versamenti", PerFieldType.ftStrBool, 1, False, True, "S")
            .CreaEAggiungiCampo("Includi_Spese_Personali", PerFieldType.ftStrBool, 1, False, True, "N")
        End With
        fEsercizi = New CPerCollection(GetType(CEsercizio))
        fQuotePersona = New CPerCollection(GetType(CQuotaPersona))
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return Me.getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    Public Property RaggruppaVersamenti As Boolean
        Get
            Return Me.getCampo("Raggruppa_Versamenti").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Raggruppa_Versamenti").AsBoolean = value
        End Set
    End Property

    Public Property IncludiSpesePersonali As Boolean
        Get
            Return Me.getCampo("Includi_Spese_Personali").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Includi_Spese_Personali").AsBoolean = value
        End Set
    End Property

    Public Property Esercizi As CPerCollection
        Get
            Return fEsercizi
        End Get
        Set(value As CPerCollection)
            ' Assigning Nothing leaves an empty collection, so fEsercizi is never Nothing; the
            ' caches are dropped, but quotas already in fQuotePersona stay until cleared.
            fEsercizi = If(value, New CPerCollection(GetType(CEsercizio)))
            Svuota()
        End Set
    End Property

    ''' <summary>
    ''' The quotas of the statement; when none is given, those of LinkAnagrafica in the years, or in every open year
    ''' when no year is given (as the menu opens the statement).
    ''' </summary>
    Public ReadOnly Property QuotePersona As CPerCollection
        Get
            ' Quotas are filled only while the list is empty and a person is set: with no year
            ' given they are loaded from the database for every active year, otherwise they are
            ' picked among the valid quotas of the given years; without a person, or with quotas
            ' already present, the list is returned as it stands.
            If fQuotePersona.Count = 0 AndAlso AssignedAndSet(Me.LinkAnagrafica) AndAlso fEsercizi.Count = 0 Then
                Dim lColl As New CPerCollection(True, Me, MainDB)
                lColl.CaricaElementi(GetType(CQuotaPersona))
                lColl.ListaOrdinamenti.Clear()
                lColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", Me.LinkAnagrafica.Id)
                ' Links the esercizi table to the quota's year, so that the next filter can keep
                ' only years whose attivo flag is "S".
                lColl.ListaCondizioni.AggiungiFiltro("esercizi", "id", " = ", "quotepersona.id_esercizio")
                lColl.ListaCondizioni.AggiungiFiltro("esercizi", "attivo", " = ", MainDB.SqlString("S"))
                lColl.Carica()
                For Each lQP As CQuotaPersona In lColl
                    fQuotePersona.AggiungiNuovo(lQP, -1, Nothing, True, Nothing, True)
                Next
            ElseIf fQuotePersona.Count = 0 AndAlso AssignedAndSet(Me.LinkAnagrafica) Then
                For Each lEs As CEsercizio In fEsercizi
                    For Each lQP As CQuotaPersona In lEs.QuotePersona.Validi(True)
                        ' Only quotas whose person is set and has the same id as the statement's
                        ' are kept.
                        If AssignedAndSet(lQP.LinkAnagrafica) AndAlso lQP.LinkAnagrafica.Id = Me.LinkAnagrafica.Id Then fQuotePersona.AggiungiNuovo(lQP, -1, Nothing, True, Nothing, True)
                    Next
                Next
            End If
            Return fQuotePersona
        End Get
    End Property

    ''' <summary>Forgets what was computed (after a change of years, quotas or date).</summary>
    Public Sub Svuota()
        ' Only the computed lists are dropped; the quotas stay, so a change of person also needs
        ' PreparaPerStampa or a cleared quota list.
        fRate = Nothing
        fVersamenti = Nothing
    End Sub

    Private Function ListaIdQuote() As String
        Dim lLista As New List(Of String)
        For Each lQP As CPerElement In Me.QuotePersona
            ' Quotas with id 0 are skipped; with none left the result is "", which GetRate turns
            ' into an empty collection instead of an "In ()" query.
            If lQP.Id <> 0 Then lLista.Add(CStr(CInt(lQP.Id)))
        Next
        Return String.Join(", ", lLista)
    End Function

    ''' <summary>The instalments (not cancelled) of the quotas due by DataFine, by date.</summary>
    Public Function GetRate() As CPerCollection
        If fRate Is Nothing Then
            Dim lIds As String = ListaIdQuote()
            ' No usable quota ids: an empty collection is cached so the query is not tried again
            ' until Svuota.
            If lIds = "" Then
                fRate = New CPerCollection(GetType(CRata))
            Else
                fRate = New CPerCollection(True, Me, MainDB)
                Dim lSql As String = "Select rate.* From rate, gruppiratequotepersone g, gruppirateanagrafica ga"
                lSql &= " Where rate.id_gruppo_rate_quota_persona = g.id And g.id_gruppo_rate_anagrafica = ga.id"
                lSql &= " And g.id_quota_persona In (" & lIds & ")"
                ' An instalment is left out when it, its quota group or its person group is
                ' cancelled; a null flag counts as not cancelled.
                lSql &= " And coalesce(rate.annullata, 'N') <> 'S' And coalesce(g.annullata, 'N') <> 'S' And coalesce(ga.annullata, 'N') <> 'S'"
                If Me.DataFine <> Date.MinValue Then lSql &= " And rate.data <= " & MainDB.SqlDate(Me.DataFine)
                lSql &= " Order By rate.data, rate.numero"
                fRate.CaricaDaQuery(lSql, False, MainDB, GetType(CRata))
            End If
        End If
        Return fRate
    End Function

    ''' <summary>The payments made by the quotas up to DataFine; one per entry with RaggruppaVersamenti, else one per line.</summary>
    Public ReadOnly Property Versamenti As CPerCollection
        Get
            ' For each quota, every payment line is read; lines without an entry, or whose entry
            ' is dated after DataFine, are skipped.
            If fVersamenti Is Nothing Then
                fVersamenti = New CPerCollection(GetType(CSituazionePersonale_Dettaglio))
                ' Keyed by entry id and used only while grouping, so that every further line of an
                ' already met entry adds to its row.
                Dim lPerRegistrazione As New Dictionary(Of Integer, CSituazionePersonale_Dettaglio)
                For Each lQP As CQuotaPersona In Me.QuotePersona
                    For Each lRiga As CRegistrazioneContabile_Dettaglio In lQP.GetVersamenti(True)
                        Dim lReg As CRegistrazioneContabile = lRiga.LinkRegistrazioneContabile
                        If Not AssignedAndSet(lReg) Then Continue For
                        If Me.DataFine <> Date.MinValue AndAlso lReg.Data > Me.DataFine Then Continue For
                        Dim lDett As CSituazionePersonale_Dettaglio = Nothing
                        ' Example: an entry paying 30 on one quota and 20 on another of the same
                        ' person gives one row of 50 when grouping, two rows of 30 and 20
                        ' otherwise; the grouped row keeps the date, description and person of the
                        ' first line met.
                        If Me.RaggruppaVersamenti AndAlso lPerRegistrazione.TryGetValue(lReg.Id, lDett) Then
                            lDett.Importo += lRiga.Importo
                        Else
                            lDett = New CSituazionePersonale_Dettaglio
                            lDett.LinkRegistrazioneContabile = lReg
                            lDett.LinkAnagrafica = lQP.LinkAnagrafica
                            lDett.Data = lReg.Data
                            lDett.Descrizione = lReg.Descrizione
                            lDett.Importo = lRiga.Importo
                            fVersamenti.AggiungiNuovo(lDett, -1, Nothing, True, Nothing, True)
                            ' Rows are registered only when grouping, so without it every line
                            ' makes a new row.
                            If Me.RaggruppaVersamenti Then lPerRegistrazione.Add(lReg.Id, lDett)
                        End If
                    Next
                Next
            End If
            Return fVersamenti
        End Get
    End Property

    ''' <summary>
    ''' What is still to pay by DataFine: the balances of the instalments (without the credit
    ''' balance instalments when pEscludiRateCredito), plus the personal expenses with
    ''' IncludiSpesePersonali.
    ''' </summary>
    Public Function TotaleDaVersare(ByVal pEscludiRateCredito As Boolean) As Decimal
        Dim lTotale As Decimal = 0
        ' The instalments are already limited to DataFine by GetRate; the balance of each one is
        ' added as it is, with no sign check.
        For Each lRata As CRata In GetRate()
            If pEscludiRateCredito AndAlso lRata.Tipo = eTipoScadenzaRata.eTSR_SaldoPrecCredito Then Continue For
            lTotale += lRata.SaldoRata
        Next
        ' Personal expenses are not limited by the query, so their date is checked here; example:
        ' balances of 100 and 50 plus a personal expense of 20 dated by DataFine give 170.
        If Me.IncludiSpesePersonali Then
            For Each lQP As CQuotaPersona In Me.QuotePersona
                For Each lRiga As CRegistrazioneContabile_Dettaglio In lQP.SpesePersonali
                    ' With DataFine at Date.MinValue every line counts and its entry's date is not
                    ' read.
                    If Me.DataFine = Date.MinValue OrElse lRiga.LinkRegistrazioneContabile.Data <= Me.DataFine Then lTotale += lRiga.Importo
                Next
            Next
        End If
        Return lTotale
    End Function

    ''' <summary>The instalments grouped by due date (code and date), in date order.</summary>
    Public Function GetRatePerScadenza(ByVal pEscludiRateCredito As Boolean) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CSituazionePersonale_Dettaglio_RatePerScadenza))
        Dim lPerChiave As New Dictionary(Of String, CSituazionePersonale_Dettaglio_RatePerScadenza)
        For Each lRata As CRata In GetRate()
            If pEscludiRateCredito AndAlso lRata.Tipo = eTipoScadenzaRata.eTSR_SaldoPrecCredito Then Continue For
            ' Instalments with the same code and due day fall in one row, also when they come from
            ' different quotas; the same code on two days makes two rows.
            Dim lChiave As String = lRata.Codice & "|" & lRata.Data.ToString("yyyyMMdd")
            Dim lScad As CSituazionePersonale_Dettaglio_RatePerScadenza = Nothing
            If Not lPerChiave.TryGetValue(lChiave, lScad) Then
                lScad = New CSituazionePersonale_Dettaglio_RatePerScadenza
                lScad.Codice = lRata.Codice
                lScad.Data = lRata.Data
                lPerChiave.Add(lChiave, lScad)
                ' Rows are added when first met, so they follow the date order of GetRate.
                lColl.AggiungiNuovo(lScad, -1, Nothing, True, Nothing, True)
            End If
            lScad.Rate.AggiungiNuovo(lRata, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>The instalments of pRatePerScadenza grouped by their group of instalments, keeping the date order.</summary>
    Public Function GetRatePerGruppoRate(ByVal pRatePerScadenza As CPerCollection) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CSituazionePersonale_Dettaglio_RatePerGruppoRate))
        Dim lPerGruppo As New Dictionary(Of Integer, CSituazionePersonale_Dettaglio_RatePerGruppoRate)
        For Each lScad As CSituazionePersonale_Dettaglio_RatePerScadenza In pRatePerScadenza
            For Each lRata As CRata In lScad.Rate
                ' Each instalment must reach its group through both links, since none of them is
                ' checked here.
                Dim lGruppo As CGruppoRate = lRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate
                Dim lDett As CSituazionePersonale_Dettaglio_RatePerGruppoRate = Nothing
                ' Rows appear in the order of each group's first instalment; within a row the
                ' instalments keep the order of pRatePerScadenza.
                If Not lPerGruppo.TryGetValue(lGruppo.Id, lDett) Then
                    lDett = New CSituazionePersonale_Dettaglio_RatePerGruppoRate
                    lDett.LinkGruppoRate = lGruppo
                    lPerGruppo.Add(lGruppo.Id, lDett)
                    lColl.AggiungiNuovo(lDett, -1, Nothing, True, Nothing, True)
                End If
                lDett.Rate.AggiungiNuovo(lRata, -1, Nothing, True, Nothing, True)
            Next
        Next
        Return lColl
    End Function

    ''' <summary>The statement's prints, offered by its window: the personal statement of each year and the summary.</summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        ' The base list is loaded first; the two prints are added only when Sender is a procedure
        ' list.
        MyBase.DoLoadProcedure(Sender)
        Dim lProcedure As CPerProcedureList = Sender
        If Not Assigned(lProcedure) Then Exit Sub
        Dim lProcedura As New CPerProcedura(Me)
        lProcedura.Nome = "Stampa scheda personale"
        lProcedura.EventManager.OnEvent = AddressOf StampaSchedaPersonale
        lProcedure.Add(lProcedura)
        lProcedura = New CPerProcedura(Me)
        lProcedura.Nome = "Stampa riepilogo"
        lProcedura.EventManager.OnEvent = AddressOf StampaRiepilogo
        lProcedure.Add(lProcedura)
    End Sub

    ''' <summary>The person of the statement, alone in a list, as the print forms take it.</summary>
    Private Function CollAnagrafica() As CPerCollection
        Dim lColl As New CPerCollection(GetType(CAnagrafica))
        lColl.AggiungiNuovo(Me.LinkAnagrafica, -1, Nothing, True, Nothing, True)
        Return lColl
    End Function

    ''' <summary>Before a print from the window: forgets what was computed, and the quotas when the person was changed since.</summary>
    Private Sub PreparaPerStampa()
        Svuota()
        ' When no person is set, or any quota belongs to another person than the current one, the
        ' quotas are cleared so that QuotePersona reloads them for the current person; an empty
        ' list is left as it is.
        If fQuotePersona.Cast(Of CQuotaPersona).Any(Function(q) Not AssignedAndSet(Me.LinkAnagrafica) OrElse q.LinkAnagrafica.Id <> Me.LinkAnagrafica.Id) Then fQuotePersona.Clear()
    End Sub

    ''' <summary>The personal statement (frmOS_SchedaPersonaleRendiconto) of each year of the quotas, for their quotas.</summary>
    Public Sub StampaSchedaPersonale(ByVal vSender As Object)
        PreparaPerStampa()
        ' Reading QuotePersona here is what loads the quotas after PreparaPerStampa.
        If Not AssignedAndSet(Me.LinkAnagrafica) OrElse Me.QuotePersona.Count = 0 Then
            MSMsgBox("Scegliere un nominativo con quote negli esercizi", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        ' One report and one form per year: quotas in years 3, 3 and 5 give two prints, the first
        ' with two quotas.
        For Each lGruppo In Me.QuotePersona.Cast(Of CQuotaPersona).GroupBy(Function(q) CInt(q.LinkEsercizio.Id))
            Dim lEsercizio As CEsercizio = lGruppo.First.LinkEsercizio
            Dim lQuote As New CPerCollection(GetType(CQuotaPersona))
            For Each lQP As CQuotaPersona In lGruppo
                lQuote.AggiungiNuovo(lQP, -1, Nothing, True, Nothing, True)
            Next
            Dim lReport As New rptSchedaPersonaleRendiconto
            ' Print options take the studio's id, the year's condominium and the year.
            Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, lEsercizio.LinkCondominio, lEsercizio, "SCHEDA PERSONALE")
            Call New frmOS_SchedaPersonaleRendiconto().Mostra(lOpzioni, lReport, lEsercizio, CollAnagrafica(), lQuote)
        Next
    End Sub

    ''' <summary>The summary of the person's instalments and payments (frmOS_RiepilogoSituazionePersonale) over the groups of its instalments.</summary>
    Public Sub StampaRiepilogo(ByVal vSender As Object)
        PreparaPerStampa()
        Dim lGruppiRate As New CPerCollection(GetType(CGruppoRate))
        If AssignedAndSet(Me.LinkAnagrafica) Then
            For Each lRata As CRata In GetRate()
                Dim lGruppo As CGruppoRate = lRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate
                ' The groups are gathered without duplicates by a linear search on their id, in
                ' the order of their first instalment.
                If lGruppiRate.Cast(Of CGruppoRate).All(Function(g) g.Id <> lGruppo.Id) Then lGruppiRate.AggiungiNuovo(lGruppo, -1, Nothing, True, Nothing, True)
            Next
        End If
        If lGruppiRate.Count = 0 Then
            MSMsgBox("Scegliere un nominativo con rate negli esercizi", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        ' The year and condominium of the print come from the first group only, and no year is
        ' passed to the options.
        Dim lEsercizio As CEsercizio = CType(lGruppiRate(0), CGruppoRate).LinkEsercizio
        Dim lReport As New rptRiepilogoSituazionePersonale
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, lEsercizio.LinkCondominio, Nothing, "RIEPILOGO SITUAZIONE PERSONALE")
        ' The form gets all the quotas of the statement and the current accounts of that first
        ' year.
        Call New frmOS_RiepilogoSituazionePersonale().Mostra(lOpzioni, lReport, lGruppiRate, CollAnagrafica(), Me.QuotePersona, lEsercizio.GetContiCorrenti_BancaPosta(False, True))
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = "Situazione personale"
        ' Example result: "Situazione personale - " followed by the person's name, then " al " and
        ' DataFine in Italian format.
        If AssignedAndSet(Me.LinkAnagrafica) Then lTesto &= " - " & Me.LinkAnagrafica.RagioneSociale
        Return lTesto & " al " & FormattaData(Me.DataFine, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
