''' <summary>
''' An account statement: for the chosen year, on the budget (preventivo) or on the actual
''' expenses (consuntivo), what falls to each quota (Personale) or to each person of the
''' condominium, against what was paid. Calcola fills Righe: one CMoroso row per quota, whose
''' Dovuto is the opening balance plus the allocated share and Versato the collections.
''' </summary>
Public Class CEstrattoConto
    Inherits CVirtualElement

    ''' <summary>
    ''' Holds the rows built by Calcola. It stays Nothing until the first call, so Righe can tell
    ''' whether the statement has been computed.
    ''' </summary>
    Private fRighe As CPerCollection

    Public Sub New()
        ' With no arguments, the statement is on the actual expenses (consuntivo) and is per quota
        ' (Personale).
        Me.New(eAmbitoEstrattoConto.eAEC_Consuntivo, eTipoEstrattoConto.eTEC_Personale)
    End Sub

    Public Sub New(ByVal pAmbito As eAmbitoEstrattoConto, ByVal pTipo As eTipoEstrattoConto)
        MyBase.New()
        NomeSingolo = "Estratto conto"
        With ElencoCampi
            ' Ambito and Tipo are stored as integer fields and read back as their enum values by
            ' the properties below.
            .CreaEAggiungiCampo("Ambito", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Tipo", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True)
        End With
        Me.Ambito = pAmbito
        Me.Tipo = pTipo
    End Sub

    Public Property Ambito As eAmbitoEstrattoConto
        Get
            Return CType(Me.getCampo("Ambito").AsInteger, eAmbitoEstrattoConto)
        End Get
        Set(value As eAmbitoEstrattoConto)
            Me.getCampo("Ambito").AsInteger = value
        End Set
    End Property

    Public Property Tipo As eTipoEstrattoConto
        Get
            Return CType(Me.getCampo("Tipo").AsInteger, eTipoEstrattoConto)
        End Get
        Set(value As eTipoEstrattoConto)
            Me.getCampo("Tipo").AsInteger = value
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

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Righe As CPerCollection
        Get
            ' Calcola runs only on the first read. Later reads return the same collection even if
            ' the year, person or scope has changed, so call Calcola again to refresh it.
            If fRighe Is Nothing Then Calcola()
            Return fRighe
        End Get
    End Property

    ''' <summary>
    ''' Allocates the year's budget or actual expenses by quota and sets each quota's position (on the actual
    ''' expenses, with the quota's personal charges).
    ''' </summary>
    Public Sub Calcola()
        ' The collection is replaced before the year is checked. With no year, Righe is left empty
        ' rather than Nothing, and Righe will not recompute it.
        fRighe = New CPerCollection(GetType(CMoroso))
        If Not AssignedAndSet(Me.LinkEsercizio) Then Exit Sub
        Dim lRiparto As CRipartizioni
        ' Only Preventivo uses the budget allocation. Any other Ambito value falls through to the
        ' actual-expense allocation.
        If Me.Ambito = eAmbitoEstrattoConto.eAEC_Preventivo Then
            lRiparto = Me.LinkEsercizio.CreaRipartoPreventivo(eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona, eEvidenziaRipartizione.eER_Nessuno)
        Else
            lRiparto = Me.LinkEsercizio.CreaRipartoConsuntivo(eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona, eEvidenziaRipartizione.eER_Nessuno)
        End If
        For Each lQP As CQuotaPersona In Me.LinkEsercizio.QuotePersona.Validi(True)
            ' Other people's quotas are skipped only when Tipo is Personale and a person is set.
            ' With any other Tipo, or with no person, every quota returned by Validi gets a row.
            If Me.Tipo = eTipoEstrattoConto.eTEC_Personale AndAlso AssignedAndSet(Me.LinkAnagrafica) AndAlso lQP.LinkAnagrafica.Id <> Me.LinkAnagrafica.Id Then Continue For
            Dim lRiga As New CMoroso
            lRiga.LinkQuotaPersona = lQP
            lRiga.LinkAnagrafica = lQP.LinkAnagrafica
            lRiga.LinkEsercizio = Me.LinkEsercizio
            lRiga.LinkUI = lQP.LinkUI
            lRiga.LinkTipoRuolo = lQP.LinkTipoRuolo
            If AssignedAndSet(lQP.LinkAnagrafica) Then lRiga.RagioneSociale = lQP.LinkAnagrafica.RagioneSociale
            ' Dovuto is the opening balance plus the quota's allocated share, and the share counts
            ' as 0 when there is no allocation. For example, a balance of 50 and a share of 300
            ' give 350.
            lRiga.Dovuto = lQP.SaldoIniziale + If(lRiparto Is Nothing, 0D, lRiparto.GetImportoQuotaPersona(lQP))
            ' Personal charges are added only on the actual expenses. A charge of 20 turns 350
            ' into 370, while a budget statement stays at 350.
            If Me.Ambito = eAmbitoEstrattoConto.eAEC_Consuntivo Then
                For Each lSpesa As CRegistrazioneContabile_Dettaglio In lQP.SpesePersonali
                    lRiga.Dovuto += lSpesa.Importo
                Next
            End If
            ' Versato is the sum of the collections returned by GetVersamenti(True). It is
            ' computed the same way on both scopes.
            Dim lVersato As Decimal = 0
            For Each lVers As CRegistrazioneContabile_Dettaglio In lQP.GetVersamenti(True)
                lVersato += lVers.Importo
            Next
            lRiga.Versato = lVersato
            fRighe.AggiungiNuovo(lRiga, -1, Nothing, True, Nothing, True)
        Next
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = "Estratto conto " & If(Me.Ambito = eAmbitoEstrattoConto.eAEC_Preventivo, "preventivo", "consuntivo")
        If AssignedAndSet(Me.LinkEsercizio) Then lTesto &= " - " & Me.LinkEsercizio.NomeEsteso
        Return lTesto
    End Function
End Class
