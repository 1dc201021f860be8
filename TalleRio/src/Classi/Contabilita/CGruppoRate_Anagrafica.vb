''' <summary>A person in a group of instalments, with the quotas the instalments are made for.</summary>
Public Class CGruppoRate_Anagrafica
    Inherits CPerElement

    ''' <summary>
    ''' Backing field for QuotePersona, passed to ElencoDettagli.Carica on every read of that
    ''' property.
    ''' </summary>
    Private fCollQuotePersona As CPerDetails

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Nominativi dei gruppi di rate"
        NomeTabella = "GruppiRateAnagrafica"
        NomeSingolo = "Nominativo del gruppo di rate"
        ' The sequence name is derived from the table name, giving "SeqGruppiRateAnagrafica".
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate", PerFieldType.ftInteger, GetType(CGruppoRate), "Gruppo rate", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, False, False, 0, "", Nothing)
            ' Cancellation is kept as a one-character string flag that defaults to "N".
            .CreaEAggiungiCampo("Annullata", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        ' The quotas listed are those whose Id_Gruppo_Rate_Anagrafica equals this row's Id.
        lJoins.Add(New CPerJoin("Id_Gruppo_Rate_Anagrafica", Me.getCampo("Id")))
        lDS.AggiungiDettagli(0, 0, GetType(CGruppoRate_QuotaPersona), lJoins, "Quote persona")
    End Sub

    Public ReadOnly Property QuotePersona As CPerDetails
        Get
            ' Carica runs on every read, so AggiungiQuotaPersona goes through it twice, once for
            ' the lookup and once when adding.
            ElencoDettagli.Carica(Me.fCollQuotePersona, GetType(CGruppoRate_QuotaPersona), True)
            Return Me.fCollQuotePersona
        End Get
    End Property

    Public Property LinkGruppoRate As CGruppoRate
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate)
            DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property


    ''' <summary>The entry of pQuotaPersona in this person's list, added when missing; it is no longer cancelled.</summary>
    Public Function AggiungiQuotaPersona(ByVal pQuotaPersona As CQuotaPersona) As CGruppoRate_QuotaPersona
        Dim lGrQP As CGruppoRate_QuotaPersona = Nothing
        ' Looks the quota up by Id_Quota_Persona; pQuotaPersona must not be Nothing, since its Id
        ' is read here.
        Dim lColl As CPerCollection = Me.QuotePersona.TrovaDalValoreDelCampo("Id_Quota_Persona", pQuotaPersona.Id, "", True)
        ' Only when the quota is missing is a new entry created and linked both to this person and
        ' to the quota.
        If lColl.Count = 0 Then
            lGrQP = Me.QuotePersona.AggiungiNuovo()
            lGrQP.LinkGruppoRate_Anagrafica = Me
            lGrQP.LinkQuotaPersona = pQuotaPersona
        Else
            ' If several entries match, only the first is reused.
            lGrQP = lColl(0)
        End If
        ' Clearing Annullata revives an entry cancelled earlier, which comes back with the values
        ' it already had instead of as a fresh entry.
        lGrQP.Annullata = False
        Return lGrQP
    End Function

    ''' <summary>
    ''' The person's instalments not cancelled, of quotas not cancelled (only those in
    ''' pListaIdQuotePersona when given, only of the due dates in pScadenze when given). With
    ''' pRaggruppaQuote the instalments of the same due date are summed into one (Raggruppata).
    ''' </summary>
    Public Function GetRate(ByVal pRaggruppaQuote As Boolean, Optional ByVal pListaIdQuotePersona As List(Of Integer) = Nothing, Optional ByVal pScadenze As CPerCollection = Nothing) As CPerCollection
        Dim lResult As New CPerCollection(GetType(CRata))
        ' One summed copy per instalment Codice, used only when pRaggruppaQuote is True.
        Dim lPerCodice As New Dictionary(Of String, CRata)

        ' Only valid entries are read, and cancelled ones are skipped next.
        For Each lGrQP As CGruppoRate_QuotaPersona In Me.QuotePersona.Validi(True)
            If lGrQP.Annullata Then Continue For
            ' A list that is Nothing or empty applies no quota filter; when a list is given, each
            ' entry's LinkQuotaPersona is read for its Id.
            If pListaIdQuotePersona IsNot Nothing AndAlso pListaIdQuotePersona.Count > 0 AndAlso Not pListaIdQuotePersona.Contains(lGrQP.LinkQuotaPersona.Id) Then Continue For
            For Each lRata As CRata In lGrQP.RateNonAnnullate()
                ' pScadenze that is Nothing or empty applies no filter; when it is given,
                ' instalments without a due date are excluded as well.
                If Assigned(pScadenze) AndAlso pScadenze.Count > 0 Then
                    If Not AssignedAndSet(lRata.LinkGruppoRate_Scadenza) OrElse pScadenze.TrovaConId(lRata.LinkGruppoRate_Scadenza.Id) Is Nothing Then Continue For
                End If
                If Not pRaggruppaQuote Then
                    ' Without grouping the instalments themselves go into the result, not copies.
                    lResult.AggiungiNuovo(lRata, -1, Nothing, True, Nothing, True)
                ElseIf lPerCodice.ContainsKey(lRata.Codice) Then
                    Dim lSomma As CRata = lPerCodice(lRata.Codice)
                    ' Example: two instalments with code R1, amounts 100 and 50 and balances 20
                    ' and 0, give one copy with Importo 150, SaldoRata 20 and Raggruppata True; a
                    ' code met only once keeps the Raggruppata value copied from its instalment.
                    lSomma.Importo += lRata.Importo
                    lSomma.SaldoRata += lRata.SaldoRata
                    lSomma.Raggruppata = True
                Else
                    Dim lSomma As New CRata
                    ' Summing works on a clone, so the stored instalments are never changed; the
                    ' links and SaldoRata are then set explicitly on the copy from the first
                    ' instalment.
                    lRata.Clona(False, lSomma, "", False)
                    lSomma.LinkGruppoRate_QuotaPersona = lRata.LinkGruppoRate_QuotaPersona
                    lSomma.LinkGruppoRate_Scadenza = lRata.LinkGruppoRate_Scadenza
                    lSomma.SaldoRata = lRata.SaldoRata
                    ' The same copy goes into both the dictionary and the result, so later
                    ' additions change the object already in the result.
                    lPerCodice.Add(lRata.Codice, lSomma)
                    lResult.AggiungiNuovo(lSomma, -1, Nothing, True, Nothing, True)
                End If
            Next
        Next
        Return lResult
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The person's RagioneSociale, or an empty string when no person is linked.
        If AssignedAndSet(Me.LinkAnagrafica) Then Return Me.LinkAnagrafica.RagioneSociale
        Return ""
    End Function
End Class
