''' <summary>
''' An accounting entry of a year, kept in RegistrazioniContabili and typed by a catalogue row. Its
''' four detail lists (lines, payments, invoices and attachments) are registered in DoLoadDetails
''' and read through the Dettagli, Pagamenti, Fatture and Allegati accessors. Totals are derived
''' from those lists: GetImporto sums the valid lines, GetPagato sums the valid payments within
''' optional date bounds, and Residuo subtracts one from the other. CheckDati numbers the entry as
''' max + 1 within its year and type when the number is 0, stores the totals, then validates. A
''' separate group of methods finds or builds the companion entry that carries an invoice's
''' withholding, linked back through Id_Fattura_Ritenuta_Acconto and Tipo_Ritenuta_Acconto.
''' </summary>
Public Class CRegistrazioneContabile
    Inherits CPerElement

    ''' <summary>
    ''' Caches of the four detail lists. Each accessor resolves its list into these fields through
    ''' ElencoDettagli.Carica on every call.
    ''' </summary>
    Private fCollDettagli As CPerDetails
    Private fCollPagamenti As CPerDetails
    Private fCollFatture As CPerDetails
    Private fCollAllegati As CPerDetails

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Registrazioni contabili"
        NomeTabella = "RegistrazioniContabili"
        NomeSingolo = "Registrazione contabile"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, False, False, 0, "TipiRegistrazione", Nothing)
            .CreaEAggiungiCampo("Numero", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            ' The default date is today's date, taken when the element is constructed.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today.Date, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_Pagato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            ' The multiplier defaults to 1.
            .CreaEAggiungiCampo("Moltiplicatore_Contabile", PerFieldType.ftInteger, 0, False, True, 1, Nothing, "", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True, False, 0, "", Nothing)
            ' The fund of the year this entry is charged to. It may be left empty.
            .CreaEAggiungiCampoLinker("Id_Fondo_Esercizio", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "Fondo", 0, True, False, 0, "", Nothing)
            ' Set only on withholding entries. Together with Tipo_Ritenuta_Acconto it lets
            ' GetRegistrazioneConRitenutaAcconto find the entry from the invoice.
            .CreaEAggiungiCampoLinker("Id_Fattura_Ritenuta_Acconto", PerFieldType.ftInteger, GetType(CFattura), "Fattura con ritenuta", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Tipo_Ritenuta_Acconto", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ignora", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ignora_Nei_Solleciti", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ignora_Residuo", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Nome_Colonna_Riparto", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Barcode", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Codice_Riversamento_PagoPA", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Anno_CLPC", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Certificazione_Straordinaria", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Tipo_Certificazione_Straordinaria", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo certificazione", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Intervento_18", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo intervento", 0, True, False, 0, "", Nothing)
            ' A link from one entry to another entry of this same table.
            .CreaEAggiungiCampoLinker("Id_Registrazione_CLPC_Trainante", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Intervento trainante", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Superbonus", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            ' The percentage is stored apart from the Superbonus flag. SetPercentualeSuperbonus
            ' writes both together, and GetPercentualeSuperbonus reads the percentage only when
            ' the flag is set.
            .CreaEAggiungiCampo("Percentuale_Superbonus", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("MD_Send_Code", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Interesse_F24", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Mora_F24", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With
    End Sub

#Region "Dettagli"

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)

        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As CPerListaJoins
        Dim lDett As CPerDetails

        lJoins = New CPerListaJoins
        ' Lines and payments both join their Id_Registrazione_Contabile to this entry's Id. Each
        ' list is registered under the name given as the last argument.
        lJoins.Add(New CPerJoin("Id_Registrazione_Contabile", Me.getCampo("Id")))
        ' The lines get no explicit ordering. This matters because GetFattura,
        ' InizializzaRegistrazioneConRitenutaAcconto and ApplicaImportoInProporzioneAiDettagli all
        ' rely on the order in which the lines come.
        lDett = lDS.AggiungiDettagli(0, 0, GetType(CRegistrazioneContabile_Dettaglio), lJoins, "Dettagli")

        lJoins = New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Registrazione_Contabile", Me.getCampo("Id")))
        lDett = lDS.AggiungiDettagli(0, 0, GetType(CRegistrazioneContabile_Pagamento), lJoins, "Pagamenti")
        ' Payments are ordered by date.
        lDett.ListaOrdinamenti.Add("Data")

        lJoins = New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Registrazione_Contabile", Me.getCampo("Id")))
        ' Invoices use the same join key. GetFattura takes the first valid one.
        lDS.AggiungiDettagli(0, 0, GetType(CFattura), lJoins, "Fatture")

        lJoins = New CPerListaJoins
        ' Attachments join on the generic Id_Oggetto column rather than on an entry-specific key.
        lJoins.Add(New CPerJoin("Id_Oggetto", Me.getCampo("Id")))
        lDS.AggiungiDettagli(0, 0, GetType(CAllegato), lJoins, "Allegati")
    End Sub

    Public Function Dettagli() As CPerDetails
        ' Each accessor refreshes its cache field and returns it. The other three accessors follow
        ' the same pattern for their own types.
        ElencoDettagli.Carica(Me.fCollDettagli, GetType(CRegistrazioneContabile_Dettaglio), True)
        Return Me.fCollDettagli
    End Function

    Public Function Pagamenti() As CPerDetails
        ElencoDettagli.Carica(Me.fCollPagamenti, GetType(CRegistrazioneContabile_Pagamento), True)
        Return Me.fCollPagamenti
    End Function

    Public Function Fatture() As CPerDetails
        ElencoDettagli.Carica(Me.fCollFatture, GetType(CFattura), True)
        Return Me.fCollFatture
    End Function

    Public Function Allegati() As CPerDetails
        ElencoDettagli.Carica(Me.fCollAllegati, GetType(CAllegato), True)
        Return Me.fCollAllegati
    End Function

#End Region

#Region "Campi"

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Numero As Integer
        Get
            Return Me.getCampo("Numero").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Numero").AsInteger = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property ImportoPagato As Decimal
        Get
            Return Me.getCampo("Importo_Pagato").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Pagato").AsCurrency = value
        End Set
    End Property

    Public Property MoltiplicatoreContabile As Integer
        Get
            Return Me.getCampo("Moltiplicatore_Contabile").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Moltiplicatore_Contabile").AsInteger = value
        End Set
    End Property

    Public Property LinkAnagraficaIncasso As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFondoEsercizio As CPonteEsercizioConto
        Get
            Return DirectCast(Me.getCampo("Id_Fondo_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            DirectCast(Me.getCampo("Id_Fondo_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFatturaRitenutaAcconto As CFattura
        Get
            Return DirectCast(Me.getCampo("Id_Fattura_Ritenuta_Acconto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFattura)
            DirectCast(Me.getCampo("Id_Fattura_Ritenuta_Acconto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property TipoRitenutaAcconto As eTipoRitenutaAcconto
        Get
            Return Me.getCampo("Tipo_Ritenuta_Acconto").AsInteger
        End Get
        Set(value As eTipoRitenutaAcconto)
            Me.getCampo("Tipo_Ritenuta_Acconto").AsInteger = value
        End Set
    End Property

    Public Property Ignora As Boolean
        Get
            Return Me.getCampo("Ignora").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Ignora").AsBoolean = value
        End Set
    End Property

    Public Property IgnoraNeiSolleciti As Boolean
        Get
            Return Me.getCampo("Ignora_Nei_Solleciti").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Ignora_Nei_Solleciti").AsBoolean = value
        End Set
    End Property

    Public Property IgnoraResiduo As Boolean
        Get
            Return Me.getCampo("Ignora_Residuo").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Ignora_Residuo").AsBoolean = value
        End Set
    End Property

    Public Property NomeColonnaRiparto As String
        Get
            Return Me.getCampo("Nome_Colonna_Riparto").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Colonna_Riparto").AsString = value
        End Set
    End Property

    Public Property Barcode As String
        Get
            Return Me.getCampo("Barcode").AsString
        End Get
        Set(value As String)
            Me.getCampo("Barcode").AsString = value
        End Set
    End Property

    Public Property CodiceRiversamentoPagoPA As String
        Get
            Return Me.getCampo("Codice_Riversamento_PagoPA").AsString
        End Get
        Set(value As String)
            Me.getCampo("Codice_Riversamento_PagoPA").AsString = value
        End Set
    End Property

    Public Property AnnoCLPC As Integer
        Get
            Return Me.getCampo("Anno_CLPC").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Anno_CLPC").AsInteger = value
        End Set
    End Property

    Public Property CertificazioneStraordinaria As Boolean
        Get
            Return Me.getCampo("Certificazione_Straordinaria").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Certificazione_Straordinaria").AsBoolean = value
        End Set
    End Property

    Public Property LinkTipoCertificazioneStraordinaria As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Certificazione_Straordinaria"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Certificazione_Straordinaria"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoIntervento18 As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Intervento_18"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Intervento_18"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRegistrazioneCLPCTrainante As CRegistrazioneContabile
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_CLPC_Trainante"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_CLPC_Trainante"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Superbonus As Boolean
        Get
            Return Me.getCampo("Superbonus").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Superbonus").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, so the flag and the percentage are only changed together through
    ''' SetPercentualeSuperbonus.
    ''' </summary>
    Public ReadOnly Property PercentualeSuperbonus As Double
        Get
            Return Me.getCampo("Percentuale_Superbonus").AsDouble
        End Get
    End Property

    ''' <summary>The withholding entry pays the late-payment interest of an F24 (tax code of the interest).</summary>
    Public Property InteresseF24 As Boolean
        Get
            Return Me.getCampo("Interesse_F24").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Interesse_F24").AsBoolean = value
        End Set
    End Property

    ''' <summary>The withholding entry pays a late-payment penalty of an F24 (tax codes of the penalty).</summary>
    Public Property MoraF24 As Boolean
        Get
            Return Me.getCampo("Mora_F24").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Mora_F24").AsBoolean = value
        End Set
    End Property

    ''' <summary>Marks the entry as a superbonus expense with the given deduction percentage (0 clears it).</summary>
    Public Sub SetPercentualeSuperbonus(ByVal pPercentuale As Double)
        Me.getCampo("Percentuale_Superbonus").AsDouble = pPercentuale
        ' For example, 110 sets the flag to True and 0 clears it. Any nonzero value, negative ones
        ' included, sets it.
        Me.Superbonus = (pPercentuale <> 0)
    End Sub

    ''' <summary>The superbonus deduction percentage of the entry (0 when it is not a superbonus expense).</summary>
    Public Function GetPercentualeSuperbonus() As Double
        If Not Me.Superbonus Then Return 0
        Return Me.PercentualeSuperbonus
    End Function

    ''' <summary>The supplier's name: of the entry's invoice, else of the entry's person.</summary>
    Public Sub CalcolaFornitore(ByRef Sender As Object)
        ' The cached invoices are used without reloading them.
        Dim lFattura As CFattura = GetFattura(False)
        ' The invoice supplier takes precedence. The entry's own person is used only when there is
        ' no invoice with a person, and the result is an empty string when neither is set.
        If Assigned(lFattura) AndAlso AssignedAndSet(lFattura.LinkAnagrafica) Then
            Sender = lFattura.LinkAnagrafica.CreaDescrizioneBreve()
        ElseIf AssignedAndSet(Me.LinkAnagraficaIncasso) Then
            Sender = Me.LinkAnagraficaIncasso.CreaDescrizioneBreve()
        Else
            Sender = ""
        End If
    End Sub

#End Region

#Region "Importi"

    ''' <summary>The entry's total: the sum of its valid detail lines.</summary>
    Public Function GetImporto() As Decimal
        Dim lTotale As Decimal = 0
        Dim lDettaglio As CRegistrazioneContabile_Dettaglio
        ' Only lines returned by Validi(True) count. For example, lines of 100 and 40.50 give
        ' 140.50.
        For Each lDettaglio In Me.Dettagli.Validi(True)
            lTotale += lDettaglio.Importo
        Next
        Return lTotale
    End Function

    ''' <summary>What the entry owes: the total of its detail lines.</summary>
    Public Function Dovuto() As Decimal
        Return GetImporto()
    End Function

    ''' <summary>
    ''' The amount paid between pDal and pAl (Date.MinValue/Nothing: no bound). Without
    ''' pAncheNonConfermati only the confirmed payments count.
    ''' </summary>
    Public Function GetPagato(ByVal pDal As Date, ByVal pAl As Date, ByVal pAncheNonConfermati As Boolean) As Decimal
        Dim lTotale As Decimal = 0
        Dim lPagamento As CRegistrazioneContabile_Pagamento
        For Each lPagamento In Me.Pagamenti.Validi(True)
            ' An unset bound is open. Both bounds are inclusive, so a payment dated exactly pDal
            ' or pAl counts.
            If pDal <> Date.MinValue AndAlso lPagamento.Data < pDal Then Continue For
            If pAl <> Date.MinValue AndAlso lPagamento.Data > pAl Then Continue For
            ' Unconfirmed payments are skipped unless pAncheNonConfermati is True.
            If Not pAncheNonConfermati AndAlso Not lPagamento.Confermato Then Continue For
            lTotale += lPagamento.Importo
        Next
        Return lTotale
    End Function

    ''' <summary>What is still to be paid: the amount due less all payments.</summary>
    Public ReadOnly Property Residuo As Decimal
        Get
            ' Every valid payment counts here, confirmed or not and with no date bounds. For
            ' example, 500 due with payments of 200 and an unconfirmed 100 leaves 200.
            Return Me.Dovuto() - Me.GetPagato(Date.MinValue, Date.MinValue, True)
        End Get
    End Property

    ''' <summary>Brings the stored totals (Importo, Importo_Pagato) in line with details and payments.</summary>
    Public Sub AggiornaCampiCalcolatiDaSalvare()
        ' The stored amount is overwritten with the sum of the lines, even when an amount was
        ' typed. CheckDati, by contrast, fills it only when it is 0.
        Me.Importo = Me.GetImporto()
        ' The stored paid amount includes unconfirmed payments.
        Me.ImportoPagato = Me.GetPagato(Date.MinValue, Date.MinValue, True)
    End Sub

    ''' <summary>
    ''' Sets this entry's detail lines to pImporto, split in the proportions of the lines of
    ''' pOrigine. Without lines of its own the entry gets a copy of the origin's lines. Rounding
    ''' to the cent is absorbed by the last line.
    ''' </summary>
    Public Sub ApplicaImportoInProporzioneAiDettagli(ByVal pOrigine As CRegistrazioneContabile, ByVal pImporto As Decimal)
        Dim lOrigine As List(Of CRegistrazioneContabile_Dettaglio) = New List(Of CRegistrazioneContabile_Dettaglio)
        Dim lDest As List(Of CRegistrazioneContabile_Dettaglio) = New List(Of CRegistrazioneContabile_Dettaglio)
        Dim lDettaglio As CRegistrazioneContabile_Dettaglio
        Dim lTotaleOrigine As Decimal = 0
        Dim lAssegnato As Decimal = 0

        ' The origin's valid lines and their total fix the proportions. Each destination line at
        ' index i takes the share of origin line i.
        For Each lDettaglio In pOrigine.Dettagli.Validi(True)
            lOrigine.Add(lDettaglio)
            lTotaleOrigine += lDettaglio.Importo
        Next

        ' When the origin is this entry, the destination lines are the same objects as the origin
        ' lines, so they are rescaled in place.
        If Not pOrigine Is Me Then
            For Each lDettaglio In Me.Dettagli.Validi(True)
                lDest.Add(lDettaglio)
            Next
        Else
            lDest.AddRange(lOrigine)
        End If

        ' If this entry has no lines, each origin line is cloned, re-pointed to this entry's Id
        ' and used as a destination. The indexes of lOrigine and lDest then match.
        If lDest.Count = 0 Then
            For Each lDettaglioOrigine As CRegistrazioneContabile_Dettaglio In lOrigine
                Dim lNuovo As CRegistrazioneContabile_Dettaglio = Me.Dettagli.AggiungiNuovo()
                lDettaglioOrigine.Clona(False, lNuovo, "", False)
                lNuovo.getCampo("Id_Registrazione_Contabile").AsInteger = Me.Id
                lDest.Add(lNuovo)
            Next
        End If
        ' When neither entry has lines, nothing changes, not even Importo.
        If lDest.Count = 0 Then Exit Sub

        For i As Integer = 0 To lDest.Count - 1
            Dim lQuota As Decimal
            ' The last line takes whatever remains, so the lines always add up to pImporto. For
            ' example, origin lines of 60 and 40 with pImporto 50 give 30.00 and then 50 - 30 =
            ' 20.00.
            If i = lDest.Count - 1 Then
                lQuota = pImporto - lAssegnato
            ElseIf lTotaleOrigine <> 0 AndAlso i < lOrigine.Count Then
                lQuota = Math.Round(lOrigine(i).Importo * pImporto / lTotaleOrigine, 2, MidpointRounding.AwayFromZero)
            Else
                ' When the origin total is 0, or a line has no origin line at the same index, the
                ' amount is split evenly. For example, 10 over three lines gives 3.33 and 3.33,
                ' and the last line gets 3.34.
                lQuota = Math.Round(pImporto / lDest.Count, 2, MidpointRounding.AwayFromZero)
            End If
            lDest(i).Importo = lQuota
            lAssegnato += lQuota
        Next
        ' The header amount is set to match the lines, so the sum check in VerificaElemento
        ' passes.
        Me.Importo = pImporto
    End Sub

#End Region

#Region "Numerazione"

    ''' <summary>The next free entry number in the entry's year for its type (max + 1).</summary>
    Public Function GetNuovoNumeroRegistrazione() As Integer
        Dim lSql As String
        Dim lMax As String
        ' Without a year no query is run, and the first number is returned.
        If Not AssignedAndSet(Me.LinkEsercizio) Then Return 1
        lSql = "Select Max(Numero) From RegistrazioniContabili Where Id_Esercizio = @p0"
        ' With a type, numbering runs per year and per type. Without a type, all entries of the
        ' year share one sequence.
        If AssignedAndSet(Me.LinkTipo) Then
            lSql &= " And Id_Tipo = @p1"
            lMax = Me.GestoreDb.LeggiDaSqlConParametri(lSql, Me.LinkEsercizio.Id, Me.LinkTipo.Id)
        Else
            lMax = Me.GestoreDb.LeggiDaSqlConParametri(lSql, Me.LinkEsercizio.Id)
        End If
        ' A year with no entries gives no numeric maximum, so numbering starts at 1. For example,
        ' a maximum of 41 gives 42.
        If lMax = "" OrElse Not IsNumeric(lMax) Then Return 1
        Return CInt(lMax) + 1
    End Function

    ''' <summary>Puts the next free number into the given field when it holds none.</summary>
    Public Sub DoSuggerisciNumeroRegistrazione(ByVal vSender As Object)
        ' vSender is expected to be a field. When nothing is passed, the entry's own Numero field
        ' is used.
        Dim lCampo As CField = vSender
        If Not Assigned(lCampo) Then lCampo = Me.getCampo("Numero")
        ' A number that is already set is never overwritten.
        If lCampo.AsInteger = 0 Then lCampo.AsInteger = Me.GetNuovoNumeroRegistrazione()
    End Sub

#End Region

#Region "Fatture e ritenute"

    ''' <summary>The first invoice of the entry, or Nothing; with pCarica the invoices are re-read first.</summary>
    Public Function GetFattura(ByVal pCarica As Boolean) As CFattura
        ' Ricarica re-reads the invoices from the database before the search.
        If pCarica Then Me.Fatture.Ricarica(Me, True)
        For Each lFattura As CFattura In Me.Fatture.Validi(True)
            ' The first valid invoice in the list's order is returned, and any further invoices
            ' are ignored.
            Return lFattura
        Next
        Return Nothing
    End Function

    Public Function GetFatturaCollegata() As CFattura
        Return GetFattura(False)
    End Function

    ''' <summary>The entry of the given withholding kind that points at this entry's invoice, if any.</summary>
    Public Function GetRegistrazioneConRitenutaAcconto(ByVal pTipo As eTipoRitenutaAcconto) As CRegistrazioneContabile
        Dim lFattura As CFattura = GetFatturaCollegata()
        Dim lColl As CPerCollection
        ' Without an invoice there is nothing to search for.
        If Not AssignedAndSet(lFattura) Then Return Nothing
        lColl = New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CRegistrazioneContabile))
        ' The search matches entries that point at the same invoice with the same withholding
        ' kind. If several match, the first one loaded is returned.
        lColl.ListaCondizioni.AggiungiFiltro("", "Id_Fattura_Ritenuta_Acconto", " = ", lFattura.Id)
        lColl.ListaCondizioni.AggiungiFiltro("", "Tipo_Ritenuta_Acconto", " = ", CInt(pTipo))
        lColl.Carica()
        If lColl.Count > 0 Then Return lColl(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds (or, given pEsistente, refreshes) the entry that carries the withholding of this
    ''' entry's invoice: same year, date pData, one line of pImporto on the sub-account of this
    ''' entry's first line. pRegistrazione is the entry the withholding refers to (this one when
    ''' Nothing).
    ''' </summary>
    Public Function InizializzaRegistrazioneConRitenutaAcconto(Optional ByVal pRegistrazione As CRegistrazioneContabile = Nothing, Optional ByVal pTipo As eTipoRitenutaAcconto = eTipoRitenutaAcconto.eTRA_Ritenuta, Optional ByVal pImporto As Double = 0, Optional ByVal pData As Date = Nothing, Optional ByVal pDescrizione As String = "", Optional ByVal pEsistente As CRegistrazioneContabile = Nothing) As CRegistrazioneContabile
        ' If falls back to Me when pRegistrazione is Nothing.
        Dim lRif As CRegistrazioneContabile = If(pRegistrazione, Me)
        Dim lReg As CRegistrazioneContabile = pEsistente
        Dim lDettaglio As CRegistrazioneContabile_Dettaglio
        Dim lPrimo As CRegistrazioneContabile_Dettaglio = Nothing

        ' When pEsistente is given, that same object is refreshed in place and no new entry is
        ' created.
        If Not Assigned(lReg) Then lReg = New CRegistrazioneContabile
        lReg.LinkEsercizio = lRif.LinkEsercizio
        lReg.LinkTipo = lRif.LinkTipo
        ' A Date parameter left as Nothing equals its default value, so the date of the reference
        ' entry is used.
        lReg.Data = If(pData = Nothing, lRif.Data, pData)
        ' When no description is given, one is built from the kind. For example, a plain
        ' withholding gets "Ritenuta d'acconto - " followed by the reference entry's description,
        ' and the interest kind uses the interest text instead.
        If pDescrizione = "" Then
            Select Case pTipo
                Case eTipoRitenutaAcconto.eTRA_Interesse
                    pDescrizione = "Interessi su ritenuta d'acconto"
                Case Else
                    pDescrizione = "Ritenuta d'acconto"
            End Select
            pDescrizione &= " - " & lRif.Descrizione
        End If
        lReg.Descrizione = pDescrizione
        lReg.LinkFatturaRitenutaAcconto = lRif.GetFatturaCollegata()
        lReg.TipoRitenutaAcconto = pTipo

        ' Only the first valid line of the reference entry is used, for its sub-account and quota.
        For Each lDettaglio In lRif.Dettagli.Validi(True)
            lPrimo = lDettaglio
            Exit For
        Next
        ' Every existing line is removed first, so a refreshed entry ends with exactly one line.
        lReg.Dettagli.CancellaTutti(False, True)
        lDettaglio = lReg.Dettagli.AggiungiNuovo()
        ' Without any line on the reference entry, the new line keeps no sub-account or quota.
        If Assigned(lPrimo) Then
            lDettaglio.LinkSottocapitolo = lPrimo.LinkSottocapitolo
            lDettaglio.LinkQuota = lPrimo.LinkQuota
        End If
        lDettaglio.Descrizione = lReg.Descrizione
        ' The Double amount is converted to Decimal and written to both the line and the header,
        ' so the sum check in VerificaElemento holds.
        lDettaglio.Importo = CDec(pImporto)
        lReg.Importo = CDec(pImporto)
        Return lReg
    End Function

    ''' <summary>
    ''' Checks that a withholding entry can be made from this entry (an invoice and at least one
    ''' line on a sub-account), writing the reason to pLog/pTesto when it cannot; with
    ''' pCrea it is created too.
    ''' </summary>
    Public Function ValidazioneCreaRegistrazioneRitenuta(ByVal pCrea As Boolean, ByVal pTipo As eTipoRitenutaAcconto, ByRef pLog As List(Of CMessaggio), ByRef pTesto As String, ByVal pMostraMessaggi As Boolean) As Boolean
        Dim lOk As Boolean = False
        ' A single valid line with a sub-account is enough. The loop does not stop early.
        For Each lDettaglio As CRegistrazioneContabile_Dettaglio In Me.Dettagli.Validi(True)
            If AssignedAndSet(lDettaglio.LinkSottocapitolo) Then lOk = True
        Next
        If Not lOk Then
            ' pTesto builds up across calls, separated by CRLF, and the log entry carries the
            ' whole text gathered so far.
            pTesto = Txt_ConcatenaStringa(pTesto, "Registrazione senza dettagli di spesa: impossibile creare la ritenuta d'acconto", vbCrLf)
            If Assigned(pLog) Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, Me.CreaDescrizioneBreve, pTesto, "", False))
            If pMostraMessaggi Then MSMsgBox(pTesto, Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        If pCrea Then
            Dim lFattura As CFattura = GetFatturaCollegata()
            ' The amount is the invoice's RitenutaAcconto and the date is this entry's date. Any
            ' existing withholding entry of the same kind is passed in to be refreshed. When no
            ' invoice is linked nothing is built, and the result is still True.
            If AssignedAndSet(lFattura) Then InizializzaRegistrazioneConRitenutaAcconto(Me, pTipo, lFattura.RitenutaAcconto, Me.Data, "", GetRegistrazioneConRitenutaAcconto(pTipo))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Suggests the reference month (1-12) and year of a withholding payment: the month of the
    ''' last payment of pRegistrazione (of pData when given), else of pRegistrazione's date.
    ''' </summary>
    Public Sub SuggerisciMeseAnnoRiferimentoRitAcc(ByVal pRegistrazione As CRegistrazioneContabile, ByVal pUsaPagamenti As Boolean, ByRef pMese As Integer, ByRef pAnno As Integer, ByVal pSender As Object, ByVal pData As Date)
        Dim lData As Date = pData
        ' A Date left as Nothing is its default value, so both comparisons test for a missing
        ' pData.
        If lData = Nothing OrElse lData = Date.MinValue Then
            If Assigned(pRegistrazione) Then
                If pUsaPagamenti Then
                    ' Starting from no date, any payment date is later, so the loop finds the
                    ' latest valid payment.
                    For Each lPag As CRegistrazioneContabile_Pagamento In pRegistrazione.Pagamenti.Validi(True)
                        If lPag.Data > lData Then lData = lPag.Data
                    Next
                End If
                ' When payments are not used, or none exists, the date of pRegistrazione is taken.
                If lData = Date.MinValue Then lData = pRegistrazione.Data
            Else
                ' Without pRegistrazione, this entry's own date is used and its payments are not
                ' scanned.
                lData = Me.Data
            End If
        End If
        ' When no date is found at all, pMese and pAnno keep the values they came in with.
        If lData = Date.MinValue Then Exit Sub
        pMese = lData.Month
        pAnno = lData.Year
    End Sub

#End Region

    ''' <summary>The units of the people the entry's lines are charged to, each once.</summary>
    Public Function GetUnitàImmobiliari() As CPerCollection
        Dim lColl As New CPerCollection(GetType(CUnitàImmobiliare))
        For Each lDettaglio As CRegistrazioneContabile_Dettaglio In Me.Dettagli.Validi(True)
            ' A unit is added only when its line has a quota with a unit and that unit's Id is not
            ' already in the list, so every unit appears once.
            If AssignedAndSet(lDettaglio.LinkQuota) AndAlso AssignedAndSet(lDettaglio.LinkQuota.LinkUI) AndAlso lColl.TrovaConId(lDettaglio.LinkQuota.LinkUI.Id) Is Nothing Then
                lColl.AggiungiNuovo(lDettaglio.LinkQuota.LinkUI, -1, Nothing, True, Nothing, True)
            End If
        Next
        Return lColl
    End Function

#Region "Descrizioni"

    ''' <summary>True when the entry's description (or one of its lines', with pAncheDettagli) equals pDescrizione, ignoring case.</summary>
    Public Function HaQuestaDescrizione(ByVal pDescrizione As String, ByVal pAncheDettagli As Boolean, Optional ByVal pContiene As Boolean = False) As Boolean
        ' The search text is trimmed and lowercased once, then compared against the entry and each
        ' line.
        Dim lCerca As String = pDescrizione.Trim.ToLower
        If Confronta(Me.Descrizione, lCerca, pContiene) Then Return True
        If pAncheDettagli Then
            For Each lDettaglio As CRegistrazioneContabile_Dettaglio In Me.Dettagli.Validi(True)
                If Confronta(lDettaglio.Descrizione, lCerca, pContiene) Then Return True
            Next
        End If
        Return False
    End Function

    Private Function Confronta(ByVal pTesto As String, ByVal pCerca As String, ByVal pContiene As Boolean) As Boolean
        ' In substring mode the text is only lowercased, not trimmed. For example, "Pulizia scale"
        ' contains "scale".
        If pContiene Then Return pTesto.ToLower.Contains(pCerca)
        ' In exact mode both sides are trimmed and lowercased, so " Luce " matches "luce".
        Return pTesto.Trim.ToLower = pCerca
    End Function

    ''' <summary>The entry's description followed, with pAncheDettagli, by its lines' descriptions.</summary>
    Public Function GetDescrizione(ByVal pAncheDettagli As Boolean, ByVal pSeparatore As String) As String
        Dim lTesto As String = Me.Descrizione
        If pAncheDettagli Then
            For Each lDettaglio As CRegistrazioneContabile_Dettaglio In Me.Dettagli.Validi(True)
                ' Lines with an empty description, or one equal to the header's, are skipped.
                If lDettaglio.Descrizione <> "" AndAlso lDettaglio.Descrizione <> Me.Descrizione Then lTesto = Txt_ConcatenaStringa(lTesto, lDettaglio.Descrizione, pSeparatore)
            Next
        End If
        Return lTesto
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' For example, number 12 with description "Pulizie" gives "Rif. 12 del " followed by the
        ' formatted date and " - Pulizie".
        Return "Rif. " & Me.Numero & " del " & FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano) & " - " & Me.Descrizione
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = Me.CreaDescrizioneBreve(vFromEditor) & " - " & FormattaValuta(Me.Importo, True)
        ' The year's short description goes in front when a year is linked.
        If AssignedAndSet(Me.LinkEsercizio) Then lTesto = Me.LinkEsercizio.SysDescrizioneBreve & " - " & lTesto
        Return lTesto
    End Function

#End Region

#Region "Verifiche"

    ''' <summary>
    ''' An entry needs a year, a type and a date, and its lines must add up to its amount when an
    ''' amount has been given.
    ''' </summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        If Not AssignedAndSet(Me.LinkEsercizio) Then
            MSMsgBox("Indicare l'esercizio della registrazione", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        If Not AssignedAndSet(Me.LinkTipo) Then
            MSMsgBox("Indicare il tipo di registrazione", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        If Me.Data = Date.MinValue Then
            MSMsgBox("Indicare la data della registrazione", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The sum check runs only when an amount is set and valid lines exist. It needs exact
        ' equality, so a header of 100.00 with lines summing to 99.99 fails.
        If Me.Importo <> 0 AndAlso Me.Dettagli.Validi(True).Count > 0 AndAlso Me.GetImporto() <> Me.Importo Then
            MSMsgBox("La somma dei dettagli (" & FormattaValuta(Me.GetImporto(), True) & ") non corrisponde all'importo della registrazione (" & FormattaValuta(Me.Importo, True) & ")", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' A number is assigned on save only while it is 0 and a year is set. Without a year it
        ' stays 0, and VerificaElemento then rejects the entry.
        If Me.Numero = 0 AndAlso AssignedAndSet(Me.LinkEsercizio) Then Me.Numero = Me.GetNuovoNumeroRegistrazione()
        ' An entry built from its lines (an imported invoice) stores their total as its amount; one whose amount was
        ' typed keeps it. Both store what was paid.
        If Me.Importo = 0 Then Me.Importo = Me.GetImporto()
        ' The paid total is stored on every save and includes unconfirmed payments.
        Me.ImportoPagato = Me.GetPagato(Date.MinValue, Date.MinValue, True)
        ' Validation comes after these assignments, so the sum check sees the amount that was just
        ' computed.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

#End Region

End Class
