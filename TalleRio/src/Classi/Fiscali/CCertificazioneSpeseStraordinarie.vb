''' <summary>
''' The certification of the extraordinary (bonus) expenses of a fiscal year for one or more
''' condominiums: the payments of the year of the registrations certified (Registrazioni), their
''' allocation to the persons' quotas (Riparto), the telematic certification built from it
''' (CertificazioneTelematica) and its communications (Record1).
''' </summary>
Public Class CCertificazioneSpeseStraordinarie
    Inherits CVirtualElement

    ''' <summary>
    ''' The collections and the telematic certification are created on first use by their
    ''' properties, and some methods replace them later.
    ''' </summary>
    Private mCondomini As CPerCollection
    Private mRegistrazioni As CPerCollection
    Private mRiparto As CPerCollection
    Private mRecord1 As CPerCollection
    Private mCertificazioneTelematica As CCertificazioneSpeseStraordinarie_Telematica
    ''' <summary>
    ''' The cache of kept personal choices is tied to the fiscal year it was read for, which is
    ''' stored in mAnnoCacheDettagliPersonali.
    ''' </summary>
    Private mCacheDettagliPersonali As CPerCollection
    Private mAnnoCacheDettagliPersonali As Integer

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Certificazione spese straordinarie"
        DescrizioneTabella = "Certificazione spese straordinarie"
        With ElencoCampi
            ' The fiscal year defaults to the year before today, so a certification created during
            ' 2025 starts on 2024.
            .CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, Today.Year - 1, Nothing, "Anno fiscale", Nothing, "")
            .CreaEAggiungiCampo("Tutti_I_Condomini", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "Tutti i condomini", Nothing, "")
            ' When set, this representative limits GetRegistrazioni to condominiums whose
            ' id_rappresentante_fiscale matches.
            .CreaEAggiungiCampoLinker("Id_Rappresentante_Fiscale", PerFieldType.ftInteger, GetType(CAmministratore), "Rappresentante fiscale", 0, True, False, 0, "", Nothing)
        End With
    End Sub

#Region "Dati"

    Public Property AnnoFiscale As Integer
        Get
            Return getCampo("Anno_Fiscale").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno_Fiscale").AsInteger = value
        End Set
    End Property

    ''' <summary>Work on every condominium (Condomini is then ignored).</summary>
    Public Property TuttiICondomini As Boolean
        Get
            Return getCampo("Tutti_I_Condomini").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Tutti_I_Condomini").AsBoolean = value
        End Set
    End Property

    Public Property LinkRappresentanteFiscale As CAmministratore
        Get
            Return DirectCast(getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Condomini As CPerCollection
        Get
            ' The collection is only created here, bound to this element and MainDB; nothing is
            ' loaded into it.
            If mCondomini Is Nothing Then mCondomini = New CPerCollection(GetType(CCondominio), Me, MainDB)
            Return mCondomini
        End Get
    End Property

    ''' <summary>The payments of the year of the certified registrations (read on first use).</summary>
    Public ReadOnly Property Registrazioni As CPerCollection
        Get
            ' The first read loads the collection with date ordering. Later reads return the same
            ' collection until GetRegistrazioni is called again with pRicarica True, possibly with
            ' other filters.
            If mRegistrazioni Is Nothing Then GetRegistrazioni(True, eTipoOrdinamento.eTO_Data)
            Return mRegistrazioni
        End Get
    End Property

    Public ReadOnly Property Riparto As CPerCollection
        Get
            If mRiparto Is Nothing Then mRiparto = New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Riparto), Me, MainDB)
            Return mRiparto
        End Get
    End Property

    ''' <summary>The communications of the telematic certification.</summary>
    Public ReadOnly Property Record1 As CPerCollection
        Get
            If mRecord1 Is Nothing Then mRecord1 = New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio), Me, MainDB)
            Return mRecord1
        End Get
    End Property

    Public ReadOnly Property CertificazioneTelematica As CCertificazioneSpeseStraordinarie_Telematica
        Get
            ' The object is built once, with the fiscal year current at that moment. A later
            ' change to AnnoFiscale does not reach it, but
            ' CreaCertificazioneTelematica_CreaRecord1DaRiparto replaces it.
            If mCertificazioneTelematica Is Nothing Then
                mCertificazioneTelematica = New CCertificazioneSpeseStraordinarie_Telematica
                mCertificazioneTelematica.AnnoFiscale = AnnoFiscale
                mCertificazioneTelematica.LinkCertificazioneStraordinaria = Me
            End If
            Return mCertificazioneTelematica
        End Get
    End Property

    ''' <summary>The condominium, when the certification is of only one.</summary>
    Public Function GetCondominio() As CCondominio
        ' The result is Nothing when all condominiums are selected, and also when none or several
        ' are.
        If Not TuttiICondomini AndAlso Condomini.Count = 1 Then Return Condomini(0)
        Return Nothing
    End Function

#End Region

