''' <summary>
''' A person's quota inside a group of instalments: its budget share (Preventivo), the previous
''' year's balance (SaldoIniziale), the advances already asked (Acconti) and its instalments.
''' </summary>
Public Class CGruppoRate_QuotaPersona
    Inherits CPerElement

    ''' <summary>
    ''' Backing field for Rate, passed to ElencoDettagli.Carica on every read of that property.
    ''' </summary>
    Private fCollRate As CPerDetails

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Quote persona dei gruppi di rate"
        NomeTabella = "GruppiRateQuotePersone"
        NomeSingolo = "Quota persona del gruppo di rate"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate_Anagrafica", PerFieldType.ftInteger, GetType(CGruppoRate_Anagrafica), "Nominativo", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona), "Quota", 0, False, False, 0, "", Nothing)
            ' The three currency amounts default to 0.
            .CreaEAggiungiCampo("Preventivo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Saldo_Iniziale", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Acconti", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Annullata", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        ' The instalments listed are those whose Id_Gruppo_Rate_Quota_Persona equals this row's
        ' Id.
        lJoins.Add(New CPerJoin("Id_Gruppo_Rate_Quota_Persona", Me.getCampo("Id")))
        Dim lDett As CPerDetails = lDS.AggiungiDettagli(0, 0, GetType(CRata), lJoins, "Rate")
        ' Sorted by date, then by number, which is the order Rate and RateNonAnnullate return.
        lDett.ListaOrdinamenti.Add("Data")
        lDett.ListaOrdinamenti.Add("Numero")
    End Sub

    Public ReadOnly Property Rate As CPerDetails
        Get
            ' Carica runs on every read of Rate, including the reads made by AggiungiRata and
            ' RateNonAnnullate.
            ElencoDettagli.Carica(Me.fCollRate, GetType(CRata), True)
            Return Me.fCollRate
        End Get
    End Property

    Public Property LinkGruppoRate_Anagrafica As CGruppoRate_Anagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate_Anagrafica)
            DirectCast(Me.getCampo("Id_Gruppo_Rate_Anagrafica"), CPerLinkField).LinkedElement = value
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

    Public Property Preventivo As Double
        Get
            Return Me.getCampo("Preventivo").AsCurrency
        End Get
        Set(value As Double)
            Me.getCampo("Preventivo").AsCurrency = value
        End Set
    End Property

    Public Property SaldoIniziale As Double
        Get
            Return Me.getCampo("Saldo_Iniziale").AsCurrency
        End Get
        Set(value As Double)
            Me.getCampo("Saldo_Iniziale").AsCurrency = value
        End Set
    End Property

    Public Property Acconti As Double
        Get
            Return Me.getCampo("Acconti").AsCurrency
        End Get
        Set(value As Double)
            Me.getCampo("Acconti").AsCurrency = value
        End Set
    End Property


    ''' <summary>A new instalment of this quota.</summary>
    Public Function AggiungiRata() As CRata
        ' The instalment is added to this quota's Rate list and linked back to it; it is not saved
        ' here.
        Dim lRata As CRata = Me.Rate.AggiungiNuovo()
        lRata.LinkGruppoRate_QuotaPersona = Me
        Return lRata
    End Function

    ''' <summary>The valid instalments not cancelled.</summary>
    Public Function RateNonAnnullate() As CPerCollection
        ' A new collection holding the instalments themselves, not copies, so changes made through
        ' it reach Rate.
        Dim lColl As New CPerCollection(GetType(CRata))
        ' Cancelled instalments are dropped after the valid ones have been selected.
        For Each lRata As CRata In Me.Rate.Validi(True)
            If Not lRata.Annullata Then lColl.AggiungiNuovo(lRata, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>
    ''' Which instalment takes the amounts of a change of owner: the seller's criterion for a
    ''' quota ending before the year does, the buyer's for the others.
    ''' </summary>
    Public Function GetSceltaRataSubentro(ByVal pCriterioVenditore As eCriterioSceltaRata, ByVal pCriterioAcquirente As eCriterioSceltaRata) As eCriterioSceltaRata
        Dim lQuota As CQuotaPersona = Me.LinkQuotaPersona
        ' The seller's criterion needs a quota with a year and an end date strictly before the
        ' year's end; for a year ending 31 December, a quota ending 30 June takes the seller's
        ' criterion, while one ending 31 December or with no end date takes the buyer's.
        If AssignedAndSet(lQuota) AndAlso AssignedAndSet(lQuota.LinkEsercizio) AndAlso lQuota.DataFine <> Date.MinValue AndAlso lQuota.DataFine < lQuota.LinkEsercizio.DataFine Then
            Return pCriterioVenditore
        End If
        Return pCriterioAcquirente
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Described through its quota, or empty when none is linked.
        If AssignedAndSet(Me.LinkQuotaPersona) Then Return Me.LinkQuotaPersona.CreaDescrizioneBreve()
        Return ""
    End Function
End Class
