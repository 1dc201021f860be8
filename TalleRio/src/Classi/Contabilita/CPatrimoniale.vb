''' <summary>
''' The balance sheet of a financial year (with, when asked, the linked earlier years still open):
''' bank, post and cash accounts, funds, debts to suppliers, owners' balances, collections and
''' expenses of the period. AggiornaDati computes everything; the items are computed on first use.
''' </summary>
Public Class CPatrimoniale
    Inherits CVirtualElement

    ''' <summary>
    ''' The three account groups share one type, and each holds Dettagli and TotaliPerEsercizio. All
    ''' eight parts are filled by AggiornaDati. fCalcolato marks the result as current; in this
    ''' class it is cleared only by the setters of LinkEsercizio, DataInizio and DataFine.
    ''' </summary>
    Private fBanche As CPatrimoniale_ContiCasse
    Private fCasse As CPatrimoniale_ContiCasse
    Private fFondi As CPatrimoniale_ContiCasse
    Private fResidui As CPatrimoniale_Residui
    Private fQuotePersone As CPatrimoniale_QuotePersone
    Private fIncassi As CPatrimoniale_Dettaglio_Incassi
    Private fSpeseCondominiali As CPatrimoniale_Dettaglio_RegistrazioniSpeseDettagli
    Private fSpesePersonali As CPatrimoniale_Dettaglio_RegistrazioniSpeseDettagli
    Private fCalcolato As Boolean

    ''' <summary>
    ''' Each part receives Me as a back reference. The two expense parts differ only by their second
    ''' argument, False for the condominium expenses and True for the personal ones.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Situazione patrimoniale"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_Fine_Parziale", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Separa_Conguaglio", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampo("Includi_Esercizi_Precedenti", PerFieldType.ftStrBool, 1, False, True, "N")
        End With
        fBanche = New CPatrimoniale_ContiCasse(Me)
        fCasse = New CPatrimoniale_ContiCasse(Me)
        fFondi = New CPatrimoniale_ContiCasse(Me)
        fResidui = New CPatrimoniale_Residui(Me)
        fQuotePersone = New CPatrimoniale_QuotePersone(Me)
        fIncassi = New CPatrimoniale_Dettaglio_Incassi(Me)
        fSpeseCondominiali = New CPatrimoniale_Dettaglio_RegistrazioniSpeseDettagli(Me, False)
        fSpesePersonali = New CPatrimoniale_Dettaglio_RegistrazioniSpeseDettagli(Me, True)
    End Sub

    Public Property SeparaConguaglio As Boolean
        Get
            Return Me.getCampo("Separa_Conguaglio").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Separa_Conguaglio").AsBoolean = value
        End Set
    End Property

    Public Property IncludiEserciziPrecedenti As Boolean
        Get
            Return Me.getCampo("Includi_Esercizi_Precedenti").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Includi_Esercizi_Precedenti").AsBoolean = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
            fCalcolato = False
        End Set
    End Property

    ''' <summary>The start of the period: the one given, else the year's.</summary>
    Public Property DataInizio As Date
        Get
            Dim lData As Date = Me.getCampo("Data_Inizio").AsDateTime
            ' For example, with no Data_Inizio stored and a year running from 1 January to 31
            ' December, the start is 1 January. With neither a stored date nor a year, the start
            ' is Date.MinValue.
            If lData = Date.MinValue AndAlso AssignedAndSet(Me.LinkEsercizio) Then lData = Me.LinkEsercizio.DataInizio
            Return lData
        End Get
        Set(value As Date)
            Me.getCampo("Data_Inizio").AsDateTime = value
            fCalcolato = False
        End Set
    End Property

    ''' <summary>The end of the period: the one given, else the year's.</summary>
    Public Property DataFine As Date
        Get
            Dim lData As Date = Me.getCampo("Data_Fine").AsDateTime
            If lData = Date.MinValue AndAlso AssignedAndSet(Me.LinkEsercizio) Then lData = Me.LinkEsercizio.DataFine
            Return lData
        End Get
        Set(value As Date)
            Me.getCampo("Data_Fine").AsDateTime = value
            fCalcolato = False
        End Set
    End Property

    ''' <summary>
    ''' There is no separate partial start, so amounts "up to" the partial date always start at
    ''' DataInizio.
    ''' </summary>
    Public Function GetDataInizioParziale() As Date
        Return Me.DataInizio
    End Function

    ''' <summary>The partial end date (for the amounts "up to" a date inside the period): the one given, else the end.</summary>
    Public Function GetDataFineParziale() As Date
        ' For example, with a period ending 31 December: a stored 30 June gives 30 June, while a
        ' stored date after 31 December, or no date, gives 31 December. The partial end is
        ' therefore never after DataFine.
        Dim lData As Date = Me.getCampo("Data_Fine_Parziale").AsDateTime
        If lData = Date.MinValue OrElse lData > Me.DataFine Then lData = Me.DataFine
        Return lData
    End Function

    ''' <summary>
    ''' The earlier linked years included in the balance sheet (only with IncludiEserciziPrecedenti):
    ''' with pSoloAttivi only the open ones, with pRicorsivo also those linked to them.
    ''' </summary>
    Public Function GetEserciziAggiuntiviDaIncludere(Optional ByVal pSoloAttivi As Boolean = True, Optional ByVal pRicorsivo As Boolean = True) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CEsercizio))
        ' The result is empty unless the flag is on and a year is set, so GetEsercizi then yields
        ' only the main year.
        If Not Me.IncludiEserciziPrecedenti OrElse Not AssignedAndSet(Me.LinkEsercizio) Then Return lColl
        ' The first argument passed to GetEserciziPrecedentiCollegati is False. The filter on open
        ' years is then applied here, through pSoloAttivi.
        For Each lEs As CEsercizio In Me.LinkEsercizio.GetEserciziPrecedentiCollegati(False, pRicorsivo)
            If Not pSoloAttivi OrElse lEs.Attivo Then lColl.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>The year and the additional ones.</summary>
    Private Function GetEsercizi() As CPerCollection
        Dim lColl As New CPerCollection(GetType(CEsercizio))
        If Not AssignedAndSet(Me.LinkEsercizio) Then Return lColl
        ' The main year is added first, so every loop over this list meets it before the earlier
        ' years.
        lColl.AggiungiNuovo(Me.LinkEsercizio, -1, Nothing, True, Nothing, True)
        For Each lEs As CEsercizio In GetEserciziAggiuntiviDaIncludere()
            lColl.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>Computes every item of the balance sheet (with pMostraAttesa a progress window is shown).</summary>
    Public Sub AggiornaDati(ByVal pMostraAttesa As Boolean)
        Dim lProgresso As CProgressoOperazione = Nothing
        ' Only the three account groups are emptied here. The other five parts are rebuilt by
        ' their own Calcola calls further down.
        fBanche.Svuota()
        fCasse.Svuota()
        fFondi.Svuota()
        ' The flag is set before the year check. Without a year the parts stay empty, and
        ' AssicuraCalcolo does not rerun the computation on every read.
        fCalcolato = True
        If Not AssignedAndSet(Me.LinkEsercizio) Then Exit Sub
        If pMostraAttesa Then
            lProgresso = New CProgressoOperazione
            lProgresso.Inizializza(True, 0, 6, 1)
        End If
        Dim lEsercizi As CPerCollection = GetEsercizi()
        Dim lDal As Date = Me.DataInizio
        Dim lAl As Date = Me.DataFine
        ' The dates are read once, so the fallbacks to the year's dates and the partial-end rule
        ' are evaluated a single time for all parts.
        Dim lParziale As Date = GetDataFineParziale()

        If Assigned(lProgresso) Then lProgresso.Aggiorna(1, "Situazione patrimoniale", "Conti correnti e casse")
        ' The same account can be linked to several included years. lContiVisti counts each
        ' account once, under the first year that lists it, which is the main year when it appears
        ' there.
        Dim lContiVisti As New List(Of Integer)
        For Each lEs As CEsercizio In lEsercizi
            For Each lPonte As CPonteEsercizioConto In lEs.ContiEsercizio.Validi(True)
                Dim lConto As CContoCorrente = lPonte.LinkContoCondominio.LinkConto
                If Not AssignedAndSet(lConto) OrElse lContiVisti.Contains(lConto.Id) Then Continue For
                lContiVisti.Add(lConto.Id)
                ' The type stays 0 unless the branch → bank → type chain is fully set and its
                ' Valore is numeric.
                Dim lTipo As Integer = 0
                If AssignedAndSet(lConto.LinkFiliale) AndAlso AssignedAndSet(lConto.LinkFiliale.LinkBanca) AndAlso AssignedAndSet(lConto.LinkFiliale.LinkBanca.LinkTipo) AndAlso IsNumeric(lConto.LinkFiliale.LinkBanca.LinkTipo.Valore) Then
                    lTipo = CInt(lConto.LinkFiliale.LinkBanca.LinkTipo.Valore)
                End If
                Dim lDett As New CPatrimoniale_Dettaglio_BancaCassa
                lDett.LinkPonteEsercizioConto = lPonte
                ' Every account is computed against the main year, whichever year lEs it came
                ' from, using the period start, the partial end and the period end.
                lDett.Calcola(Me.LinkEsercizio, lDal, lParziale, lAl)
                ' A fund keeps only its partial and final balances in its detail. Its opening
                ' balance goes only into the per-year total.
                If lTipo = eTipoBanca.eTB_Fondo Then
                    Dim lFondo As New CPatrimoniale_Dettaglio_Fondo
                    lFondo.LinkFondo = lConto
                    lFondo.SaldoParziale = lDett.SaldoParziale
                    lFondo.SaldoFinale = lDett.SaldoFinale
                    fFondi.Dettagli.AggiungiNuovo(lFondo, -1, Nothing, True, Nothing, True)
                    ' The total that Trova returns for the year lEs takes the opening balance by
                    ' addition and the closing balance through AggiungiSaldoFinale.
                    Dim lTotF As CPatrimoniale_TotalePerEsercizio = CPatrimoniale_TotalePerEsercizio.Trova(fFondi.TotaliPerEsercizio, lEs, lFondo)
                    lTotF.SaldoIniziale += lDett.SaldoIniziale
                    lTotF.AggiungiSaldoFinale(lDett.SaldoFinale)
                Else
                    ' Cash accounts go to Casse, and every other type, including 0, goes to
                    ' Banche.
                    Dim lGruppo As CPatrimoniale_ContiCasse = If(lTipo = eTipoBanca.eTB_Cassa, fCasse, fBanche)
                    lGruppo.Dettagli.AggiungiNuovo(lDett, -1, Nothing, True, Nothing, True)
                    Dim lTot As CPatrimoniale_TotalePerEsercizio = CPatrimoniale_TotalePerEsercizio.Trova(lGruppo.TotaliPerEsercizio, lEs, lDett)
                    lTot.SaldoIniziale += lDett.SaldoIniziale
                    lTot.AggiungiSaldoFinale(lDett.SaldoFinale)
                End If
            Next
        Next

        If Assigned(lProgresso) Then lProgresso.Aggiorna(2, "Situazione patrimoniale", "Residui dei fornitori")
        ' Supplier residuals are computed only up to the period end, for the main year and the
        ' whole list of years.
        fResidui.Calcola(Me.LinkEsercizio, lEsercizi, lAl)
        If Assigned(lProgresso) Then lProgresso.Aggiorna(3, "Situazione patrimoniale", "Saldi dei condomini")
        ' Owners' balances depend only on the years, not on the period dates.
        fQuotePersone.Calcola(lEsercizi)
        If Assigned(lProgresso) Then lProgresso.Aggiorna(4, "Situazione patrimoniale", "Incassi")
        ' Collections and both expense parts take the period start, the partial end and the period
        ' end.
        fIncassi.Calcola(lEsercizi, lDal, lParziale, lAl)
        If Assigned(lProgresso) Then lProgresso.Aggiorna(5, "Situazione patrimoniale", "Spese")
        fSpeseCondominiali.Calcola(lEsercizi, lDal, lParziale, lAl)
        fSpesePersonali.Calcola(lEsercizi, lDal, lParziale, lAl)
        If Assigned(lProgresso) Then lProgresso.Termina()
    End Sub

    Private Sub AssicuraCalcolo()
        ' The first read of any part computes all of them, and later reads reuse the results until
        ' a setter clears fCalcolato.
        If Not fCalcolato Then AggiornaDati(False)
    End Sub

    Public ReadOnly Property Banche As CPatrimoniale_ContiCasse
        Get
            AssicuraCalcolo()
            Return fBanche
        End Get
    End Property

    Public ReadOnly Property Casse As CPatrimoniale_ContiCasse
        Get
            AssicuraCalcolo()
            Return fCasse
        End Get
    End Property

    Public ReadOnly Property Fondi As CPatrimoniale_ContiCasse
        Get
            AssicuraCalcolo()
            Return fFondi
        End Get
    End Property

    Public ReadOnly Property Residui As CPatrimoniale_Residui
        Get
            AssicuraCalcolo()
            Return fResidui
        End Get
    End Property

    Public ReadOnly Property QuotePersone As CPatrimoniale_QuotePersone
        Get
            AssicuraCalcolo()
            Return fQuotePersone
        End Get
    End Property

    Public ReadOnly Property Incassi As CPatrimoniale_Dettaglio_Incassi
        Get
            AssicuraCalcolo()
            Return fIncassi
        End Get
    End Property

    Public ReadOnly Property SpeseCondominiali As CPatrimoniale_Dettaglio_RegistrazioniSpeseDettagli
        Get
            AssicuraCalcolo()
            Return fSpeseCondominiali
        End Get
    End Property

    Public ReadOnly Property SpesePersonali As CPatrimoniale_Dettaglio_RegistrazioniSpeseDettagli
        Get
            AssicuraCalcolo()
            Return fSpesePersonali
        End Get
    End Property

    ''' <summary>Owners' credits: the positive closing balances (all of the balance when not split).</summary>
    Private Function CreditiVersoCondomini() As Decimal
        ' With SeparaConguaglio, credits and debits come from QuotePersone's separate totals.
        ' Otherwise the net final balance goes to one side only: a net +300 gives a credit of 300
        ' and a debit of 0, while a net -120 gives a credit of 0 and a debit of 120.
        If Me.SeparaConguaglio Then Return Me.QuotePersone.TotaleSaldiFinaliCredito
        Return Math.Max(Me.QuotePersone.SaldoFinale, 0D)
    End Function

    Private Function DebitiVersoCondomini() As Decimal
        ' The separate debit total is negated, in the same way the non-split branch negates the
        ' net balance.
        If Me.SeparaConguaglio Then Return -Me.QuotePersone.TotaleSaldiFinaliDebito
        Return Math.Max(-Me.QuotePersone.SaldoFinale, 0D)
    End Function

    ''' <summary>Assets: banks, post offices and cash, and what the owners still owe.</summary>
    Public Function TotaleAttivo() As Decimal
        ' Each getter used here triggers the computation if it is still pending.
        Return Me.Banche.SaldoFinale + Me.Casse.SaldoFinale + CreditiVersoCondomini()
    End Function

    ''' <summary>Liabilities: debts to suppliers, funds, and what is owed back to the owners.</summary>
    Public ReadOnly Property TotalePassivo As Decimal
        Get
            Return Me.Residui.SaldoFinale() + Me.Fondi.SaldoFinale + DebitiVersoCondomini()
        End Get
    End Property

    ''' <summary>What the owners had to cover: opening balances and the expenses of the period.</summary>
    Public ReadOnly Property TotaleSaldoRendicontoPositivo As Decimal
        Get
            ' For example, an opening balance of 1000, condominium expenses of 5000 and personal
            ' expenses of 200 give 6200.
            Return Me.QuotePersone.SaldoIniziale + Me.SpeseCondominiali.SaldoFinale + Me.SpesePersonali.SaldoFinale
        End Get
    End Property

    ''' <summary>How it was covered: the collections, and what the owners still owe at the end.</summary>
    Public ReadOnly Property TotaleSaldoRendicontoNegativo As Decimal
        Get
            ' Continuing the example, collections of 4500 and a final owners' balance of 1700 also
            ' give 6200, so SaldoConsuntivo is 0.
            Return Me.Incassi.SaldoFinale + Me.QuotePersone.SaldoFinale
        End Get
    End Property

    ''' <summary>The difference of the statement's two sides: 0 when every expense and collection reached the owners' balances.</summary>
    Public Function SaldoConsuntivo() As Decimal
        Return Me.TotaleSaldoRendicontoPositivo - Me.TotaleSaldoRendicontoNegativo
    End Function

    ''' <summary>
    ''' Only the sign of pSaldo is used. For example, 6200 against 6150 gives +50, which is "Importo
    ''' non ripartito ai condomini", while 6100 against 6150 gives -50, which is "Importo ripartito
    ''' in eccesso ai condomini".
    ''' </summary>
    Public Function DescrizioneSaldoConsuntivo(ByVal pSaldo As Decimal, Optional ByVal pLingua As Object = Nothing) As String
        If pSaldo = 0 Then Return "Rendiconto in quadratura"
        If pSaldo > 0 Then Return "Importo non ripartito ai condomini"
        Return "Importo ripartito in eccesso ai condomini"
    End Function

    ''' <summary>Income of the economic account: the collections.</summary>
    Public Function TotaleEntrateCE() As Decimal
        ' This is the same collections figure that appears on the negative side of the statement.
        Return Me.Incassi.SaldoFinale
    End Function

    ''' <summary>Outgoings of the economic account: the condominium and personal expenses.</summary>
    Public ReadOnly Property TotaleUsciteCE As Decimal
        Get
            Return Me.SpeseCondominiali.SaldoFinale + Me.SpesePersonali.SaldoFinale
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = "Situazione patrimoniale"
        If AssignedAndSet(Me.LinkEsercizio) Then lTesto &= " - " & Me.LinkEsercizio.NomeEsteso
        Return lTesto
    End Function
End Class
