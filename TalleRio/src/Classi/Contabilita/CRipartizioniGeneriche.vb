''' <summary>
''' A free allocation of amounts outside the accounts (e.g. a quote to share): its lines
''' (Dettagli) are split by Ripartisci over the people of the year of their tables, grouped as
''' TipoRaggruppamento says.
''' </summary>
Public Class CRipartizioniGeneriche
    Inherits CVirtualElement

    ''' <summary>
    ''' Filled through the Dettagli getter, never set directly.
    ''' </summary>
    Private fDettagli As CPerDetails
    ''' <summary>
    ''' Nothing until the first Ripartisci; each later call replaces it with a new CRipartizioni.
    ''' </summary>
    Private fRisultato As CRipartizioni

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Ripartizioni generiche"
        With ElencoCampi
            ' The year used for lines of a person. When it is not set, Ripartisci falls back to
            ' the year of the line's millesimal table.
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
            ' Stored as an integer and copied into CRipartizioni.TipoRaggruppamento. With
            ' eTRR_Normale the result keeps only the totals per quota, not the lines.
            .CreaEAggiungiCampo("Tipo_Raggruppamento", PerFieldType.ftInteger, 0, False, True, eTipoRaggruppamentoRipartizione.eTRR_PerAnagrafica)
            ' Date.MinValue leaves CRipartizioni to read the millesimi at the end of each amount's
            ' period.
            .CreaEAggiungiCampo("Millesimi_Alla_Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Padre", getCampo("Id"), "", "", ""))
        ' Lines are joined to this record through Id_Padre = Id. AutoCaricamento is off, so they
        ' are loaded through the Dettagli getter.
        lDS.AggiungiDettagli(0, 0, GetType(CRipartizioneGenerica), lJoins, "Importi da ripartire", False).AutoCaricamento = False
    End Sub

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property MillesimiAllaData As Date
        Get
            Return Me.getCampo("Millesimi_Alla_Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Millesimi_Alla_Data").AsDateTime = value
        End Set
    End Property

    Public Property TipoRaggruppamento As eTipoRaggruppamentoRipartizione
        Get
            Return CType(Me.getCampo("Tipo_Raggruppamento").AsInteger, eTipoRaggruppamentoRipartizione)
        End Get
        Set(value As eTipoRaggruppamentoRipartizione)
            Me.getCampo("Tipo_Raggruppamento").AsInteger = value
        End Set
    End Property

    Public ReadOnly Property Dettagli As CPerDetails
        Get
            ' Every read of Dettagli goes through ElencoDettagli.Carica before fDettagli is
            ' returned.
            ElencoDettagli.Carica(fDettagli, GetType(CRipartizioneGenerica), True)
            Return fDettagli
        End Get
    End Property

    ''' <summary>The result of the last Ripartisci.</summary>
    Public ReadOnly Property Risultato As CRipartizioni
        Get
            Return fRisultato
        End Get
    End Property

    ''' <summary>Splits every line; a line of a person goes to that person's quotas in the year, by their percentages.</summary>
    Public Function Ripartisci(ByVal pMostraLog As Boolean) As CRipartizioni
        ' A new CRipartizioni is built on each call, so no earlier shares or totals carry over.
        Dim lRip As New CRipartizioni
        lRip.TipoRaggruppamento = Me.TipoRaggruppamento
        lRip.IncludiMillesimiAllaData = Me.MillesimiAllaData
        For Each lDett As CRipartizioneGenerica In Me.Dettagli.Validi(True)
            ' A person's line is turned into personal charges, one per quota, weighted by
            ' percentage. For example, Importo 100 with quotas of 50 and 25 (total 75) gives
            ' 66.666… and 33.333…, which the cent rounding then makes 66.67 and 33.33.
            If AssignedAndSet(lDett.LinkAnagrafica) Then
                Dim lEsercizio As CEsercizio = Me.LinkEsercizio
                If Not AssignedAndSet(lEsercizio) AndAlso AssignedAndSet(lDett.LinkTabellaMillesimale) Then lEsercizio = lDett.LinkTabellaMillesimale.LinkEsercizio
                ' With no year from either source, the line is skipped without a LOG message.
                If Not AssignedAndSet(lEsercizio) Then Continue For
                Dim lQuote As CPerCollection = lEsercizio.GetQuoteDellaPersona(lDett.LinkAnagrafica, Nothing, Nothing, True)
                Dim lTotale As Double = lQuote.SommaDiCampo("Percentuale")
                For Each lQP As CQuotaPersona In lQuote
                    ' Quotas whose percentages sum to zero would divide by zero, so the line adds
                    ' nothing and is left unsplit.
                    If lTotale = 0 Then Exit For
                    lRip.AggiungiImportoDaRipartire(CDbl(lDett.Importo) * lQP.Percentuale / lTotale, Nothing, lDett.DataInizio, lDett.DataFine, lDett.Descrizione, Nothing, Nothing, Nothing, lQP)
                Next
            Else
                ' The table is passed as both the millesimal table and the group table. A line
                ' without a table is logged by RipartisciImporto as not split.
                lRip.AggiungiImportoDaRipartire(CDbl(lDett.Importo), lDett.LinkTabellaMillesimale, lDett.DataInizio, lDett.DataFine, lDett.Descrizione, lDett.LinkTabellaMillesimale)
            End If
        Next
        ' Runs without progress reporting and empties lRip.DaRipartire once done.
        lRip.Ripartisci(pMostraLog)
        fRisultato = lRip
        Return lRip
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.NomeSingolo
    End Function
End Class
