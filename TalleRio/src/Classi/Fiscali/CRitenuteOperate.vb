''' <summary>
''' The withholding operated in a fiscal year (the CU data): one CRitenuteOperate_Dettaglio per
''' supplier invoice with withholding (and, with IncludiMinimi, per "minimi" invoice) paid in the
''' year, for the chosen condominiums (all when none is chosen) or those of a fiscal representative.
''' </summary>
Public Class CRitenuteOperate
    Inherits CVirtualElement

    ''' <summary>
    ''' Condominium filter filled by the caller. When it holds no assigned condominium, GetDettagli
    ''' selects every condominium.
    ''' </summary>
    Private mCondomini As CPerCollection
    ''' <summary>
    ''' Rows cached by GetDettagli and reused by Dettagli and GetDettagliPerFornitore.
    ''' </summary>
    Private mDettagli As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Ritenute operate"
        DescrizioneTabella = "Ritenute operate"
        With ElencoCampi
            ' The default year is taken when the object is constructed: the year before the
            ' current one.
            .CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, Today.Year - 1, Nothing, "Anno fiscale", Nothing, "")
            .CreaEAggiungiCampo("Includi_Minimi", PerFieldType.ftBoolean, 0, False, True, True, Nothing, "Includi le fatture dei minimi", Nothing, "")
            .CreaEAggiungiCampo("Includi_Ritenute_Operate", PerFieldType.ftBoolean, 0, False, True, True, Nothing, "Includi le fatture con ritenuta", Nothing, "")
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

    Public Property IncludiMinimi As Boolean
        Get
            Return Me.getCampo("Includi_Minimi").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Includi_Minimi").AsBoolean = value
        End Set
    End Property

    Public Property IncludiRitenuteOperate As Boolean
        Get
            Return Me.getCampo("Includi_Ritenute_Operate").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Includi_Ritenute_Operate").AsBoolean = value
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
            ' The first access loads in condominium order. Later accesses return the cache in
            ' whatever order the last GetDettagli call used.
            If mDettagli Is Nothing Then GetDettagli(True, eTipoOrdinamento.eTO_Condominio)
            Return mDettagli
        End Get
    End Property

    ''' <summary>
    ''' Reads the rows (again with pRicarica) and orders them by condominium, supplier or date.
    ''' </summary>
    Public Function GetDettagli(ByVal pRicarica As Boolean, ByVal pOrdinamento As eTipoOrdinamento) As CPerCollection
        ' When the cache is reused, pOrdinamento is ignored.
        If mDettagli IsNot Nothing AndAlso Not pRicarica Then Return mDettagli
        mDettagli = New CPerCollection(GetType(CRitenuteOperate_Dettaglio), Me, MainDB)
        ' With both flags off the query could match nothing, since both OR branches of its filter
        ' are false, so an empty collection is returned without reading the database.
        If Not IncludiRitenuteOperate AndAlso Not IncludiMinimi Then Return mDettagli

        ' pagato sums the invoice registration's payment movements in the year window from @p0 to
        ' @p1. versato sums the invoice's F24 lines whose reference year is @p2. @p3 and @p4
        ' switch the withholding and minimi branches on. @p5 = 0 or an empty @p6 array lifts the
        ' representative or condominium filter. cardinality and ::integer[] are PostgreSQL syntax.
        Dim lSql As String = "SELECT f.id AS id_fattura, e.id_condominio, f.netto, f.ritenuta_acc_calc, f.regime_minimi, f.data," &
            " (SELECT COALESCE(SUM(p.importo), 0) FROM registrazionicontabilipagamenti p WHERE p.id_registrazione_contabile = r.id AND p.data >= @p0 AND p.data < @p1) AS pagato," &
            " (SELECT COALESCE(SUM(d.importo_versato), 0) FROM f24erariodettaglio d WHERE d.id_fattura = f.id AND d.anno_riferimento = @p2) AS versato," &
            " a.ragione_sociale" &
            " FROM fatture f JOIN registrazionicontabili r ON r.id = f.id_registrazione_contabile" &
            " JOIN esercizi e ON e.id = r.id_esercizio JOIN condomini c ON c.id = e.id_condominio" &
            " LEFT JOIN anagrafica a ON a.id = f.id_anagrafica" &
            " WHERE ((@p3 AND f.ritenuta_acc_calc <> 0) OR (@p4 AND f.regime_minimi = 'S'))" &
            " AND (@p5 = 0 OR c.id_rappresentante_fiscale_770 = @p5 OR c.id_rappresentante_fiscale = @p5)" &
            " AND (cardinality(@p6::integer[]) = 0 OR c.id = ANY(@p6::integer[]))"

        ' The window runs from the 1st of January of the year to the same day a year later,
        ' excluded by the query's "<". A payment on the 31st of December counts; one on the next
        ' 1st of January does not.
        Dim lDal As New Date(AnnoFiscale, 1, 1)
        Dim lIdRapp As Integer = 0
        If AssignedAndSet(LinkRappresentanteFiscale) Then lIdRapp = LinkRappresentanteFiscale.Id
        Dim lIdCondomini As New List(Of Integer)
        For Each lC As CCondominio In Condomini
            ' Unassigned entries are skipped, so a list holding only those behaves as the empty
            ' "all condominiums" filter.
            If AssignedAndSet(lC) Then lIdCondomini.Add(lC.Id)
        Next

        ' The argument order must match @p0 through @p6 in the query text.
        Dim lTab As DataTable = MainDB.CaricaTabella(lSql, lDal, lDal.AddYears(1), AnnoFiscale, IncludiRitenuteOperate, IncludiMinimi, lIdRapp, lIdCondomini.ToArray)
        Dim lRighe As IEnumerable(Of DataRow) = lTab.Rows.Cast(Of DataRow)()
        ' Sorting is done in memory after the query. A supplier with a NULL name sorts as "" and
        ' comes first, and any order other than supplier or date falls back to condominium Id.
        Select Case pOrdinamento
            Case eTipoOrdinamento.eTO_Fornitore
                lRighe = lRighe.OrderBy(Function(r) If(IsDBNull(r("ragione_sociale")), "", CStr(r("ragione_sociale"))))
            Case eTipoOrdinamento.eTO_Data
                lRighe = lRighe.OrderBy(Function(r) CDate(r("data")))
            Case Else
                lRighe = lRighe.OrderBy(Function(r) CInt(r("id_condominio")))
        End Select

        For Each lRiga As DataRow In lRighe
            Dim lPagato As Decimal = CDec(lRiga("pagato"))
            ' An invoice with nothing paid in the year is dropped, even when F24 lines for that
            ' year exist.
            If lPagato = 0 Then Continue For
            Dim lD As CRitenuteOperate_Dettaglio = CType(mDettagli.AggiungiNuovo(), CRitenuteOperate_Dettaglio)
            lD.getCampo("Id_Fattura").AsInteger = CInt(lRiga("id_fattura"))
            lD.getCampo("Id_Condominio").AsInteger = CInt(lRiga("id_condominio"))
            lD.CompensoPagato = lPagato
            ' Only a minimi invoice with zero withholding becomes eMinimo, and its RitenutaOperata
            ' stays at the field default. A minimi invoice that does carry withholding is treated
            ' as normal.
            If CStr(lRiga("regime_minimi")) = "S" AndAlso CDec(lRiga("ritenuta_acc_calc")) = 0 Then
                lD.Tipo = eTipoDettaglioRitenutaOperata.eMinimo
            Else
                lD.Tipo = eTipoDettaglioRitenutaOperata.eNormale
                ' The withholding is prorated on the net paid in the year, as
                ' CalcolaRitenutaOperata works out.
                lD.RitenutaOperata = CRitenuteOperate_Dettaglio.CalcolaRitenutaOperata(CDec(lRiga("ritenuta_acc_calc")), CDec(lRiga("netto")), lPagato)
            End If
            ' The paid-over amount is the invoice's F24 total for the fiscal year, independent of
            ' how much of the invoice was paid.
            lD.RitenutaVersata = CDec(lRiga("versato"))
        Next
        Return mDettagli
    End Function

    ''' <summary>
    ''' The rows of the invoices of one supplier (fiscal code or VAT number).
    ''' </summary>
    Public Function GetDettagliPerFornitore(ByVal pCodiceFiscale As String) As CPerCollection
        Dim lRit As New CPerCollection(GetType(CRitenuteOperate_Dettaglio))
        ' The code is upper-cased and trimmed, and Nothing becomes "", so a match ignores case and
        ' surrounding spaces.
        Dim lCF As String = If(pCodiceFiscale, "").ToUpper.Trim
        For Each lD As CRitenuteOperate_Dettaglio In Dettagli
            ' Matches on the supplier's fiscal code or VAT number as GetCF_IVA_PerFiscali returns
            ' it, normalised the same way. It runs over the cached Dettagli, not a fresh query.
            If AssignedAndSet(lD.LinkFattura.LinkAnagrafica) AndAlso lD.LinkFattura.LinkAnagrafica.GetCF_IVA_PerFiscali.ToUpper.Trim = lCF Then lRit.AggiungiNuovo(lD)
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' The condominiums that have rows in the year.
    ''' </summary>
    Public Function GetCondomini() As CPerCollection
        Dim lRit As New CPerCollection(GetType(CCondominio))
        ' Reloads the rows on each call and keeps the first condominium per Id, in condominium
        ' order.
        For Each lD As CRitenuteOperate_Dettaglio In GetDettagli(True, eTipoOrdinamento.eTO_Condominio)
            If lRit.TrovaIlPrimoDalValoreDelCampo("Id", lD.LinkCondominio.Id) Is Nothing Then lRit.AggiungiNuovo(lD.LinkCondominio)
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' One CU model per condominium of pDettagli, each built from the rows of its condominium.
    ''' </summary>
    Public Function InizializzaModelli(ByVal pDettagli As CPerCollection) As CPerCollection
        Return FISCALI_InizializzaModelliPerCondominio(Of CFiscali_Modello_CU)(pDettagli, GetType(CRitenuteOperate_Dettaglio), AnnoFiscale)
    End Function

    ''' <summary>
    ''' Saving the choices of Fiscali > Certificazione ritenuta d'acconto prints the certifications.
    ''' </summary>
    Public Overrides Function salva(vControlloChiamante As Object, vCaller As Object, vMascheraInChiusura As Form, vParent As Object, vFormChiamante As Form,
                                    e As FormClosingEventArgs) As Boolean
        ' If the base save fails, nothing is printed and the failure is passed on.
        If Not MyBase.salva(vControlloChiamante, vCaller, vMascheraInChiusura, vParent, vFormChiamante, e) Then Return False
        ' Nothing from StampaCertificazioni means no eligible row, so the user is warned, but the
        ' save still returns True.
        If StampaCertificazioni() Is Nothing Then MSMsgBox("Nessuna ritenuta operata nel " & AnnoFiscale & "...", Nothing, MsgBoxStyle.Exclamation, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' The certification of the withholding operated in the year (rptLetteraCertificazioneRitAcc), as the CU
    ''' counts it: a letter per supplier and condominium (the withholding agent, Testo1 and its fiscal code
    ''' Testo2) with the invoices paid (Testo3), the gross amount paid in the year (Importo1: the taxable and
    ''' non-taxable part of each invoice in proportion to the net paid) and the withholding operated
    ''' (Importo2), shown in the viewer. Nothing when there is no row to print.
    ''' </summary>
    Public Function StampaCertificazioni() As COpzioniStampa
        ' lRighe becomes the letters' data source. lIntestazioni holds one header per condominium,
        ' kept unique by the Id set.
        Dim lRighe As New List(Of CCR_Anagrafica)
        Dim lIntestazioni As New List(Of CCR_Item1)
        Dim lCondominiIntestati As New HashSet(Of Integer)
        Dim lReport As New rptLetteraCertificazioneRitAcc
        Dim lTitolo As String = "Certificazione ritenute d'acconto " & AnnoFiscale
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, lTitolo.ToUpper)
        lOpzioni.SetTitoloEsportazione(lTitolo)

        ' Rows are reloaded in supplier order and filtered to normal rows with an invoice and a
        ' supplier. Minimi rows therefore never receive a letter.
        Dim lDettagli = GetDettagli(True, eTipoOrdinamento.eTO_Fornitore).Cast(Of CRitenuteOperate_Dettaglio).
            Where(Function(d) d.Tipo = eTipoDettaglioRitenutaOperata.eNormale AndAlso AssignedAndSet(d.LinkFattura) AndAlso AssignedAndSet(d.LinkFattura.LinkAnagrafica))
        ' Key is condominium Id, "_" and supplier Id, so condominium 5 and supplier 17 give
        ' "5_17". That yields one letter per pair, and GroupBy keeps first-appearance order, so
        ' letters follow the supplier order.
        For Each lGruppo In lDettagli.GroupBy(Function(d) d.LinkCondominio.Id & "_" & d.LinkFattura.LinkAnagrafica.Id)
            Dim lPrimo As CRitenuteOperate_Dettaglio = lGruppo.First
            Dim lCondominio As CCondominio = lPrimo.LinkCondominio
            Dim lFornitore As CAnagrafica = lPrimo.LinkFattura.LinkAnagrafica
            Dim lRiga As CCR_Anagrafica = CR_CreaDettaglioAnagraficaV1(lFornitore, eTipoIndirizzo.eTI_Residenza, lCondominio)
            If lRiga.RagioneSociale = "" Then lRiga.RagioneSociale = lFornitore.GetRagioneSociale()
            ' Letters are numbered from 1 in the order they are added.
            lRiga.Id1 = lRighe.Count + 1
            lRiga.CodiceFiscale = lFornitore.GetCF_IVA_PerFiscali
            lRiga.Testo1 = lCondominio.Nome
            lRiga.Testo2 = lCondominio.CodiceFiscale
            lRiga.Double1 = AnnoFiscale
            For Each lD As CRitenuteOperate_Dettaglio In lGruppo
                Dim lQuota As Decimal = 1
                ' The share is the net paid over the invoice net. A net of 1000 with 400 paid
                ' gives 0.4, so taxable 800 plus non-taxable 200 contributes 400. A zero net or
                ' full payment keeps the share at 1.
                If lD.NettoFattura <> 0 AndAlso lD.CompensoPagato < lD.NettoFattura Then lQuota = lD.CompensoPagato / lD.NettoFattura
                ' Each invoice is rounded to the cent before being added, so Importo1 is a sum of
                ' rounded amounts.
                lRiga.Importo1 += CDbl(Math.Round((lD.ImponibileFattura + lD.NonImponibileFattura) * lQuota, 2, MidpointRounding.AwayFromZero))
                lRiga.Importo2 += CDbl(lD.RitenutaOperata)
                ' Invoice references accumulate into one text joined by ", ".
                lRiga.Testo3 = Txt_ConcatenaStringa(lRiga.Testo3, "Fatt. n. " & lD.LinkFattura.Numero & " del " & FormattaData(lD.LinkFattura.Data, eTipoFormatoData.eTFD_Italiano), ", ")
            Next
            lRighe.Add(lRiga)
            ' HashSet.Add returns True only the first time an Id is seen, so each condominium gets
            ' exactly one header.
            If lCondominiIntestati.Add(lCondominio.Id) Then lIntestazioni.Add(CR_InizializzaIntestazione(lOpzioni, lCondominio))
        Next
        If lRighe.Count = 0 Then Return Nothing

        ' The letter rows feed the "anagrafiche" table, and the headers feed the "intestazioni"
        ' table of the rptIntestazione subreport.
        lReport.Database.Tables("anagrafiche").SetDataSource(lRighe)
        lReport.OpenSubreport("rptIntestazione.rpt").Database.Tables("intestazioni").SetDataSource(lIntestazioni)
        lOpzioni.ApplicaAlReport(lReport, FunzioniEStampeBralaTix.eLingua.Italiano)
        Dim lViewer As New frmCRViewer
        lViewer.MostraReport(lReport, lOpzioni)
        Return lOpzioni
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Ritenute operate " & AnnoFiscale
    End Function
End Class
