''' <summary>
''' A person in arrears in a year: for one quota (unit and role), the instalments due by a date,
''' what was paid on them and what is still owed.
''' </summary>
Public Class CMoroso
    Inherits CVirtualElement

    ''' <summary>
    ''' The constructor declares the fields that SqlMorosi returns under the same column names:
    ''' id_anagrafica, id_esercizio, id_quota_persona, id_tipo_ruolo, id_ui, ragione_sociale,
    ''' dovuto, versato and prima_scadenza. Rows loaded as CMoroso fill these fields, so a field and
    ''' its column must be renamed together.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Moroso"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica))
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio))
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona))
            .CreaEAggiungiCampoLinker("Id_Tipo_Ruolo", PerFieldType.ftInteger, GetType(CCatalogo))
            .CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare))
            .CreaEAggiungiCampo("Ragione_Sociale", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Dovuto", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Versato", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Prima_Scadenza", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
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

    Public Property LinkQuotaPersona As CQuotaPersona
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

    Public Property LinkUI As CUnitàImmobiliare
        Get
            Return DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CUnitàImmobiliare)
            DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property RagioneSociale As String
        Get
            Return Me.getCampo("Ragione_Sociale").AsString
        End Get
        Set(value As String)
            Me.getCampo("Ragione_Sociale").AsString = value
        End Set
    End Property

    Public Property Dovuto As Decimal
        Get
            Return Me.getCampo("Dovuto").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Dovuto").AsCurrency = value
        End Set
    End Property

    Public Property Versato As Decimal
        Get
            Return Me.getCampo("Versato").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Versato").AsCurrency = value
        End Set
    End Property

    Public Property PrimaScadenza As Date
        Get
            Return Me.getCampo("Prima_Scadenza").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Prima_Scadenza").AsDateTime = value
        End Set
    End Property

    ''' <summary>What is still owed.</summary>
    Public ReadOnly Property Saldo As Decimal
        Get
            ' A positive value means the quota is in arrears, and a negative value means the
            ' person has overpaid. For example, Dovuto 1200 and Versato 450 give 750. The query
            ' keeps a row only when this same difference is above the threshold.
            Return Me.Dovuto - Me.Versato
        End Get
    End Property

    ''' <summary>
    ''' The people in arrears on pAllaData in the years pEsercizi (none: all open years), one row
    ''' per quota: instalments (not cancelled, not flagged to be ignored in reminders) due by that
    ''' date, less the collections booked on the quota by then; only quotas owing more than
    ''' pSoglia are kept, most owed first.
    ''' </summary>
    Public Shared Function GetMorosi(ByVal pEsercizi As CPerCollection, ByVal pAllaData As Date, Optional ByVal pSoglia As Decimal = 0) As CPerCollection
        ' The collection is bound to MainDB and filled by running the query text, with each result
        ' row becoming one CMoroso.
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaDaQuery(SqlMorosi(pEsercizi, pAllaData, pSoglia), False, MainDB, GetType(CMoroso))
        Return lColl
    End Function

    ''' <summary>The list of arrears opened from the menu: the open years, today.</summary>
    Public Overrides Function SqlDiCaricamento() As String
        ' Passing Nothing for the years makes SqlMorosi fall back to the active years. The default
        ' threshold of 0 keeps only quotas with something still owed.
        Return SqlMorosi(Nothing, Today.Date)
    End Function

    ''' <summary>The query of GetMorosi.</summary>
    Private Shared Function SqlMorosi(ByVal pEsercizi As CPerCollection, ByVal pAllaData As Date, Optional ByVal pSoglia As Decimal = 0) As String
        ' A missing date (Date.MinValue) means today, so the cut-off is always a real date. It is
        ' formatted once by MainDB.SqlDate and the same text is reused in all three subqueries.
        If pAllaData = Date.MinValue Then pAllaData = Today.Date
        Dim lData As String = MainDB.SqlDate(pAllaData)
        Dim lSql As String
        ' The per-quota figures are computed in an inner select, aliased m. The outer query can
        ' then filter and sort on the computed dovuto and versato columns by their aliases.
        lSql = "Select * From (Select q.id as id_quota_persona, q.id_anagrafica, q.id_esercizio, q.id_tipo_ruolo, q.id_ui, anagrafica.ragione_sociale,"
        ' The dovuto column sums the instalment amounts reached through the chain rate →
        ' gruppiratequotepersone → gruppirateanagrafica → gruppirate. coalesce turns "no
        ' instalment" into 0, so the subtraction in the outer Where never meets NULL.
        lSql &= " (Select coalesce(Sum(rate.importo), 0) From rate, gruppiratequotepersone g, gruppirateanagrafica ga, gruppirate gr"
        lSql &= "   Where rate.id_gruppo_rate_quota_persona = g.id And g.id_gruppo_rate_anagrafica = ga.id And ga.id_gruppo_rate = gr.id"
        ' A NULL flag counts as 'N'. An instalment counts only if it, its quota group and its
        ' person group are all not cancelled, and its overall group is not marked to be ignored in
        ' reminders.
        lSql &= "   And g.id_quota_persona = q.id And coalesce(rate.annullata, 'N') <> 'S' And coalesce(g.annullata, 'N') <> 'S' And coalesce(ga.annullata, 'N') <> 'S' And coalesce(gr.ignora_nei_solleciti, 'N') <> 'S'"
        lSql &= "   And rate.data <= " & lData & ") as dovuto,"
        ' The versato column sums the detail amounts booked on this quota whose registration type
        ' has a catalog valore equal to the eTRC_Incasso number written as text. The cut-off is
        ' tested on the registration date, not on any date of the detail.
        lSql &= " (Select coalesce(Sum(d.importo), 0) From registrazionicontabilidettagli d, registrazionicontabili r, catalogo c"
        lSql &= "   Where d.id_registrazione_contabile = r.id And r.id_tipo = c.id And c.valore = " & MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)))
        lSql &= "   And d.id_quota_persona = q.id And r.data <= " & lData & ") as versato,"
        ' The prima_scadenza column is the earliest instalment date up to the cut-off. It checks
        ' only the instalment's own cancellation flag, and Min gives NULL when no instalment
        ' matches.
        lSql &= " (Select Min(rate.data) From rate, gruppiratequotepersone g Where rate.id_gruppo_rate_quota_persona = g.id And g.id_quota_persona = q.id"
        lSql &= "   And coalesce(rate.annullata, 'N') <> 'S' And rate.data <= " & lData & ") as prima_scadenza"
        ' The inner joins keep only quotas whose person and year rows exist. The join on esercizi
        ' is what allows the attivo filter in the fallback branch.
        lSql &= " From quotepersona q Inner Join anagrafica On anagrafica.id = q.id_anagrafica Inner Join esercizi On esercizi.id = q.id_esercizio"
        ' The requested years are copied, skipping unset entries. A collection holding only unset
        ' elements therefore behaves like Nothing and falls back to the active years.
        Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
        If pEsercizi IsNot Nothing Then
            For Each lEs As CPerElement In pEsercizi
                If AssignedAndSet(lEs) Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
            Next
        End If
        If lEsercizi.Count > 0 Then
            ' With explicit years, the quotas are restricted to those years' ids through
            ' MainDB.SqlIN on q.id_esercizio.
            lSql = Txt_ConcatenaStringa(lSql & " Where", MainDB.SqlIN("q.id_esercizio", lEsercizi, "id",,, False), " ")
        Else
            lSql &= " Where esercizi.attivo = 'S'"
        End If
        ' The comparison is strict. With pSoglia 0, a quota with a balance of exactly 0, or in
        ' credit, is dropped. With pSoglia 50, a balance of 50.00 is dropped and 50.01 is kept.
        lSql &= ") m Where (m.dovuto - m.versato) > " & MainDB.SqlDouble(pSoglia)
        ' Equal balances are ordered by the person's name, so the list order is stable for rows
        ' with the same amount.
        lSql &= " Order By (m.dovuto - m.versato) Desc, m.ragione_sociale"
        Return lSql
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(Me.RagioneSociale, FormattaValuta(Me.Saldo, True), " - ")
    End Function

    ''' <summary>
    ''' The unit is added with the prefix "int." and the year by its NomeEsteso, each only when
    ''' linked. The "da versare" amount is Saldo, meaning Dovuto minus Versato.
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = Me.RagioneSociale
        If AssignedAndSet(Me.LinkUI) Then lTesto = Txt_ConcatenaStringa(lTesto, "int. " & Me.LinkUI.GetStringaInterno(), " - ")
        If AssignedAndSet(Me.LinkEsercizio) Then lTesto = Txt_ConcatenaStringa(lTesto, Me.LinkEsercizio.NomeEsteso, " - ")
        Return lTesto & " - dovuto " & FormattaValuta(Me.Dovuto, True) & ", versato " & FormattaValuta(Me.Versato, True) & ", da versare " & FormattaValuta(Me.Saldo, True)
    End Function
End Class
