''' <summary>
''' A row of the summary of banks, post offices, cash desks and funds: one account of a
''' condominium with its balance at a date (Carica builds the rows).
''' </summary>
Public Class CEstrattoContoCassaBanca
    Inherits CVirtualElement

    ''' <summary>
    ''' Rows of this type come only from SqlEstratto. Its column aliases (id_condominio, id_conto,
    ''' nome_condominio, descrizione_conto, saldo) carry the same names as these fields, in lower
    ''' case.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Riepilogo istituti e fondi"
        NomeSingolo = "Riepilogo istituti e fondi"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio))
            .CreaEAggiungiCampoLinker("Id_Conto", PerFieldType.ftInteger, GetType(CContoCorrente))
            .CreaEAggiungiCampo("Nome_Condominio", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Descrizione_Conto", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Saldo", PerFieldType.ftCurrency, 0, False, True, 0)
        End With
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkConto As CContoCorrente
        Get
            Return DirectCast(Me.getCampo("Id_Conto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CContoCorrente)
            DirectCast(Me.getCampo("Id_Conto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property NomeCondominio As String
        Get
            Return Me.getCampo("Nome_Condominio").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Condominio").AsString = value
        End Set
    End Property

    Public Property DescrizioneConto As String
        Get
            Return Me.getCampo("Descrizione_Conto").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione_Conto").AsString = value
        End Set
    End Property

    Public Property Saldo As Decimal
        Get
            Return Me.getCampo("Saldo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' One row per account of the active condominiums (of pCondominio only when given), with the
    ''' balance of all its movements up to pAllaData: collections add, other payments take away
    ''' (times their accounting multiplier).
    ''' </summary>
    Public Shared Function Carica(ByVal pCondominio As CCondominio, ByVal pAllaData As Date) As CPerCollection
        ' The collection is bound to MainDB, and the query's rows are loaded as
        ' CEstrattoContoCassaBanca elements.
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaDaQuery(SqlEstratto(pCondominio, pAllaData), False, MainDB, GetType(CEstrattoContoCassaBanca))
        Return lColl
    End Function

    ''' <summary>The summary opened from the menu: every active condominium, today.</summary>
    Public Overrides Function SqlDiCaricamento() As String
        ' Passing Nothing as the condominium leaves out the filter on c.id, so every active
        ' condominium is listed.
        Return SqlEstratto(Nothing, Today.Date)
    End Function

    ''' <summary>The query of Carica.</summary>
    Private Shared Function SqlEstratto(ByVal pCondominio As CCondominio, ByVal pAllaData As Date) As String
        ' Date.MinValue is read as "no date" and replaced with today, so an unset date gives the
        ' current balance.
        If pAllaData = Date.MinValue Then pAllaData = Today.Date
        Dim lSql As String
        lSql = "Select pc.id_condominio, pc.id_conto, c.nome as nome_condominio, cc.descrizione as descrizione_conto,"
        ' Each payment counts +1 when its entry type's catalog value equals the integer of
        ' eTRC_Incasso, sent as an SQL string, and -1 otherwise. It is then multiplied by
        ' moltiplicatore_contabile, which is 1 when null. For example, a collection of 100 with no
        ' multiplier and a payment of 40 with multiplier 2 give 100 - 80 = 20.
        lSql &= " coalesce((Select Sum(p.importo * (Case When tr.valore = " & MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso))) & " Then 1 Else -1 End) * coalesce(p.moltiplicatore_contabile, 1))"
        lSql &= "   From registrazionicontabilipagamenti p Inner Join registrazionicontabili r On r.id = p.id_registrazione_contabile Inner Join catalogo tr On tr.id = r.id_tipo"
        ' Payments reach the account through contiesercizi and conticondominio. The match is on
        ' id_conto alone, so movements of every year, and of every conticondominio row for that
        ' account, are summed.
        lSql &= "   Inner Join contiesercizi pe On pe.id = p.id_conto_esercizio Inner Join conticondominio pc2 On pc2.id = pe.id_conto_condominio"
        ' The cut-off date is inclusive. With no movements, the sum is null and coalesce turns it
        ' into 0.
        lSql &= "   Where pc2.id_conto = pc.id_conto And p.data <= " & MainDB.SqlDate(pAllaData) & "), 0) as saldo"
        lSql &= " From conticondominio pc Inner Join condomini c On c.id = pc.id_condominio Inner Join conticorrenti cc On cc.id = pc.id_conto"
        ' Only condominiums whose attivo flag is 'S' are listed.
        lSql &= " Where c.attivo = 'S'"
        ' The condominium Id goes into the SQL as an integer literal.
        If AssignedAndSet(pCondominio) Then lSql &= " And c.id = " & CInt(pCondominio.Id)
        lSql &= " Order By c.nome, cc.descrizione"
        Return lSql
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The result reads "condominium - account: balance", with the balance formatted as
        ' currency.
        Return Txt_ConcatenaStringa(Txt_ConcatenaStringa(Me.NomeCondominio, Me.DescrizioneConto, " - "), FormattaValuta(Me.Saldo, True), ": ")
    End Function
End Class