#Region "Registrazioni"

    Private Function GetIdCondomini() As Integer()
        Dim lRit As New List(Of Integer)
        ' An empty array makes the SQL cardinality test true, which removes the condominium filter
        ' for "all condominiums".
        If TuttiICondomini Then Return lRit.ToArray
        For Each lC As CCondominio In Condomini
            If AssignedAndSet(lC) Then lRit.Add(lC.Id)
        Next
        ' The -1 keeps the array non-empty, so an empty selection is not read as "all
        ' condominiums" by the query.
        If lRit.Count = 0 Then lRit.Add(-1)
        Return lRit.ToArray
    End Function

    ''' <summary>
    ''' Reads the payments, dated (value date) in the fiscal year, of the registrations certified
    ''' as extraordinary expenses of the condominiums. pIdPagamenti ("1, 2") limits them to those
    ''' payments; pSoloCessioniSconto to the payments made by credit transfer / discount.
    ''' </summary>
    Public Function GetRegistrazioni(ByVal pRicarica As Boolean, ByVal pOrdinamento As eTipoOrdinamento, Optional ByVal pIdPagamenti As String = "",
                                     Optional ByVal pSoloCessioniSconto As Boolean = False) As CPerCollection
        ' Without pRicarica the cached collection is returned as it is, and the other arguments
        ' are ignored.
        If mRegistrazioni IsNot Nothing AndAlso Not pRicarica Then Return mRegistrazioni
        ' The cached collection is replaced before the query runs, so earlier rows are dropped
        ' even if nothing is found.
        mRegistrazioni = New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Registrazione), Me, MainDB)

        Dim lIdPagamenti As New List(Of Integer)
        ' Non-numeric parts are dropped, so "1, x, 3" gives [1, 3] and "" gives an empty array,
        ' which removes the payment filter.
        For Each lParte As String In If(pIdPagamenti, "").Split(","c)
            If IsNumeric(lParte.Trim) Then lIdPagamenti.Add(CInt(lParte.Trim))
        Next

        ' Each payment is dated by its value date, falling back to the operation date. @p2, @p3
        ' and @p4 are each disabled by an empty array or 0, so only the filters that were given
        ' apply.
        Dim lSql As String = "SELECT p.id AS id_pagamento, r.id AS id_registrazione, p.importo, COALESCE(p.data_valuta, p.data) AS data_riferimento, e.id_condominio, r.id_esercizio" &
            " FROM registrazionicontabilipagamenti p JOIN registrazionicontabili r ON r.id = p.id_registrazione_contabile" &
            " JOIN esercizi e ON e.id = r.id_esercizio JOIN condomini c ON c.id = e.id_condominio" &
            " WHERE r.certificazione_straordinaria = 'S'" &
            " AND COALESCE(p.data_valuta, p.data) >= @p0 AND COALESCE(p.data_valuta, p.data) < @p1" &
            " AND (cardinality(@p2::integer[]) = 0 OR c.id = ANY(@p2::integer[]))" &
            " AND (@p3 = 0 OR c.id_rappresentante_fiscale = @p3)" &
            " AND (cardinality(@p4::integer[]) = 0 OR p.id = ANY(@p4::integer[]))"
        If pSoloCessioniSconto Then
            ' The catalogue value CES_SCO is the same code that GetInfoRegistrazione counts as a
            ' credit transfer / discount payment.
            lSql &= " AND p.id_tipo_pagamento IN (SELECT id FROM catalogo WHERE valore = 'CES_SCO')"
        End If
        ' A value of 0 turns off the representative filter (@p3 = 0) when no fiscal representative
        ' is linked.
        Dim lIdRapp As Integer = 0
        If AssignedAndSet(LinkRappresentanteFiscale) Then lIdRapp = LinkRappresentanteFiscale.Id
        ' The range is half-open. For AnnoFiscale 2023 it is >= 2023-01-01 and < 2024-01-01, so 31
        ' December is included and the next year is not.
        Dim lInizio As New Date(AnnoFiscale, 1, 1)
        ' The parameters are passed positionally as @p0 to @p4, in the order the SQL expects them.
        Dim lTab As DataTable = MainDB.CaricaTabella(lSql, lInizio, lInizio.AddYears(1), GetIdCondomini, lIdRapp, lIdPagamenti.ToArray)

        ' Sorting happens in memory on the returned rows, so the SQL itself has no ORDER BY.
        Dim lRighe As IEnumerable(Of DataRow) = lTab.Rows.Cast(Of DataRow)()
        Select Case pOrdinamento
            Case eTipoOrdinamento.eTO_Data
                lRighe = lRighe.OrderBy(Function(r) CDate(r("data_riferimento")))
            Case eTipoOrdinamento.eTO_Esercizio
                lRighe = lRighe.OrderBy(Function(r) CInt(r("id_condominio"))).ThenBy(Function(r) CInt(r("id_esercizio"))).ThenBy(Function(r) CDate(r("data_riferimento")))
            Case Else
                ' Any other ordering sorts by registration id and then by date, which keeps each
                ' registration's payments together.
                lRighe = lRighe.OrderBy(Function(r) CInt(r("id_registrazione"))).ThenBy(Function(r) CDate(r("data_riferimento")))
        End Select

        For Each lRiga As DataRow In lRighe
            ' Each row becomes a new element holding only the two ids and the amount paid, and it
            ' is linked back to this certification.
            Dim lR As CCertificazioneSpeseStraordinarie_Registrazione = CType(mRegistrazioni.AggiungiNuovo(), CCertificazioneSpeseStraordinarie_Registrazione)
            lR.LinkCertificazioneStraordinaria = Me
            lR.getCampo("Id_Registrazione_Contabile").AsInteger = CInt(lRiga("id_registrazione"))
            lR.getCampo("Id_Pagamento").AsInteger = CInt(lRiga("id_pagamento"))
            lR.ImportoPagato = CDec(lRiga("importo"))
        Next
        Return mRegistrazioni
    End Function

    ''' <summary>The certified registrations, each once.</summary>
    Public Function GetRegistrazioniContabili() As CPerCollection
        ' Duplicates are removed by a linear search on Id, so a registration with several payments
        ' appears once.
        Dim lRit As New CPerCollection(GetType(CRegistrazioneContabile))
        For Each lR As CCertificazioneSpeseStraordinarie_Registrazione In Registrazioni
            If lRit.TrovaIlPrimoDalValoreDelCampo("Id", lR.LinkRegistrazioneContabile.Id) Is Nothing Then lRit.AggiungiNuovo(lR.LinkRegistrazioneContabile)
        Next
        Return lRit
    End Function

    Public Function GetCondominiDaRegistrazioni(ByVal pRegistrazioni As CPerCollection) As CPerCollection
        Dim lRit As New CPerCollection(GetType(CCondominio))
        For Each lR As CCertificazioneSpeseStraordinarie_Registrazione In pRegistrazioni
            ' The condominium is reached through the registration's exercise, and repeated
            ' condominiums are skipped by Id.
            Dim lC As CCondominio = lR.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio
            If lRit.TrovaIlPrimoDalValoreDelCampo("Id", lC.Id) Is Nothing Then lRit.AggiungiNuovo(lC)
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' The payments of certified registrations whose operation date and value date fall in
    ''' different years, one of them the fiscal year (they are certified by value date).
    ''' </summary>
    Public Function GetPagamentiAnnoDataValutaDiversoAnnoDataOperazione() As CPerCollection
        Dim lRit As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento), Me, MainDB)
        ' A payment qualifies when its two dates fall in different years and one of those years is
        ' the fiscal year. For fiscal year 2023, an operation on 2022-12-30 with value date
        ' 2023-01-02 qualifies.
        Dim lSql As String = "SELECT p.id FROM registrazionicontabilipagamenti p JOIN registrazionicontabili r ON r.id = p.id_registrazione_contabile" &
            " JOIN esercizi e ON e.id = r.id_esercizio JOIN condomini c ON c.id = e.id_condominio" &
            " WHERE r.certificazione_straordinaria = 'S' AND p.data_valuta IS NOT NULL" &
            " AND EXTRACT(YEAR FROM p.data) <> EXTRACT(YEAR FROM p.data_valuta)" &
            " AND (EXTRACT(YEAR FROM p.data) = @p0 OR EXTRACT(YEAR FROM p.data_valuta) = @p0)" &
            " AND (cardinality(@p1::integer[]) = 0 OR c.id = ANY(@p1::integer[]))"
        For Each lRiga As DataRow In MainDB.CaricaTabella(lSql, AnnoFiscale, GetIdCondomini).Rows
            ' Each id is loaded again as a full payment object, and ids that do not load are
            ' skipped.
            Dim lP As CRegistrazioneContabile_Pagamento = MainDB.CaricaOggettoDaCampoNumerico(GetType(CRegistrazioneContabile_Pagamento), "id", CInt(lRiga("id")), True)
            If lP IsNot Nothing Then lRit.AggiungiNuovo(lP)
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' The amounts of a registration's payments of the year by kind: transfers (MP05), credit
    ''' transfer / discount (CES_SCO) and the rest; whether a payment has no type or an obsolete one,
    ''' or was made from an account that is not a bank, post or cash account; the year the works
    ''' started.
    ''' </summary>
    Public Function GetInfoRegistrazione(ByVal pCertificazioneRegistrazione As CCertificazioneSpeseStraordinarie_Registrazione) As FunzioniEStampeBralaTix.STRUCT_CertificazioneStraordinaria_InfoRegistrazione
        Dim lRit As New FunzioniEStampeBralaTix.STRUCT_CertificazioneStraordinaria_InfoRegistrazione
        Dim lIdReg As Integer = pCertificazioneRegistrazione.LinkRegistrazioneContabile.Id
        ' The start year comes from the given row, while the amounts are summed over every cached
        ' row of the same registration.
        lRit.AnnoInizio = pCertificazioneRegistrazione.GetAnnoInizio

        ' The scan uses the cached Registrazioni, so the totals depend on the filters of the last
        ' GetRegistrazioni call.
        For Each lR As CCertificazioneSpeseStraordinarie_Registrazione In Registrazioni
            If lR.LinkRegistrazioneContabile.Id <> lIdReg Then Continue For
            Dim lTipo As CCatalogo = lR.LinkTipoPagamento
            ' A payment with no type raises the flag and is counted among the other amounts.
            If Not AssignedAndSet(lTipo) Then
                lRit.PresenzaTipoPagamentoeMancante = True
                lRit.AltriImporti += lR.ImportoPagato
                Continue For
            End If
            ' An obsolete type still gets classified by its value. The flag only records that one
            ' was seen.
            If lTipo.IsObsoleto Then lRit.PresenzaTipoPagamentoObsoleto = True
            Select Case lTipo.Valore.ToUpper
                Case "MP05"
                    lRit.ImportoBonifici += lR.ImportoPagato
                    Dim lTipoBanca As CCatalogo = lR.LinkTipoBanca
                    If AssignedAndSet(lTipoBanca) Then
                        ' The bank type's Valore is read as a number and compared with eTipoBanca.
                        ' Any value other than bank, post or cash raises the flag, and a missing
                        ' bank type raises nothing.
                        Select Case CInt(Val(lTipoBanca.Valore))
                            Case eTipoBanca.eTB_Banca, eTipoBanca.eTB_Posta, eTipoBanca.eTB_Cassa
                            Case Else
                                lRit.PresenzaPagamentoSuContoErrato = True
                        End Select
                    End If
                Case "CES_SCO"
                    lRit.ImportoScontato += lR.ImportoPagato
                Case Else
                    lRit.AltriImporti += lR.ImportoPagato
            End Select
        Next
        Return lRit
    End Function

