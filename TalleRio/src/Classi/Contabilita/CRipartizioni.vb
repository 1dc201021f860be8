''' <summary>
''' An allocation: amounts are added with AggiungiImportoDaRipartire, then Ripartisci splits each one
''' over the people of the year and collects the result in ImportiRipartiti, one CRipartizione a key
''' (the unit's AggiornaRipartizione builds the key from TipoRaggruppamento and Evidenzia).
''' An amount with a millesimal table is split by the units' millesimi in force at the reference date,
''' then by the role percentages of each unit's millesimi, then among the quotas of that role by their
''' percentage and the days they cover of the amount's period. An amount given to a quota goes to it
''' whole. Shares are rounded to the cent; the remainder goes to the largest share.
''' </summary>
Public Class CRipartizioni

    Private fDaRipartire As New List(Of CRipartizione_DaRipartire)
    Private fImportiRipartiti As CPerCollection
    Private fScale As CPerCollection
    Private fQuotePersona As CPerCollection
    Private fTotaliPerQuota As New Dictionary(Of Integer, Decimal)

    Public Property TipoRaggruppamento As eTipoRaggruppamentoRipartizione = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona
    Public Property Evidenzia As eEvidenziaRipartizione = eEvidenziaRipartizione.eER_Nessuno
    ''' <summary>The date the millesimi are read at; Nothing: the end of each amount's period.</summary>
    Public Property IncludiMillesimiAllaData As Date
    Public Property GruppoPersoneInterniComeGeCo2000 As Boolean
    Public Property GruppoPersoneConDettagli As Boolean
    ''' <summary>The millesimi of a line count only for the owner's role ("PR").</summary>
    Public Property MillesimiSoloAlProprietario As Boolean
    ''' <summary>Keep lines whose amount is zero.</summary>
    Public Property PermettiImportiNulli As Boolean
    ''' <summary>The keys of ImportiRipartiti, position by position.</summary>
    Public ReadOnly Property Indici As New List(Of String)
    Public ReadOnly Property LOG As New List(Of CMessaggio)

    Public Sub New()
        fImportiRipartiti = New CPerCollection(GetType(CRipartizione))
        fScale = New CPerCollection(GetType(CScala))
        fQuotePersona = New CPerCollection(GetType(CQuotaPersona))
    End Sub

    Public ReadOnly Property ImportiRipartiti As CPerCollection
        Get
            Return fImportiRipartiti
        End Get
    End Property

    ''' <summary>Only units of these stairs take part (empty: all).</summary>
    Public ReadOnly Property Scale As CPerCollection
        Get
            Return fScale
        End Get
    End Property

    ''' <summary>Only these quotas keep their lines (empty: all).</summary>
    Public ReadOnly Property QuotePersona As CPerCollection
        Get
            Return fQuotePersona
        End Get
    End Property

    Public ReadOnly Property DaRipartire As List(Of CRipartizione_DaRipartire)
        Get
            Return fDaRipartire
        End Get
    End Property

    Public Function AggiungiImportoDaRipartire(ByVal pImporto As Double, ByVal pTabella As CTabellaMillesimale, ByVal pDataInizio As Date, ByVal pDataFine As Date,
                                              Optional ByVal pDescrizione As String = "", Optional ByVal pTabellaGruppo As CTabellaMillesimale = Nothing,
                                              Optional ByVal pCapitolo As CCapitolo = Nothing, Optional ByVal pSottocapitolo As CSottocapitolo = Nothing,
                                              Optional ByVal pQuotaPersona As CQuotaPersona = Nothing, Optional ByVal pFinePeriodo As Boolean = False) As CRipartizione_DaRipartire
        Dim lDa As New CRipartizione_DaRipartire
        lDa.Importo = CDec(pImporto)
        If Assigned(pTabella) Then lDa.LinkTabellaMillesimale = pTabella
        lDa.DataInizio = pDataInizio
        lDa.DataFine = pDataFine
        lDa.Descrizione = pDescrizione
        If Assigned(pTabellaGruppo) Then lDa.LinkTabellaGruppo = pTabellaGruppo
        If Assigned(pCapitolo) Then lDa.LinkCapitolo = pCapitolo
        If Assigned(pSottocapitolo) Then lDa.LinkSottocapitolo = pSottocapitolo
        If Assigned(pQuotaPersona) Then lDa.LinkQuotaPersona = pQuotaPersona
        lDa.FinePeriodo = pFinePeriodo
        fDaRipartire.Add(lDa)
        Return lDa
    End Function

    ''' <summary>A share computed for one quota, before rounding.</summary>
    Private Class CQuotaCalcolata
        Public Millesimo As CMillesimiUI
        Public UI As CUnitàImmobiliare
        Public Quota As CQuotaPersona
        Public Percentuale As CPercentualeRuoli
        Public Importo As Decimal
    End Class

    ''' <summary>Splits every amount added so far; with pMostraLog the problems met are shown at the end.</summary>
    Public Sub Ripartisci(ByVal pMostraLog As Boolean, Optional ByRef pProgressoOperazione As CProgressoOperazione = Nothing, Optional ByVal pValoreProgressoDaCoprire As Double = 0)
        Dim lValore As Double = 0
        Dim lPasso As Double = 0
        If Assigned(pProgressoOperazione) Then
            lValore = pProgressoOperazione.ValoreAttuale
            If fDaRipartire.Count > 0 Then lPasso = pValoreProgressoDaCoprire / fDaRipartire.Count
        End If

        For Each lDa As CRipartizione_DaRipartire In fDaRipartire
            If lDa.Importo <> 0 OrElse Me.PermettiImportiNulli OrElse lDa.FinePeriodo Then
                RipartisciImporto(lDa)
            End If
            If Assigned(pProgressoOperazione) Then
                lValore += lPasso
                pProgressoOperazione.Aggiorna(lValore, , "Ripartizione " & lDa.Descrizione)
            End If
        Next
        fDaRipartire.Clear()

        If pMostraLog AndAlso Me.LOG.Count > 0 Then
            Dim lFrm As New frmMessaggio
            lFrm.Carica(eTipoFrmMessaggio.Generico, Me.LOG, "Ripartizione", "Durante la ripartizione sono stati rilevati i seguenti problemi")
        End If
    End Sub

    Private Sub RipartisciImporto(ByVal pDa As CRipartizione_DaRipartire)
        Dim lQuote As List(Of CQuotaCalcolata)

        If AssignedAndSet(pDa.LinkQuotaPersona) Then
            ' A personal charge: the whole amount to that quota.
            Dim lQ As New CQuotaCalcolata
            lQ.Quota = pDa.LinkQuotaPersona
            lQ.UI = pDa.LinkQuotaPersona.LinkUI
            lQ.Importo = pDa.Importo
            lQuote = New List(Of CQuotaCalcolata) From {lQ}
        ElseIf AssignedAndSet(pDa.LinkTabellaMillesimale) Then
            lQuote = CalcolaQuoteDaMillesimi(pDa)
        Else
            LOG_AggiungiMessaggio(Me.LOG, New CMessaggio(My.Resources.Lvw_Warning16, "Importo " & FormattaValuta(pDa.Importo, True) & " senza tabella millesimale né nominativo: non ripartito", pDa.Descrizione, ""), 999)
            Exit Sub
        End If

        If lQuote.Count = 0 Then
            LOG_AggiungiMessaggio(Me.LOG, New CMessaggio(My.Resources.Lvw_Warning16, "Importo " & FormattaValuta(pDa.Importo, True) & ": nessun nominativo a cui ripartirlo", pDa.Descrizione, ""), 999)
            Exit Sub
        End If

        ArrotondaAlCentesimo(lQuote, pDa.Importo)

        Dim lTestoPeriodo As String
        For Each lQ As CQuotaCalcolata In lQuote
            lTestoPeriodo = lQ.Quota.GetTestoPeriodo(True)
            ' With no grouping (eTRR_Normale) only the totals per quota are kept.
            If Me.TipoRaggruppamento <> eTipoRaggruppamentoRipartizione.eTRR_Normale Then
                Dim lMini As CMini_QuotaPersona = CreaMiniQuota(lQ.Quota)
                lQ.UI.AggiornaRipartizione(lQ.Millesimo, Me, lQ.Importo, pDa, lMini, lQ.Percentuale, lTestoPeriodo)
            End If
            If fTotaliPerQuota.ContainsKey(lQ.Quota.Id) Then
                fTotaliPerQuota(lQ.Quota.Id) += lQ.Importo
            Else
                fTotaliPerQuota.Add(lQ.Quota.Id, lQ.Importo)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The shares of an amount with a millesimal table, unrounded: unit by millesimi at the
    ''' reference date, role by the unit's role percentages, quota by percentage times days.
    ''' </summary>
    Private Function CalcolaQuoteDaMillesimi(ByVal pDa As CRipartizione_DaRipartire) As List(Of CQuotaCalcolata)
        Dim lRisultato As New List(Of CQuotaCalcolata)
        Dim lTabella As CTabellaMillesimale = pDa.LinkTabellaMillesimale
        Dim lEsercizio As CEsercizio = lTabella.LinkEsercizio
        Dim lDataI As Date = pDa.DataInizio
        Dim lDataF As Date = pDa.DataFine
        Dim lData As Date
        Dim lRighe As New List(Of CMillesimiUI)
        Dim lTotale As Double = 0

        If lDataI = Date.MinValue OrElse lDataI.Year < 1900 Then lDataI = lEsercizio.DataInizio
        If lDataF = Date.MinValue OrElse lDataF.Year > 9000 Then lDataF = lEsercizio.DataFine
        If lDataF > lEsercizio.DataFine Then lDataF = lEsercizio.DataFine
        If lDataI < lEsercizio.DataInizio Then lDataI = lEsercizio.DataInizio
        lData = If(Me.IncludiMillesimiAllaData <> Date.MinValue, Me.IncludiMillesimiAllaData, lDataF)
        If lData > lEsercizio.DataFine Then lData = lEsercizio.DataFine

        For Each lMill As CMillesimiUI In lTabella.Millesimi
            If lMill.Valido AndAlso lMill.Millesimi <> 0 AndAlso AssignedAndSet(lMill.LinkUI) AndAlso lMill.DataInizio <= lData AndAlso lData <= lMill.DataFine Then
                If Me.Scale.Count = 0 OrElse lMill.LinkUI.UsaConQuesteScale(Me.Scale) Then
                    lRighe.Add(lMill)
                    lTotale += lMill.Millesimi
                End If
            End If
        Next
        If lTotale = 0 Then Return lRisultato

        For Each lMill As CMillesimiUI In lRighe
            Dim lImportoUI As Decimal = CDec(pDa.Importo * lMill.Millesimi / lTotale)
            ' The unit's share goes to the roles by the percentages of its millesimi; a unit without
            ' role percentages goes to all its quotas, whatever their role.
            Dim lRuoli As New List(Of CPercentualeRuoli)
            For Each lPerc As CPercentualeRuoli In lMill.Percentuali
                If lPerc.Percentuale <> 0 AndAlso AssignedAndSet(lPerc.LinkTipoRuolo) Then lRuoli.Add(lPerc)
            Next
            If lRuoli.Count = 0 Then lRuoli.Add(Nothing)
            For Each lPerc As CPercentualeRuoli In lRuoli
                Dim lImportoRuolo As Decimal = If(lPerc Is Nothing, lImportoUI, CDec(lImportoUI * lPerc.Percentuale / 100))
                Dim lCandidate As New List(Of CQuotaPersona)
                Dim lPesi As New List(Of Double)
                Dim lTotPesi As Double = 0
                For Each lQuota As CQuotaPersona In lEsercizio.QuotePersona
                    If Not lQuota.Valido OrElse Not AssignedAndSet(lQuota.LinkUI) OrElse lQuota.LinkUI.Id <> lMill.LinkUI.Id Then Continue For
                    If lPerc IsNot Nothing AndAlso (Not AssignedAndSet(lQuota.LinkTipoRuolo) OrElse lQuota.LinkTipoRuolo.Valore <> lPerc.LinkTipoRuolo.Valore) Then Continue For
                    Dim lGiorni As Double = GiorniComuni(lQuota, lDataI, lDataF, lEsercizio)
                    If lGiorni <= 0 OrElse lQuota.Percentuale = 0 Then Continue For
                    lCandidate.Add(lQuota)
                    lPesi.Add(lQuota.Percentuale * lGiorni)
                    lTotPesi += lQuota.Percentuale * lGiorni
                Next
                If lTotPesi = 0 Then
                    LOG_AggiungiMessaggio(Me.LOG, New CMessaggio(My.Resources.Lvw_Warning16, "Int. " & lMill.LinkUI.GetStringaInterno() & ": nessun nominativo" & If(lPerc Is Nothing, "", " con ruolo " & lPerc.LinkTipoRuolo.Valore) & " nel periodo", pDa.Descrizione, ""), 999)
                    Continue For
                End If
                For i As Integer = 0 To lCandidate.Count - 1
                    Dim lQ As New CQuotaCalcolata
                    lQ.Millesimo = lMill
                    lQ.UI = lMill.LinkUI
                    lQ.Quota = lCandidate(i)
                    lQ.Percentuale = lPerc
                    lQ.Importo = CDec(lImportoRuolo * lPesi(i) / lTotPesi)
                    lRisultato.Add(lQ)
                Next
            Next
        Next
        Return lRisultato
    End Function

    ''' <summary>The days of [pDataI, pDataF] in which the quota is in force (inclusive).</summary>
    Private Shared Function GiorniComuni(ByVal pQuota As CQuotaPersona, ByVal pDataI As Date, ByVal pDataF As Date, ByVal pEsercizio As CEsercizio) As Double
        Dim lInizio As Date = pQuota.DataInizio
        Dim lFine As Date = pQuota.DataFine
        If lInizio = Date.MinValue Then lInizio = pEsercizio.DataInizio
        If lFine = Date.MinValue Then lFine = pEsercizio.DataFine
        If lInizio < pDataI Then lInizio = pDataI
        If lFine > pDataF Then lFine = pDataF
        If lFine < lInizio Then Return 0
        Return (lFine.Date - lInizio.Date).TotalDays + 1
    End Function

    ''' <summary>Rounds each share to the cent and gives the difference from pTotale to the largest share.</summary>
    Private Shared Sub ArrotondaAlCentesimo(ByVal pQuote As List(Of CQuotaCalcolata), ByVal pTotale As Decimal)
        Dim lSomma As Decimal = 0
        Dim lMaggiore As CQuotaCalcolata = Nothing
        For Each lQ As CQuotaCalcolata In pQuote
            lQ.Importo = Math.Round(lQ.Importo, 2, MidpointRounding.AwayFromZero)
            lSomma += lQ.Importo
            If lMaggiore Is Nothing OrElse Math.Abs(lQ.Importo) > Math.Abs(lMaggiore.Importo) Then lMaggiore = lQ
        Next
        If lMaggiore IsNot Nothing AndAlso lSomma <> Math.Round(pTotale, 2, MidpointRounding.AwayFromZero) Then
            lMaggiore.Importo += Math.Round(pTotale, 2, MidpointRounding.AwayFromZero) - lSomma
        End If
    End Sub

    Private Shared Function CreaMiniQuota(ByVal pQuota As CQuotaPersona) As CMini_QuotaPersona
        Dim lMini As New CMini_QuotaPersona
        lMini.LinkQuotaPersona = pQuota
        lMini.IdQuotaPersona = pQuota.Id
        If AssignedAndSet(pQuota.LinkUI) Then lMini.IdUI = pQuota.LinkUI.Id
        If AssignedAndSet(pQuota.LinkEsercizio) Then
            lMini.IdEsercizio = pQuota.LinkEsercizio.Id
            lMini.Esercizio_DataFine = pQuota.LinkEsercizio.DataFine
        End If
        If AssignedAndSet(pQuota.LinkAnagrafica) Then
            lMini.IdAnagrafica = pQuota.LinkAnagrafica.Id
            lMini.RagioneSociale = pQuota.LinkAnagrafica.RagioneSociale
        End If
        lMini.Percentuale = pQuota.Percentuale
        lMini.DataInizio = pQuota.DataInizio
        lMini.DataFine = pQuota.DataFine
        If AssignedAndSet(pQuota.LinkTipoRuolo) Then
            lMini.Ruolo_Valore = pQuota.LinkTipoRuolo.Valore
            lMini.Ruolo_DescrizioneBreve = pQuota.LinkTipoRuolo.Descrizione
        End If
        Return lMini
    End Function

    ''' <summary>The total allocated to the given quota, whatever the grouping of the lines.</summary>
    Public Function GetImportoQuotaPersona(ByVal pQuota As CQuotaPersona) As Decimal
        If fTotaliPerQuota.ContainsKey(pQuota.Id) Then Return fTotaliPerQuota(pQuota.Id)
        Return 0
    End Function

    ''' <summary>The sum of all allocated lines.</summary>
    Public Function GetTotaleRipartito() As Decimal
        Dim lTotale As Decimal = 0
        For Each lRip As CRipartizione In fImportiRipartiti
            lTotale += lRip.Importo
        Next
        Return lTotale
    End Function

End Class
