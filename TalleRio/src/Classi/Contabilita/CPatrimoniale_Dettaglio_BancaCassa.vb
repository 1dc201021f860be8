''' <summary>
''' The movements of one bank or cash account (a year's account bridge) for the balance sheet:
''' balance before the period, collections, other receipts, payments of this year's and of
''' earlier years' expenses, other outgoings, the balance at the partial end date and at the end.
''' </summary>
Public Class CPatrimoniale_Dettaglio_BancaCassa
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' Calcola goes through this link to reach the bank account, so it must be set before
            ' Calcola runs.
            .CreaEAggiungiCampoLinker("Id_Ponte_Esercizio_Conto", PerFieldType.ftInteger, GetType(CPonteEsercizioConto))
            ' Each amount starts at 0 and is filled by Calcola.
            .CreaEAggiungiCampo("Saldo_Iniziale", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Totale_Versamenti", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Totale_Entrate_Diverse", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Totale_Spese_Attuali", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Totale_Spese_Precedenti", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Totale_Uscite_Diverse", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Saldo_Parziale", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Saldo_Finale", PerFieldType.ftCurrency, 0, False, True, 0)
        End With
    End Sub

    Public Property LinkPonteEsercizioConto As CPonteEsercizioConto
        Get
            Return DirectCast(Me.getCampo("Id_Ponte_Esercizio_Conto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            DirectCast(Me.getCampo("Id_Ponte_Esercizio_Conto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property SaldoIniziale As Decimal
        Get
            Return Me.getCampo("Saldo_Iniziale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Iniziale").AsCurrency = value
        End Set
    End Property

    Public Property TotaleVersamenti As Decimal
        Get
            Return Me.getCampo("Totale_Versamenti").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Totale_Versamenti").AsCurrency = value
        End Set
    End Property

    Public Property TotaleEntrateDiverse As Decimal
        Get
            Return Me.getCampo("Totale_Entrate_Diverse").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Totale_Entrate_Diverse").AsCurrency = value
        End Set
    End Property

    Public Property TotaleSpeseAttuali As Decimal
        Get
            Return Me.getCampo("Totale_Spese_Attuali").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Totale_Spese_Attuali").AsCurrency = value
        End Set
    End Property

    Public Property TotaleSpesePrecedenti As Decimal
        Get
            Return Me.getCampo("Totale_Spese_Precedenti").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Totale_Spese_Precedenti").AsCurrency = value
        End Set
    End Property

    Public Property TotaleUsciteDiverse As Decimal
        Get
            Return Me.getCampo("Totale_Uscite_Diverse").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Totale_Uscite_Diverse").AsCurrency = value
        End Set
    End Property

    Public Property SaldoParziale As Decimal
        Get
            Return Me.getCampo("Saldo_Parziale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Parziale").AsCurrency = value
        End Set
    End Property

    Public Property SaldoFinale As Decimal
        Get
            Return Me.getCampo("Saldo_Finale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Finale").AsCurrency = value
        End Set
    End Property

    ''' <summary>What moved after the partial end date.</summary>
    Public ReadOnly Property ImportoDopoFineParziale As Decimal
        Get
            ' SaldoParziale is the balance up to the partial end date and SaldoFinale the balance
            ' up to the end date, so partial 800 and final 1000 give 200.
            Return Me.SaldoFinale - Me.SaldoParziale
        End Get
    End Property

    Public ReadOnly Property GetTestoRiferimento As String
        Get
            ' An unset link gives an empty text, so CreaDescrizioneBreve then shows only the
            ' amount.
            If AssignedAndSet(Me.LinkPonteEsercizioConto) Then Return CR_Patrimoniale_GetRiferimentoContoEsercizio(Me.LinkPonteEsercizioConto).Trim
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Reads the movements of the account (all the years' bridges on the same account): before
    ''' pDataInizio for the opening balance, then by kind up to pDataFine; pEsercizio is the year
    ''' whose expenses count as "this year's".
    ''' </summary>
    Public Sub Calcola(ByVal pEsercizio As CEsercizio, ByVal pDataInizio As Date, ByVal pDataFineParziale As Date, ByVal pDataFine As Date)
        ' The query filters on the bank account, not on this bridge, so the movements of every
        ' year's bridge on the same account are counted.
        Dim lConto As CContoCorrente = Me.LinkPonteEsercizioConto.LinkContoCondominio.LinkConto
        Dim lIncasso As String = MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)))
        Dim lSpesa As String = MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)))
        ' The amount of a payment line is scaled by its multiplier, and a missing multiplier
        ' counts as 1.
        Dim lImporto As String = "p.importo * coalesce(p.moltiplicatore_contabile, 1)"
        Dim lSql As String
        lSql = "Select"
        ' Column 0 is the opening balance: movements dated before @p1 (pDataInizio), with
        ' collections added and every other type subtracted.
        lSql &= " coalesce(Sum(Case When p.data < @p1 Then (Case When tr.valore = " & lIncasso & " Then " & lImporto & " Else -" & lImporto & " End) Else 0 End), 0),"
        ' Column 1 covers collections from pDataInizio on.
        lSql &= " coalesce(Sum(Case When p.data >= @p1 And tr.valore = " & lIncasso & " Then " & lImporto & " Else 0 End), 0),"
        ' Column 2 takes movements that are neither collections nor expenses and have a negative
        ' amount, turned positive: an amount of -50 adds 50 to the other receipts.
        lSql &= " coalesce(Sum(Case When p.data >= @p1 And tr.valore <> " & lIncasso & " And tr.valore <> " & lSpesa & " And " & lImporto & " < 0 Then -" & lImporto & " Else 0 End), 0),"
        ' Columns 3 and 4 split expenses by whether the entry belongs to year @p2 (pEsercizio) or
        ' to another year.
        lSql &= " coalesce(Sum(Case When p.data >= @p1 And tr.valore = " & lSpesa & " And r.id_esercizio = @p2 Then " & lImporto & " Else 0 End), 0),"
        lSql &= " coalesce(Sum(Case When p.data >= @p1 And tr.valore = " & lSpesa & " And r.id_esercizio <> @p2 Then " & lImporto & " Else 0 End), 0),"
        ' Column 5 takes the non-negative movements of the other types, the counterpart of column
        ' 2.
        lSql &= " coalesce(Sum(Case When p.data >= @p1 And tr.valore <> " & lIncasso & " And tr.valore <> " & lSpesa & " And " & lImporto & " >= 0 Then " & lImporto & " Else 0 End), 0),"
        ' Column 6 applies the sign rule of column 0 to everything up to @p3 (pDataFineParziale),
        ' including movements before pDataInizio.
        lSql &= " coalesce(Sum(Case When p.data <= @p3 Then (Case When tr.valore = " & lIncasso & " Then " & lImporto & " Else -" & lImporto & " End) Else 0 End), 0)"
        lSql &= " From registrazionicontabilipagamenti p"
        lSql &= " Inner Join registrazionicontabili r On r.id = p.id_registrazione_contabile"
        lSql &= " Inner Join catalogo tr On tr.id = r.id_tipo"
        lSql &= " Inner Join contiesercizi pe On pe.id = p.id_conto_esercizio"
        lSql &= " Inner Join conticondominio pc On pc.id = pe.id_conto_condominio"
        ' The outer filter on @p4 (pDataFine) limits columns 1 to 5 to pDataInizio through
        ' pDataFine inclusive.
        lSql &= " Where pc.id_conto = @p0 And p.data <= @p4"
        ' Parameters are positional: @p0 is the account id, @p1 the start date, @p2 the year id,
        ' @p3 the partial end date and @p4 the end date.
        Dim lRighe As DataTable = MainDB.CaricaTabella(lSql, lConto.Id, pDataInizio, pEsercizio.Id, pDataFineParziale, pDataFine)
        ' An aggregate without Group By always returns one row, and coalesce turns sums over no
        ' lines into 0, so CDec receives a number even for an account with no movements.
        Dim lRiga As DataRow = lRighe.Rows(0)
        Me.SaldoIniziale = CDec(lRiga(0))
        Me.TotaleVersamenti = CDec(lRiga(1))
        Me.TotaleEntrateDiverse = CDec(lRiga(2))
        Me.TotaleSpeseAttuali = CDec(lRiga(3))
        Me.TotaleSpesePrecedenti = CDec(lRiga(4))
        Me.TotaleUsciteDiverse = CDec(lRiga(5))
        Me.SaldoParziale = CDec(lRiga(6))
        ' This matches the column 0 sign rule carried up to pDataFine, because columns 2 and 5
        ' together make up minus the other types. Example: 1000 + 300 + 20 - 200 - 50 - 10 = 1060.
        Me.SaldoFinale = Me.SaldoIniziale + Me.TotaleVersamenti + Me.TotaleEntrateDiverse - Me.TotaleSpeseAttuali - Me.TotaleSpesePrecedenti - Me.TotaleUsciteDiverse
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Gives "reference: amount" text with the closing balance.
        Return Txt_ConcatenaStringa(Me.GetTestoRiferimento, FormattaValuta(Me.SaldoFinale, True), ": ")
    End Function
End Class
