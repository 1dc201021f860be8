''' <summary>
''' The withholding paid for a fiscal year (the 770 data): one CRitenutePagate_Dettaglio per
''' payment movement of a withholding registration whose reference year is the fiscal year, dated
''' between DataInizio and DataFine, for the chosen condominiums (all when none is chosen; a new,
''' unsaved condominium in the list stands for "all") or those of a fiscal representative.
''' </summary>
Public Class CRitenutePagate
    Inherits CVirtualElement

    ''' <summary>
    ''' Condominium filter. A Nothing or Id-0 entry in it makes GetDettagli select every
    ''' condominium.
    ''' </summary>
    Private mCondomini As CPerCollection
    ''' <summary>
    ''' Payment rows cached by GetDettagli; Dettagli and GetDettagliSenzaF24 read them.
    ''' </summary>
    Private mDettagli As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Ritenute versate"
        DescrizioneTabella = "Ritenute versate"
        With ElencoCampi
            ' The very wide default date range means only the reference-year filter applies until
            ' the user narrows the dates.
            .CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, Today.Year - 1, Nothing, "Anno fiscale", Nothing, "")
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, New Date(1800, 1, 1), Nothing, "Dal", Nothing, "")
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, New Date(9998, 12, 31), Nothing, "Al", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Rappresentante_Fiscale", PerFieldType.ftInteger, GetType(CAmministratore), "Rappresentante fiscale", 0, True, False, 0, "", Nothing)
        End With
    End Sub

    Public Property AnnoFiscale As Integer
        Get
            Return Me.getCampo("Anno_Fiscale").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Anno_Fiscale").AsInteger = value
        End Set
    End Property

    Public Property DataInizio As Date
        Get
            Return Me.getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Inizio").AsDateTime = value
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

    Public Property LinkRappresentanteFiscale As CAmministratore
        Get
            Return DirectCast(Me.getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(Me.getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Condomini As CPerCollection
        Get
            If mCondomini Is Nothing Then mCondomini = New CPerCollection(GetType(CCondominio), Me, MainDB)
            Return mCondomini
        End Get
    End Property

    Public ReadOnly Property Dettagli As CPerCollection
        Get
            ' The first access loads in condominium order; later accesses return the cache in its
            ' current order.
            If mDettagli Is Nothing Then GetDettagli(True, eTipoOrdinamento.eTO_Condominio)
            Return mDettagli
        End Get
    End Property

    Public Function GetDettagli(ByVal pRicarica As Boolean, ByVal pOrdinamento As eTipoOrdinamento) As CPerCollection
        If mDettagli IsNot Nothing AndAlso Not pRicarica Then Return mDettagli
        mDettagli = New CPerCollection(GetType(CRitenutePagate_Dettaglio), Me, MainDB)

        ' One row per payment movement of a registration linked to a withholding invoice (non-NULL
        ' and non-zero). The movement's withholding year must be @p0 and its date between @p1 and
        ' @p2 inclusive. id_f24_erario is the smallest F24 line pointing at the payment, NULL when
        ' none does.
        Dim lSql As String = "SELECT p.id AS id_pagamento, e.id_condominio, p.importo, p.data, p.sysutils," &
            " (SELECT MIN(d.id) FROM f24erariodettaglio d WHERE d.id_registrazione_contabile_pagamento = p.id) AS id_f24_erario" &
            " FROM registrazionicontabilipagamenti p JOIN registrazionicontabili r ON r.id = p.id_registrazione_contabile" &
            " JOIN esercizi e ON e.id = r.id_esercizio JOIN condomini c ON c.id = e.id_condominio" &
            " WHERE r.id_fattura_ritenuta_acconto IS NOT NULL AND r.id_fattura_ritenuta_acconto <> 0" &
            " AND p.anno_rit_acc = @p0 AND p.data >= @p1 AND p.data <= @p2" &
            " AND (@p3 = 0 OR c.id_rappresentante_fiscale_770 = @p3 OR c.id_rappresentante_fiscale = @p3)" &
            " AND (cardinality(@p4::integer[]) = 0 OR c.id = ANY(@p4::integer[]))"

        Dim lIdRapp As Integer = 0
        If AssignedAndSet(LinkRappresentanteFiscale) Then lIdRapp = LinkRappresentanteFiscale.Id
        Dim lIdCondomini As New List(Of Integer)
        For Each lC As CCondominio In Condomini
            ' A new condominium (Id 0) in the list means every condominium.
            If lC Is Nothing OrElse lC.Id = 0 Then
                ' Ids gathered before the entry are discarded, so the empty array lifts the
                ' condominium filter.
                lIdCondomini.Clear()
                Exit For
            End If
            lIdCondomini.Add(lC.Id)
        Next

        ' The argument order must match @p0 through @p4, and the time part of both bounds is
        ' dropped.
        Dim lTab As DataTable = MainDB.CaricaTabella(lSql, AnnoFiscale, DataInizio.Date, DataFine.Date, lIdRapp, lIdCondomini.ToArray)
        Dim lRighe As IEnumerable(Of DataRow) = lTab.Rows.Cast(Of DataRow)()
        Select Case pOrdinamento
            Case eTipoOrdinamento.eTO_Data
                lRighe = lRighe.OrderBy(Function(r) CDate(r("data")))
            Case Else
                ' By default rows go by condominium, then date. Any order other than eTO_Data,
                ' supplier included, takes this branch.
                lRighe = lRighe.OrderBy(Function(r) CInt(r("id_condominio"))).ThenBy(Function(r) CDate(r("data")))
        End Select

        For Each lRiga As DataRow In lRighe
            Dim lD As CRitenutePagate_Dettaglio = CType(mDettagli.AggiungiNuovo(), CRitenutePagate_Dettaglio)
            lD.getCampo("Id_Pagamento").AsInteger = CInt(lRiga("id_pagamento"))
            lD.getCampo("Id_Condominio").AsInteger = CInt(lRiga("id_condominio"))
            ' With no F24 line the field keeps its default.
            If Not IsDBNull(lRiga("id_f24_erario")) Then lD.getCampo("Id_F24_Erario").AsInteger = CInt(lRiga("id_f24_erario"))
            lD.Importo = CDec(lRiga("importo"))
            lD.Data = CDate(lRiga("data"))
            Dim lSysUtils As String = If(IsDBNull(lRiga("sysutils")), "", CStr(lRiga("sysutils")))
            ' sysutils is a "|"-separated key/value text. The flag is set only when the stored
            ' value equals CStr(True); a missing key falls back to CStr(False).
            lD.VersamentoInEccesso = CBool(TestoValore_GetValore(lSysUtils, "VersamentoRitAccInEccesso", "|", CStr(False), "") = CStr(True))
        Next
        Return mDettagli
    End Function

    ''' <summary>
    ''' The payments with no F24 line. With pSoloRitenute only the withholding proper (not
    ''' interest or late charges); with pSoloConfermati only confirmed payments.
    ''' </summary>
    Public Function GetDettagliSenzaF24(ByVal pSoloRitenute As Boolean, ByVal pSoloConfermati As Boolean) As CPerCollection
        Dim lRit As New CPerCollection(GetType(CRitenutePagate_Dettaglio))
        For Each lD As CRitenutePagate_Dettaglio In Dettagli
            If lD.HaF24 Then Continue For
            ' LinkPagamento is dereferenced, so every row needs its payment, which GetDettagli
            ' sets from id_pagamento.
            If pSoloConfermati AndAlso Not lD.LinkPagamento.Confermato Then Continue For
            ' Only eTRA_Ritenuta registrations pass, so interest and late-charge payments are left
            ' out.
            If pSoloRitenute AndAlso lD.LinkPagamento.LinkRegistrazioneContabile.TipoRitenutaAcconto <> eTipoRitenutaAcconto.eTRA_Ritenuta Then Continue For
            lRit.AggiungiNuovo(lD)
        Next
        Return lRit
    End Function

    Public Function GetCondomini() As CPerCollection
        Dim lRit As New CPerCollection(GetType(CCondominio))
        ' Reloads in condominium order on each call and keeps the first condominium per Id.
        For Each lD As CRitenutePagate_Dettaglio In GetDettagli(True, eTipoOrdinamento.eTO_Condominio)
            If lRit.TrovaIlPrimoDalValoreDelCampo("Id", lD.LinkCondominio.Id) Is Nothing Then lRit.AggiungiNuovo(lD.LinkCondominio)
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' One 770 model per condominium of pDettagli, each built from the payments of its condominium.
    ''' </summary>
    Public Function InizializzaModelli(ByVal pDettagli As CPerCollection) As CPerCollection
        Return FISCALI_InizializzaModelliPerCondominio(Of CFiscali_Modello_770)(pDettagli, GetType(CRitenutePagate_Dettaglio), AnnoFiscale)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Ritenute versate " & AnnoFiscale
    End Function
End Class