#End Region

#Region "Regole dei tipi di intervento"

    ''' <summary>
    ''' The deduction rate (percent) of an intervention type in a year; for the Superbonus the rate
    ''' given, else the one of the year (110 up to 2022, 90 in 2023, 70 in 2024, 65 later).
    ''' </summary>
    Public Function GetAliquotaDetrazione(ByVal pTipoIntervento As CCatalogo, ByVal pAnno As Integer, ByVal pSuperbonus As Boolean, Optional ByVal pPercentualeSuperbonus As Double = 0) As Double
        ' An unassigned intervention type gives 0, even for the Superbonus.
        If Not AssignedAndSet(pTipoIntervento) Then Return 0
        If pSuperbonus Then
            ' An explicit percentage wins; otherwise the year decides. For example, 2023 with 0
            ' gives 90, and 2023 with 110 gives 110.
            If pPercentualeSuperbonus > 0 Then Return pPercentualeSuperbonus
            If pAnno <= 2022 Then Return 110
            If pAnno = 2023 Then Return 90
            If pAnno = 2024 Then Return 70
            Return 65
        End If
        ' Leading zeros are trimmed, so "018" and "18" match the same case. Code "18" gives 90 up
        ' to 2021 and 60 afterwards, and any unlisted code gives 50.
        Select Case pTipoIntervento.Valore.TrimStart("0"c)
            Case "1", "2", "19", "20"
                Return 65
            Case "3", "12", "23", "24", "25", "29", "30"
                Return 50
            Case "4", "5", "6", "7", "8", "9", "13", "14", "15", "28", "Z"
                Return 65
            Case "10"
                Return 70
            Case "11"
                Return 75
            Case "16"
                Return 80
            Case "17"
                Return 85
            Case "18"
                If pAnno <= 2021 Then Return 90
                Return 60
            Case "21"
                Return 50
            Case "22", "26", "27"
                Return 75
            Case Else
                Return 50
        End Select
    End Function

    ''' <summary>Companies (VAT numbers) can deduct every intervention but building renovation (code 3).</summary>
    Public Function IsDetraibilePerAzienda(ByVal pTipoIntervento As CCatalogo) As Boolean
        If Not AssignedAndSet(pTipoIntervento) Then Return False
        ' After the zeros are trimmed, these five codes return False and every other assigned type
        ' returns True.
        Select Case pTipoIntervento.Valore.TrimStart("0"c)
            Case "3", "12", "23", "24", "25"
                Return False
            Case Else
                Return True
        End Select
    End Function

    Public Function IsCessionePossibile(ByVal pTipoIntervento As CCatalogo, ByVal pSuperbonus As Boolean) As Boolean
        If Not AssignedAndSet(pTipoIntervento) Then Return False
        ' The rule uses this certification's own AnnoFiscale. From 2024 only the Superbonus or
        ' code 22 allows a transfer; before 2024 any assigned type does.
        If AnnoFiscale >= 2024 Then Return pSuperbonus OrElse pTipoIntervento.Valore.TrimStart("0"c) = "22"
        Return True
    End Function

    Public Function IsScontoPossibile(ByVal pTipoIntervento As CCatalogo, ByVal pSuperbonus As Boolean) As Boolean
        ' The discount follows exactly the same rule as the transfer.
        Return IsCessionePossibile(pTipoIntervento, pSuperbonus)
    End Function

    Public Function IsCessioneOppureScontoPossibile(ByVal pTipoIntervento As CCatalogo, ByVal pSuperbonus As Boolean) As Boolean
        ' Since both calls apply the same rule, the result always equals IsCessionePossibile.
        Return IsCessionePossibile(pTipoIntervento, pSuperbonus) OrElse IsScontoPossibile(pTipoIntervento, pSuperbonus)
    End Function

    ''' <summary>
    ''' The interventions certified building by building whatever their registration (the leading
    ''' Superbonus works), rather than one per registration.
    ''' </summary>
    Public Function IsInterventoDaAccorparePerCodice(ByVal pTipoIntervento As CCatalogo) As Boolean
        If Not AssignedAndSet(pTipoIntervento) Then Return False
        ' Only these four codes (after zero trimming) return True.
        Select Case pTipoIntervento.Valore.TrimStart("0"c)
            Case "1", "2", "19", "20"
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region

#Region "Ripartizione e certificazione telematica"

    ''' <summary>
    ''' Allocates the payments of the year of each certified registration to the persons' quotas
    ''' (each line of the registration by its sub-account's table over the year, personal lines to
    ''' their quota), then builds the telematic certification and its communications.
    ''' </summary>
    Public Sub CreaCertificazioneTelematica(ByVal pRegistrazioni As CPerCollection, Optional ByVal pSenzaMessaggi As Boolean = False)
        ' Any earlier allocation is discarded, so each call starts from an empty Riparto.
        Riparto.Clear()
        Dim lPagatoPerRegistrazione As New Dictionary(Of Integer, Decimal)
        Dim lPrimaRiga As New Dictionary(Of Integer, CCertificazioneSpeseStraordinarie_Registrazione)
        ' Payments are summed per registration, and the first row is kept to represent it. For
        ' example, payments of 400 and 600 on one registration are allocated once as 1000, linked
        ' to the first row.
        For Each lR As CCertificazioneSpeseStraordinarie_Registrazione In pRegistrazioni
            Dim lId As Integer = lR.LinkRegistrazioneContabile.Id
            If Not lPagatoPerRegistrazione.ContainsKey(lId) Then
                lPagatoPerRegistrazione(lId) = 0
                lPrimaRiga(lId) = lR
            End If
            lPagatoPerRegistrazione(lId) += lR.ImportoPagato
        Next

        For Each lId As Integer In lPagatoPerRegistrazione.Keys
            Dim lCertReg As CCertificazioneSpeseStraordinarie_Registrazione = lPrimaRiga(lId)
            ' Each quota that receives a non-zero share becomes one Riparto line with its expense.
            For Each lQuota In RipartisciRegistrazione(lCertReg.LinkRegistrazioneContabile, lPagatoPerRegistrazione(lId))
                Dim lRip As CCertificazioneSpeseStraordinarie_Riparto = CType(Riparto.AggiungiNuovo(), CCertificazioneSpeseStraordinarie_Riparto)
                lRip.LinkCertificazioneRegistrazione = lCertReg
                lRip.LinkQuotaPersona = lQuota.Key
                lRip.Spesa = lQuota.Value
                ' The amount paid is worked out per quota from that quota's end-of-year balance.
                lRip.Versato = CalcolaVersato(lQuota.Key, lQuota.Value)
            Next
        Next

        ' Rebuilding here keeps the telematic certification and Record1 in step with the new
        ' Riparto.
        CreaCertificazioneTelematica_CreaRecord1DaRiparto()
    End Sub

    ''' <summary>
    ''' The part of pImportoPagato of a registration that falls to each quota: its lines scaled to
    ''' the amount paid, personal lines to their quota, the others by the sub-account's table.
    ''' </summary>
    Public Shared Function RipartisciRegistrazione(ByVal pRegistrazione As CRegistrazioneContabile, ByVal pImportoPagato As Decimal) As List(Of KeyValuePair(Of CQuotaPersona, Decimal))
        Dim lRit As New List(Of KeyValuePair(Of CQuotaPersona, Decimal))
        ' The total uses the valid lines only, the same set that the loop below scales.
        Dim lTotale As Decimal = 0
        For Each lD As CRegistrazioneContabile_Dettaglio In pRegistrazione.Dettagli.Validi(True)
            lTotale += lD.Importo
        Next
        ' A registration with zero total or zero paid yields no shares at all.
        If lTotale = 0 OrElse pImportoPagato = 0 Then Return lRit

        Dim lRipartizioni As New CRipartizioni
        lRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona
        Dim lEsercizio As CEsercizio = pRegistrazione.LinkEsercizio
        For Each lD As CRegistrazioneContabile_Dettaglio In pRegistrazione.Dettagli.Validi(True)
            ' Each line is scaled to the amount paid. A 300 line of a 1200 registration with 600
            ' paid gives 300 × 600 / 1200 = 150, passed as Double.
            Dim lImporto As Double = CDbl(lD.Importo * pImportoPagato / lTotale)
            If AssignedAndSet(lD.LinkQuota) Then
                ' Personal lines go entirely to their own quota, with no table and no dates.
                lRipartizioni.AggiungiImportoDaRipartire(lImporto, Nothing, Date.MinValue, Date.MinValue, "Personali", Nothing, Nothing, Nothing, lD.LinkQuota)
            ElseIf AssignedAndSet(lD.LinkSottocapitolo) AndAlso AssignedAndSet(lD.LinkSottocapitolo.LinkTabellaMillesimale) Then
                ' Table lines are spread over the exercise's dates. Lines with neither a quota nor
                ' a table are scaled but never added, so their share goes to no one.
                lRipartizioni.AggiungiImportoDaRipartire(lImporto, lD.LinkSottocapitolo.LinkTabellaMillesimale, lEsercizio.DataInizio, lEsercizio.DataFine, "",
                                                         lD.LinkSottocapitolo.LinkTabellaMillesimale, lD.LinkSottocapitolo.LinkCapitolo, lD.LinkSottocapitolo)
            End If
        Next
        ' The allocation runs here with False as its argument.
        lRipartizioni.Ripartisci(False)
        ' CRipartizioni.QuotePersona only restricts an allocation: the shares are those of the year's quotas.
        For Each lQuota As CQuotaPersona In lEsercizio.QuotePersona
            ' Only quotas with a non-zero share are returned, in the order of the exercise's
            ' quotas.
            Dim lImporto As Decimal = lRipartizioni.GetImportoQuotaPersona(lQuota)
            If lImporto <> 0 Then lRit.Add(New KeyValuePair(Of CQuotaPersona, Decimal)(lQuota, lImporto))
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' What the person has paid of pSpesa: all of it, less what the quota still owes at the end
    ''' of its year.
    ''' </summary>
    Private Function CalcolaVersato(ByVal pQuota As CQuotaPersona, ByVal pSpesa As Decimal) As Decimal
        Dim lDebito As Decimal = 0
        Try
            ' If the balance cannot be computed, the quota is treated as owing nothing, so the
            ' whole expense counts as paid.
            lDebito = pQuota.SaldoFinaleCalcolato()
        Catch ex As Exception
            lDebito = 0
        End Try
        If lDebito <= 0 Then Return pSpesa
        ' For an expense of 1000, a debt of 300 gives 700 and a debt of 1500 gives 0. A zero or
        ' credit balance returns the full 1000.
        Return Math.Max(0D, pSpesa - lDebito)
    End Function

    ''' <summary>
    ''' Builds the telematic certification again from the allocation and the communications with
    ''' the persons' kept choices.
    ''' </summary>
    Public Sub CreaCertificazioneTelematica_CreaRecord1DaRiparto()
        ' A new object is built on every call, so earlier headers and details are not reused.
        mCertificazioneTelematica = New CCertificazioneSpeseStraordinarie_Telematica
        mCertificazioneTelematica.AnnoFiscale = AnnoFiscale
        mCertificazioneTelematica.LinkCertificazioneStraordinaria = Me

        ' The shared TelematicaInCostruzione points at the object under construction only while
        ' the allocation rows are added. Finally clears it even when AggiungiDato throws.
        CCertificazioneSpeseStraordinarie_Telematica_Testa.TelematicaInCostruzione = mCertificazioneTelematica
        Try
            For Each lRip As CCertificazioneSpeseStraordinarie_Riparto In Riparto
                mCertificazioneTelematica.AggiungiDato(lRip)
            Next
        Finally
            CCertificazioneSpeseStraordinarie_Telematica_Testa.TelematicaInCostruzione = Nothing
        End Try

        ' Record1 is emptied and refilled with the new details, in header, intervention, unit
        ' order.
        Record1.Clear()
        ' The year's kept choices are read once here and shared by every detail below.
        Dim lCache As CPerCollection = GetCacheDettagliPersonali()
        For Each lTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa In mCertificazioneTelematica.Teste
            ' The back-links are set down the whole tree before each detail reads its choices.
            lTesta.LinkCertificazioneStraordinariaTelematica = mCertificazioneTelematica
            For Each lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento In lTesta.Interventi
                lInt.LinkTesta = lTesta
                For Each lUI As CCertificazioneSpeseStraordinarie_Telematica_UI In lInt.UI
                    lUI.LinkIntervento = lInt
                    For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In lUI.Dettagli
                        lD.LinkCertificazioneUI = lUI
                        lD.LeggiDatiDaDettaglioCLCP(lCache)
                        lD.AssegnaSituazioneParticolare()
                        Record1.AggiungiNuovo(lD)
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Before sending: in each unit the communications of the same fiscal code are merged into one
    ''' and those with nothing to communicate are dropped.
    ''' </summary>
    Public Sub AccorpaListaRecord1PerInvioTelematico()
        ' The property builds an empty certification if none exists yet, in which case there is
        ' nothing to merge.
        For Each lTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa In CertificazioneTelematica.Teste
            For Each lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento In lTesta.Interventi
                For Each lUI As CCertificazioneSpeseStraordinarie_Telematica_UI In lInt.UI
                    ' Merging is done per unit, so the same fiscal code in two units stays as two
                    ' communications.
                    Dim lPerCF As New Dictionary(Of String, CCertificazioneSpeseStraordinarie_Telematica_Dettaglio)
                    ' The loop runs over a copy, because details are removed from Dettagli inside
                    ' it.
                    For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In lUI.Dettagli.ToList
                        Dim lChiave As String = lD.Soggetto_CodiceFiscale.ToUpper
                        ' Zero-assigned details are dropped before any merge, so they never clear
                        ' the first detail's "paid in full".
                        If lD.ImportoAssegnato = 0 Then
                            lUI.Dettagli.Remove(lD)
                            Record1.Remove(lD)
                        ElseIf lChiave <> "" AndAlso lPerCF.ContainsKey(lChiave) Then
                            Dim lPrimo As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = lPerCF(lChiave)
                            ' For example, two details of the same code assigned 300 and 200
                            ' become one of 500, and the amounts paid and allocated are summed the
                            ' same way.
                            lPrimo.ImportoRipartizione += lD.ImportoRipartizione
                            lPrimo.ImportoVersato += lD.ImportoVersato
                            lPrimo.ImportoAssegnato += lD.ImportoAssegnato
                            ' The merged detail stays "paid in full" only if every merged detail
                            ' was.
                            lPrimo.PagatoCompletamente = lPrimo.PagatoCompletamente AndAlso lD.PagatoCompletamente
                            lUI.Dettagli.Remove(lD)
                            Record1.Remove(lD)
                        Else
                            lPerCF(lChiave) = lD
                        End If
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets "paid in full" on the communications from the payments in the archive (or all paid
    ''' when the fiscal settings ask for it).
    ''' </summary>
    Public Sub AssegnaPagatoCompletamenteDaVersamentiInArchivio(ByVal pRecord1 As CPerCollection)
        For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In pRecord1
            ' The global fiscal setting overrides the payments and marks every communication as
            ' paid.
            If MainFiscali_ImpostazioniGlobali.CLPC_ImpostaTuttiVersati Then
                lD.PagatoCompletamente = True
            Else
                ' A person allocated 1000 who paid 800 is not paid in full; one who paid 1000 or
                ' more is.
                lD.PagatoCompletamente = lD.ImportoVersato >= lD.ImportoRipartizione
            End If
        Next
    End Sub

    ''' <summary>The persons' kept choices of the fiscal year (read once).</summary>
    Public Function GetCacheDettagliPersonali() As CPerCollection
        ' The cache is read again only when it is missing or the fiscal year has changed, for
        ' example from 2023 to 2024.
        If mCacheDettagliPersonali Is Nothing OrElse mAnnoCacheDettagliPersonali <> AnnoFiscale Then
            mCacheDettagliPersonali = New CPerCollection(True, Me, MainDB)
            mCacheDettagliPersonali.CaricaElementi(GetType(CCLPC_DettaglioPersonale))
            ' Only the records whose Anno_Fiscale equals the current fiscal year are loaded.
            mCacheDettagliPersonali.ListaCondizioni.AggiungiFiltro("", "Anno_Fiscale", " = ", AnnoFiscale)
            mCacheDettagliPersonali.Carica()
            mAnnoCacheDettagliPersonali = AnnoFiscale
        End If
        Return mCacheDettagliPersonali
    End Function

#End Region

#Region "Comunicazioni"

    ''' <summary>
    ''' The list of the data missing for the certification of the units (land-register data or
    ''' registration request, fiscal codes of the persons), to ask the condominium for.
    ''' </summary>
    Public Sub StampaRichiestaDatiMancanti(ByVal pForm As Form, ByVal pUnitàImmobiliari As CPerCollection)
        Dim lLog As New List(Of CMessaggio)
        For Each lTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa In CertificazioneTelematica.Teste
            For Each lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento In lTesta.Interventi
                For Each lUI As CCertificazioneSpeseStraordinarie_Telematica_UI In lInt.UI
                    ' Units not linked, or not among the selected ones, are skipped.
                    If Not AssignedAndSet(lUI.LinkUI) OrElse pUnitàImmobiliari.TrovaIlPrimoDalValoreDelCampo("Id", lUI.LinkUI.Id) Is Nothing Then Continue For
                    ' Messages are grouped by condominium name plus unit description.
                    Dim lGruppo As String = lTesta.Condominio_Nome & " - " & lUI.LinkUI.SysDescrizioneBreve
                    ' Sheet, parcel and sub-unit are required when land-register data are
                    ' available; otherwise only the registration request number is checked.
                    If lUI.DisponibilitàDatiCatastali Then
                        If lUI.Foglio = "" Then lLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, "Indicare il foglio catastale", lGruppo))
                        If lUI.Particella = "" Then lLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, "Indicare la particella catastale", lGruppo))
                        If lUI.Subalterno = "" Then lLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, "Indicare il subalterno", lGruppo))
                    ElseIf lUI.NumeroDomandaAccatastamento = "" Then
                        lLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, "Indicare data, numero e provincia della domanda di accatastamento", lGruppo))
                    End If
                    For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In lUI.Dettagli
                        ' A code is accepted if it validates as a fiscal code or if it is 11
                        ' digits. Anything else asks for the code and attaches the person to the
                        ' message.
                        If AssignedAndSet(lD.LinkAnagrafica) AndAlso Not ValidazioneCodiceFiscale(lD.LinkAnagrafica.CodiceFiscale) AndAlso Not (lD.LinkAnagrafica.CodiceFiscale.Length = 11 AndAlso IsNumeric(lD.LinkAnagrafica.CodiceFiscale)) Then
                            Dim lMsg As New CMessaggio(My.Resources.Lvw_Warning16, lD.LinkAnagrafica.RagioneSociale & ": indicare il codice fiscale", lGruppo)
                            lMsg.Oggetto = lD.LinkAnagrafica
                            lLog.Add(lMsg)
                        End If
                    Next
                Next
            Next
        Next
        ' When nothing is missing, an information box is shown and the form is not loaded.
        If lLog.Count = 0 Then
            MSMsgBox("Nessun dato mancante per le unità immobiliari selezionate", , MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim lFrm As New frmMessaggio
        lFrm.Carica(eTipoFrmMessaggio.eMSGeventi, lLog, "RICHIESTA DATI MANCANTI - CERTIFICAZIONE SPESE STRAORDINARIE " & AnnoFiscale)
    End Sub

    ''' <summary>
    ''' The CIR communication (credit transfer / discount options) of the chosen options: one
    ''' detail per option with the unit, the person, the amount and the transferee. Saved; Nothing
    ''' (with the reasons in pLog) when it cannot be made.
    ''' </summary>
    Public Function CreaCIR_Comunicazione(ByVal pCessioni As CPerCollection, ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String) As CCIR_Comunicazione
        ' An empty or missing list returns Nothing without adding anything to pLog.
        If Not COLL_IsNotEmpty(pCessioni) Then Return Nothing
        Dim lCondominio As CCondominio = GetCondominio()
        ' A CIR communication needs exactly one condominium, as returned by GetCondominio.
        If Not AssignedAndSet(lCondominio) Then
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Selezionare un solo condominio", pGruppoLog))
            Return Nothing
        End If

        Dim lCIR As New CCIR_Comunicazione
        lCIR.LinkCondominio = lCondominio
        lCIR.AnnoFiscale = AnnoFiscale
        lCIR.AnnoSpesa = AnnoFiscale
        lCIR.Data = Today
        lCIR.LinkTipoInvio = MainGestoreFiscali.Catalogo_NuovoInvio

        Dim lTotaleSpesa As Decimal = 0
        For Each lC As CCLPC_CreditoCeduto In pCessioni
            Dim lRec As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio = Nothing
            ' LinkRecord1 is an in-memory property and not a stored field, so an option links only
            ' if its personal record has been joined to a communication in this session.
            If lC.LinkDettaglioPersonale IsNot Nothing Then lRec = lC.LinkDettaglioPersonale.LinkRecord1
            If lRec Is Nothing OrElse lRec.LinkCertificazioneUI Is Nothing Then
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, lC.CreaDescrizioneBreve & ": opzione non collegata ad una comunicazione", pGruppoLog))
                ' The first option that fails stops the build, so nothing is saved and pLog holds
                ' only that reason.
                Return Nothing
            End If
            Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = lRec.LinkCertificazioneUI.LinkIntervento
            ' The first option sets the intervention type and the Superbonus flag, and every later
            ' option must have the same type id.
            If Not AssignedAndSet(lCIR.LinkTipoIntervento) Then
                lCIR.LinkTipoIntervento = lInt.LinkTipo
                lCIR.Superbonus = lInt.Superbonus
            ElseIf lCIR.LinkTipoIntervento.Id <> lInt.LinkTipo.Id Then
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Le opzioni scelte riguardano interventi di tipo diverso", pGruppoLog))
                Return Nothing
            End If

            Dim lDett As CCIR_Comunicazione_Dettaglio = CType(lCIR.Dettagli.AggiungiNuovo(), CCIR_Comunicazione_Dettaglio)
            lDett.LinkComunicazione = lCIR
            lDett.LinkCreditoCeduto = lC
            With lRec.LinkCertificazioneUI
                lDett.UI_Identificativo = .Codice
                lDett.UI_Sezione = .Sezione
                lDett.UI_Foglio = .Foglio
                lDett.UI_Particella = .Particella
                lDett.UI_EstensioneParticella = .EstensioneParticella
                lDett.UI_Subalterno = .Subalterno
            End With
            lDett.Soggetto_CF = lRec.Soggetto_CodiceFiscale
            ' The option amount comes from the credit itself, while the unit data and fiscal code
            ' come from the linked communication.
            lDett.Soggetto_ImportoOpzione = lC.GetCIR_ImportoDaDichiarare_Opzione
            lDett.Fornitore_CF = lC.CodiceFiscaleCessionario
            lDett.Fornitore_DataCessione = lC.DataCessione
            lDett.LinkTipoCessione = lC.LinkTipoCessione
            lDett.LinkTipoCessionario = lC.LinkTipoCessionario
            ' The expense sustained is the sum of GetImportoSpesa over every option.
            lTotaleSpesa += lC.GetImportoSpesa
        Next
        lCIR.ImportoSpesaSostenuta = lTotaleSpesa

        ' Saving happens only after every option has passed the checks, and a failed save returns
        ' Nothing with an error in pLog.
        If lCIR.Persisti(True, True) <> SqlRisultato.srOk Then
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella memorizzazione della comunicazione CIR", pGruppoLog))
            Return Nothing
        End If
        Return lCIR
    End Function

#End Region

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lRit As String = "Certificazione spese straordinarie " & AnnoFiscale
        ' The condominium name is added only when GetCondominio finds a single condominium.
        If AssignedAndSet(GetCondominio) Then lRit &= " - " & GetCondominio.Nome
        Return lRit
    End Function
End Class
