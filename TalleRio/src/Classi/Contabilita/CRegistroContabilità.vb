''' <summary>
''' The accounts' register: the payments moved on the chosen bank/cash accounts of the chosen
''' condominiums and years (EserciziPagamenti; none: all) between DataInizio and DataFine.
''' Collections add to the balance, every other payment takes from it (times its accounting
''' multiplier). SaldoFinale is the balance at DataFine of all movements up to it.
''' </summary>
Public Class CRegistroContabilità
    Inherits CVirtualElement

    ''' <summary>
    ''' The three filter collections start empty, and Condizioni adds no filter for an empty one.
    ''' fMovimenti caches the loaded movements: it is Nothing until Movimenti is first read, and
    ''' again after Ricalcola or InizializzaEserciziPagamenti_DaPrecedenti.
    ''' </summary>
    Private fCondomini As CPerCollection
    Private fContiCorrenti As CPerCollection
    Private fEserciziPagamenti As CPerCollection
    Private fMovimenti As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Registro di contabilità"
        With ElencoCampi
            ' Date.MinValue is the unset value for both dates. Movimenti, SaldoIniziale and
            ' SaldoFinale read it as no bound on that side.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Verifica_Allegati", PerFieldType.ftStrBool, 1, False, True, "N")
        End With
        fCondomini = New CPerCollection(GetType(CCondominio))
        fContiCorrenti = New CPerCollection(GetType(CContoCorrente))
        fEserciziPagamenti = New CPerCollection(GetType(CEsercizio))
    End Sub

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

    Public Property VerificaAllegati As Boolean
        Get
            Return Me.getCampo("Verifica_Allegati").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Verifica_Allegati").AsBoolean = value
        End Set
    End Property

    Public ReadOnly Property Condomini As CPerCollection
        Get
            Return fCondomini
        End Get
    End Property

    Public ReadOnly Property ContiCorrenti As CPerCollection
        Get
            Return fContiCorrenti
        End Get
    End Property

    Public ReadOnly Property EserciziPagamenti As CPerCollection
        Get
            Return fEserciziPagamenti
        End Get
    End Property

    ''' <summary>The years of the payments: pEsercizio and the linked years before it (with pSoloQuesto only pEsercizio).</summary>
    Public Sub InizializzaEserciziPagamenti_DaPrecedenti(ByVal pEsercizio As CEsercizio, ByVal pSoloQuesto As Boolean)
        ' The old years are removed first. A Nothing pEsercizio then exits before fMovimenti is
        ' cleared, so the year filter is gone (every year passes) but an already loaded Movimenti
        ' stays until Ricalcola.
        fEserciziPagamenti.Clear()
        If Not AssignedAndSet(pEsercizio) Then Exit Sub
        If pSoloQuesto Then
            fEserciziPagamenti.AggiungiNuovo(pEsercizio, -1, Nothing, True, Nothing, True)
        Else
            For Each lEs As CEsercizio In pEsercizio.GetEserciziPrecedentiCollegati(True, True)
                fEserciziPagamenti.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
            Next
        End If
        ' Clearing the cache makes the next read of Movimenti use the new years.
        fMovimenti = Nothing
    End Sub

    ''' <summary>The FROM/WHERE of the payments of the chosen accounts, condominiums and years (dates apart).</summary>
    Private Function Condizioni() As String
        ' Starts with From, so each caller puts its own Select in front and adds date conditions
        ' with " And " after it. The joins reach the registration type (tr), the year and the
        ' condominium account (pc) that the filters and Segno need.
        Dim lSql As String
        lSql = " From registrazionicontabilipagamenti p"
        lSql &= " Inner Join registrazionicontabili r On r.id = p.id_registrazione_contabile"
        lSql &= " Inner Join catalogo tr On tr.id = r.id_tipo"
        lSql &= " Inner Join esercizi On esercizi.id = r.id_esercizio"
        lSql &= " Inner Join contiesercizi pe On pe.id = p.id_conto_esercizio"
        lSql &= " Inner Join conticondominio pc On pc.id = pe.id_conto_condominio"
        ' (1 = 1) lets every later condition be joined with " And " even when no filter is added.
        lSql &= " Where (1 = 1)"
        ' Each filter is added only when its collection has items. With nothing chosen, all
        ' condominiums, accounts or years pass.
        If fCondomini.Count > 0 Then lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("esercizi.id_condominio", fCondomini, "id",,, False), " And ")
        If fContiCorrenti.Count > 0 Then lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("pc.id_conto", fContiCorrenti, "id",,, False), " And ")
        If fEserciziPagamenti.Count > 0 Then lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("p.id_esercizio", fEserciziPagamenti, "id",,, False), " And ")
        Return lSql
    End Function

    ''' <summary>
    ''' Gives +1 for a collection and -1 for any other type, times the accounting multiplier, with 1
    ''' when it is null. A collection of 100 with no multiplier counts +100; a payment of 100 with
    ''' multiplier 2 counts -200.
    ''' </summary>
    Private Function Segno() As String
        Return "(Case When tr.valore = " & MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso))) & " Then 1 Else -1 End) * coalesce(p.moltiplicatore_contabile, 1)"
    End Function

    ''' <summary>The balance at DataFine (or today) of all the movements up to it.</summary>
    Public ReadOnly Property SaldoFinale As Decimal
        Get
            ' With no DataFine the far date takes in every movement, so the result is the balance
            ' of all movements.
            Dim lAl As Date = If(Me.DataFine = Date.MinValue, New Date(9998, 12, 31), Me.DataFine)
            ' The date is passed as parameter @p0. There is no lower bound, so the sum runs from
            ' the first movement on.
            Dim lValore As String = MainDB.LeggiDaSqlConParametri("Select Sum(p.importo * " & Segno() & ")" & Condizioni() & " And p.data <= @p0", lAl)
            ' An empty or non-numeric reading gives 0.
            If lValore = "" OrElse Not IsNumeric(lValore) Then Return 0
            Return CDec(lValore)
        End Get
    End Property

    ''' <summary>The balance before DataInizio.</summary>
    Public ReadOnly Property SaldoIniziale As Decimal
        Get
            ' With no DataInizio nothing lies before the period, so the result is 0 without a
            ' query.
            If Me.DataInizio = Date.MinValue Then Return 0
            ' Strictly before DataInizio. Movimenti covers DataInizio to DataFine, both included,
            ' and SaldoFinale covers everything up to DataFine. So the three split the same
            ' movements by date: this balance plus the signed movements gives SaldoFinale.
            Dim lValore As String = MainDB.LeggiDaSqlConParametri("Select Sum(p.importo * " & Segno() & ")" & Condizioni() & " And p.data < @p0", Me.DataInizio)
            If lValore = "" OrElse Not IsNumeric(lValore) Then Return 0
            Return CDec(lValore)
        End Get
    End Property

    ''' <summary>The payments between DataInizio and DataFine, by date.</summary>
    Public ReadOnly Property Movimenti As CPerCollection
        Get
            ' Loaded once and kept. New dates or filters show only after Ricalcola, Cerca or
            ' InizializzaEserciziPagamenti_DaPrecedenti clears the cache.
            If fMovimenti Is Nothing Then
                Dim lSql As String = "Select p.*" & Condizioni()
                ' Unset dates add no bound. Here the dates are written into the text with SqlDate
                ' instead of being passed as parameters.
                If Me.DataInizio <> Date.MinValue Then lSql &= " And p.data >= " & MainDB.SqlDate(Me.DataInizio)
                If Me.DataFine <> Date.MinValue Then lSql &= " And p.data <= " & MainDB.SqlDate(Me.DataFine)
                ' Movements of the same day follow their registration number.
                lSql &= " Order By p.data, r.numero"
                fMovimenti = New CPerCollection(True, Me, MainDB)
                fMovimenti.CaricaDaQuery(lSql, False, MainDB, GetType(CRegistrazioneContabile_Pagamento))
            End If
            Return fMovimenti
        End Get
    End Property

    ''' <summary>Forgets the movements loaded, so that they are read again.</summary>
    Public Sub Ricalcola()
        fMovimenti = Nothing
    End Sub

    ''' <summary>The window's list: the movements the filter selects, filled by Cerca.</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        ' AutoCaricamento is off, so the list stays empty until Cerca fills it. Cerca looks the
        ' list up by the name "Movimenti".
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CRegistrazioneContabile_Pagamento), Nothing, "Movimenti", False).AutoCaricamento = False
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim lProcedure As CPerProcedureList = Sender
        ' With a Nothing Sender only the base procedures remain.
        If Not Assigned(lProcedure) Then Exit Sub
        Dim lProcedura As New CPerProcedura(Me)
        lProcedura.Nome = "Cerca"
        ' Cerca already has the event's signature, so it is wired directly.
        lProcedura.EventManager.OnEvent = AddressOf Cerca
        lProcedure.Add(lProcedura)
    End Sub

    ''' <summary>Reads again the movements between the dates into the window's list.</summary>
    Public Sub Cerca(ByVal vSender As Object)
        ' Ricalcola comes first so that Movimenti runs the query again with the dates now set.
        Ricalcola()
        Dim lElenco As CPerDetails = ElencoDettagli.TrovaDalNome("Movimenti")
        ' The list is cleared and refilled, never merged with what it held.
        lElenco.Clear()
        For Each lPagamento As CRegistrazioneContabile_Pagamento In Movimenti
            lElenco.AggiungiNuovo(lPagamento, -1, Nothing, True, Nothing, True)
        Next
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Registro di contabilità dal " & FormattaData(Me.DataInizio, eTipoFormatoData.eTFD_Italiano) & " al " & FormattaData(Me.DataFine, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
