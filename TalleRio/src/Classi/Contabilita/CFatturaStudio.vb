''' <summary>
''' An invoice the administrator's studio issues (to a condominium or another customer): lines
''' with VAT, social security surcharge, withholding tax and stamp duty, due dates, the account to
''' pay into, and the state of its electronic sending (SDI).
''' </summary>
Public Class CFatturaStudio
    Inherits CPerElement

    Private fCollDettagli As CPerDetails
    Private fCollScadenze As CPerDetails

    ''' <summary>
    ''' Sets the table, the display names and the sequence name, which is "SeqFattureStudio" because
    ''' it is built from NomeTabella; then registers the fields. Every property below reads its
    ''' field through getCampo by the exact name given here, so renaming a column means changing
    ''' that string in both places.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Fatture di studio"
        NomeTabella = "FattureStudio"
        NomeSingolo = "Fattura di studio"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            ' The first two linkers name the administrator and the customer. VerificaElemento
            ' rejects an invoice that lacks either, and GetNuovoNumero returns 1 without querying
            ' when the administrator is missing.
            .CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "Amministratore", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Cliente", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Fattura", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo documento", 0, True, False, 0, "TipiFattura", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Pagamento", PerFieldType.ftInteger, GetType(CCatalogo), "Modalità di pagamento", 0, True, False, 0, "TipiPagamento", Nothing)
            .CreaEAggiungiCampoLinker("Id_Conto_Amministratore", PerFieldType.ftInteger, GetType(CPonteAnagraficaConto), "Conto di accredito", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Stato_SDI", PerFieldType.ftInteger, GetType(CCatalogo), "Stato SDI", 0, True, False, 0, "SDI_StatoXML", Nothing)
            ' Numero defaults to 0, and CheckDati treats 0 as "not numbered yet", replacing it
            ' with GetNuovoNumero; any other value is kept as it is.
            .CreaEAggiungiCampo("Numero", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Sigla", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
            ' Data defaults to today's date at construction. GetNuovoNumero takes the year of this
            ' value to choose which invoices count toward the next number.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today.Date, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            ' ImportoNonImponibile, ImportoBollo and the two percentages are inputs that
            ' CalcolaTotali only reads. Imponibile, IVA, both withholdings, Totale and Netto are
            ' the fields it overwrites.
            .CreaEAggiungiCampo("Importo_Non_Imponibile", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Imponibile", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("IVA", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Percentuale_Ritenuta_Acconto", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta_Acconto", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Percentuale_Ritenuta_Previdenziale", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta_Previdenziale", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_Bollo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Totale", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Netto", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("SDI_CF", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("SDI_Id_Web", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
            ' The three SDI fields from here on have no properties of their own and are written by
            ' AggiornaStatoSDI through getCampo; SDI_Data_Stato starts as "null" rather than a
            ' date.
            .CreaEAggiungiCampo("SDI_Data_Stato", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("SDI_Messaggio", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("SDI_Nome_File", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
        End With

        ' The computed field gets its value from CalcolaNumeroFattura, which writes its text into
        ' the ByRef Sender it is given.
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NumeroFattura").EventManager.OnCalcolaCampo = AddressOf CalcolaNumeroFattura
    End Sub

    ''' <summary>
    ''' Registers two detail sets, "Dettagli" and "Scadenze", each joined on its own Id_Fattura
    ''' equal to this invoice's Id; only the due dates get an explicit order, by Data.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Fattura", Me.getCampo("Id")))
        lDS.AggiungiDettagli(0, 0, GetType(CFatturaStudio_Dettaglio), lJoins, "Dettagli")
        ' A fresh join list for the second set, so the due dates do not share the list object
        ' already handed over for the lines.
        lJoins = New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Fattura", Me.getCampo("Id")))
        Dim lDett As CPerDetails = lDS.AggiungiDettagli(0, 0, GetType(CFatturaStudio_Scadenza), lJoins, "Scadenze")
        lDett.ListaOrdinamenti.Add("Data")
    End Sub

    Public ReadOnly Property Dettagli As CPerDetails
        Get
            ' Loads the "Dettagli" set into the backing field on access and returns it;
            ' CalcolaTotali, GetAliquoteIVA and CheckDati all reach the lines only through this
            ' property.
            ElencoDettagli.Carica(Me.fCollDettagli, GetType(CFatturaStudio_Dettaglio), True)
            Return Me.fCollDettagli
        End Get
    End Property

    Public ReadOnly Property Scadenze As CPerDetails
        Get
            ' Same lazy load for the due dates, which come back ordered by Data as set in
            ' DoLoadDetails.
            ElencoDettagli.Carica(Me.fCollScadenze, GetType(CFatturaStudio_Scadenza), True)
            Return Me.fCollScadenze
        End Get
    End Property

    Public Property LinkAmministratore As CAmministratore
        Get
            Return DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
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

    Public Property LinkTipoFattura As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Fattura"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Fattura"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoPagamento As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Pagamento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Pagamento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkContoAmministratore As CPonteAnagraficaConto
        Get
            Return DirectCast(Me.getCampo("Id_Conto_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteAnagraficaConto)
            DirectCast(Me.getCampo("Id_Conto_Amministratore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkStatoSDI As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Stato_SDI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Stato_SDI"), CPerLinkField).LinkedElement = value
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

    Public Property Sigla As String
        Get
            Return Me.getCampo("Sigla").AsString
        End Get
        Set(value As String)
            Me.getCampo("Sigla").AsString = value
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

    Public Property Annotazioni As String
        Get
            Return Me.getCampo("Annotazioni").AsString
        End Get
        Set(value As String)
            Me.getCampo("Annotazioni").AsString = value
        End Set
    End Property

    Public Property ImportoNonImponibile As Decimal
        Get
            Return Me.getCampo("Importo_Non_Imponibile").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Non_Imponibile").AsCurrency = value
        End Set
    End Property

    Public Property Imponibile As Decimal
        Get
            Return Me.getCampo("Imponibile").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Imponibile").AsCurrency = value
        End Set
    End Property

    Public Property IVA As Decimal
        Get
            Return Me.getCampo("IVA").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("IVA").AsCurrency = value
        End Set
    End Property

    Public Property PercentualeRitenutaAcconto As Double
        Get
            Return Me.getCampo("Percentuale_Ritenuta_Acconto").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Percentuale_Ritenuta_Acconto").AsDouble = value
        End Set
    End Property

    Public Property RitenutaAcconto As Decimal
        Get
            Return Me.getCampo("Ritenuta_Acconto").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Ritenuta_Acconto").AsCurrency = value
        End Set
    End Property

    Public Property PercentualeRitenutaPrevidenziale As Double
        Get
            Return Me.getCampo("Percentuale_Ritenuta_Previdenziale").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Percentuale_Ritenuta_Previdenziale").AsDouble = value
        End Set
    End Property

    Public Property RitenutaPrevidenziale As Decimal
        Get
            Return Me.getCampo("Ritenuta_Previdenziale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Ritenuta_Previdenziale").AsCurrency = value
        End Set
    End Property

    Public Property ImportoBollo As Decimal
        Get
            Return Me.getCampo("Importo_Bollo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Bollo").AsCurrency = value
        End Set
    End Property

    Public Property Totale As Decimal
        Get
            Return Me.getCampo("Totale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Totale").AsCurrency = value
        End Set
    End Property

    Public Property Netto As Decimal
        Get
            Return Me.getCampo("Netto").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Netto").AsCurrency = value
        End Set
    End Property

    Public Property SDI_CF As String
        Get
            Return Me.getCampo("SDI_CF").AsString
        End Get
        Set(value As String)
            Me.getCampo("SDI_CF").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a Double in the record, although AggiornaStatoSDI receives the identifier as an
    ''' Integer.
    ''' </summary>
    Public Property SDI_IdWeb As Double
        Get
            Return Me.getCampo("SDI_Id_Web").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("SDI_Id_Web").AsDouble = value
        End Set
    End Property

    ''' <summary>The number with its series letters: "12/A".</summary>
    Public ReadOnly Property NumeroConSigla As String
        Get
            ' With Numero 12, an empty Sigla gives "12" and Sigla "A" gives "12/A".
            If Me.Sigla = "" Then Return CStr(Me.Numero)
            Return Me.Numero & "/" & Me.Sigla
        End Get
    End Property

    ''' <summary>
    ''' Builds the invoice heading into Sender. It uses the description of the linked document type,
    ''' or "Fattura" when none is set, then " n. ", the number with its series and " del " with Data
    ''' in Italian format: for example "Fattura n. 12/A del " followed by the date.
    ''' </summary>
    Public Sub CalcolaNumeroFattura(ByRef Sender As Object)
        Dim lTipo As String = "Fattura"
        If AssignedAndSet(Me.LinkTipoFattura) Then lTipo = Me.LinkTipoFattura.Descrizione
        Sender = lTipo & " n. " & Me.NumeroConSigla & " del " & FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano)
    End Sub

    ''' <summary>
    ''' The amounts from the lines: taxable sum, surcharge on it, VAT of each line (and on the
    ''' surcharge at the first taxable line's rate), withholding on the taxable sum, stamp duty;
    ''' Totale = taxable + surcharge + VAT + lines out of the scope of VAT + non-taxable + stamp,
    ''' Netto = Totale - withholding.
    ''' </summary>
    Public Sub CalcolaTotali()
        ' Example with lines of 100 at 22%, 50 at 10% and 30 out of scope, a 4% surcharge, 20%
        ' withholding and 2 of stamp duty: taxable 150, line VAT 22 + 5 = 27, surcharge 6.00 and
        ' its VAT at 22% 1.32, so IVA is 28.32. The withholding is 30, Totale is 150 + 6 + 28.32 +
        ' 30 + 0 + 2 = 216.32 and Netto is 186.32.
        Dim lImponibile As Decimal = 0
        Dim lIVA As Decimal = 0
        Dim lFuoriCampo As Decimal = 0
        ' -1 marks "no taxable line seen yet". The first taxable line fixes the rate, even if it
        ' is 0, and later lines never change it; with no taxable lines it stays -1 and the
        ' surcharge bears no VAT.
        Dim lPrimaAliquota As Double = -1
        For Each lDett As CFatturaStudio_Dettaglio In Me.Dettagli.Validi(True)
            ' Out-of-scope lines reach only Totale. They add nothing to the taxable base, so they
            ' affect neither the surcharge, nor the withholding, nor the VAT.
            If lDett.FuoriCampoIVA Then
                lFuoriCampo += lDett.Importo
                Continue For
            End If
            lImponibile += lDett.Importo
            ' VAT is rounded line by line and then summed, so IVA can differ by a cent or two from
            ' rounding the VAT of the whole taxable sum.
            lIVA += lDett.GetIVA()
            If lPrimaAliquota < 0 Then lPrimaAliquota = lDett.PercentualeIVA
        Next
        ' The surcharge is a percentage of the taxable sum only, rounded to cents with halves
        ' going away from zero.
        Dim lPrev As Decimal = Math.Round(lImponibile * CDec(Me.PercentualeRitenutaPrevidenziale) / 100, 2, MidpointRounding.AwayFromZero)
        If lPrimaAliquota > 0 Then lIVA += Math.Round(lPrev * CDec(lPrimaAliquota) / 100, 2, MidpointRounding.AwayFromZero)
        ' The amounts are written before Totale and Netto are computed, because Netto reads back
        ' the stored Totale and RitenutaAcconto; moving these assignments below would leave Netto
        ' with old values.
        Me.Imponibile = lImponibile
        Me.RitenutaPrevidenziale = lPrev
        Me.IVA = lIVA
        ' The withholding is computed on the taxable lines alone, not on the surcharge or its VAT.
        Me.RitenutaAcconto = Math.Round(lImponibile * CDec(Me.PercentualeRitenutaAcconto) / 100, 2, MidpointRounding.AwayFromZero)
        Me.Totale = lImponibile + lPrev + lIVA + lFuoriCampo + Me.ImportoNonImponibile + Me.ImportoBollo
        Me.Netto = Me.Totale - Me.RitenutaAcconto
    End Sub

    ''' <summary>The VAT summary: one entry per rate and nature, with its taxable amount and tax (lines out of the scope of VAT at rate 0).</summary>
    Public Function GetAliquoteIVA() As List(Of CEFATT_AliquotaIVA)
        ' Groups the valid lines by the pair of rate and Natura, compared exactly. Out-of-scope
        ' lines are forced to rate 0 and add 0 tax, so they share an entry with 0% lines of the
        ' same Natura. Only the lines are summed: the surcharge and its VAT from CalcolaTotali do
        ' not appear, and no valid lines gives an empty list.
        Dim lLista As New List(Of CEFATT_AliquotaIVA)
        For Each lDett As CFatturaStudio_Dettaglio In Me.Dettagli.Validi(True)
            Dim lPercentuale As Double = If(lDett.FuoriCampoIVA, 0, lDett.PercentualeIVA)
            Dim lAliquota As CEFATT_AliquotaIVA = lLista.Find(Function(x) x.Aliquota = lPercentuale AndAlso x.Natura_Codice = lDett.Natura)
            If lAliquota Is Nothing Then
                lAliquota = New CEFATT_AliquotaIVA With {.Aliquota = lPercentuale, .Natura_Codice = lDett.Natura}
                lLista.Add(lAliquota)
            End If
            lAliquota.ImponibileImporto += lDett.Importo
            lAliquota.Imposta += lDett.GetIVA()
        Next
        Return lLista
    End Function

    ''' <summary>The next number for the administrator's invoices of the year of Data (max + 1).</summary>
    Public Function GetNuovoNumero() As Integer
        Dim lValore As String
        ' Without an administrator there is nothing to count, so numbering starts at 1.
        If Not AssignedAndSet(Me.LinkAmministratore) Then Return 1
        ' Takes the highest Numero among the same administrator's invoices dated 1 January to 31
        ' December of this invoice's year. Sigla is not in the filter, so all series share one
        ' sequence.
        lValore = Me.GestoreDb.LeggiDaSqlConParametri("Select Max(Numero) From FattureStudio Where Id_Amministratore = @p0 And Data >= @p1 And Data <= @p2",
                                                      Me.LinkAmministratore.Id, New Date(Me.Data.Year, 1, 1), New Date(Me.Data.Year, 12, 31))
        ' With no matching invoice the maximum comes back empty or not numeric and numbering
        ' starts at 1; a maximum of 41 gives 42.
        If lValore = "" OrElse Not IsNumeric(lValore) Then Return 1
        Return CInt(lValore) + 1
    End Function

    ''' <summary>
    ''' Records the state the exchange system (SDI) gave the invoice: date, state, message, the
    ''' system's id, the sender's tax code and the file name; with pSalva it is stored at once
    ''' (a failure goes to pLog).
    ''' </summary>
    Public Sub AggiornaStatoSDI(ByVal pData As Date, ByVal pStato As CCatalogo, ByVal pMessaggio As String, ByVal pIdWeb As Integer, ByVal pCF As String, ByVal pNomeFile As String,
                                ByVal pSalva As Boolean, ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String)
        ' The date and the message are overwritten on every call, even with an empty message. The
        ' state, the web id, the tax code and the file name change only when given (an assigned
        ' state, a nonzero id, a non-empty text), so a partial update keeps the earlier values.
        Me.getCampo("SDI_Data_Stato").AsDateTime = pData
        If Assigned(pStato) Then Me.LinkStatoSDI = pStato
        Me.getCampo("SDI_Messaggio").AsString = pMessaggio
        If pIdWeb <> 0 Then Me.SDI_IdWeb = pIdWeb
        If pCF <> "" Then Me.SDI_CF = pCF
        If pNomeFile <> "" Then Me.getCampo("SDI_Nome_File").AsString = pNomeFile
        ' Writes only when asked and when the element is not in the psNoModificato state. A failed
        ' Persisti is not raised; it is added to pLog, which is created here when Nothing, and the
        ' caller sees it through ByRef, under the group pGruppoLog.
        If pSalva AndAlso Me.State <> PerState.psNoModificato Then
            If Me.Persisti(False, True, True) <> SqlRisultato.srOk Then
                If pLog Is Nothing Then pLog = New List(Of CMessaggio)
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, Me.CreaDescrizioneBreve() & ": errore nell'aggiornamento dello stato SDI", pGruppoLog))
            End If
        End If
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' An Object variable because CalcolaNumeroFattura returns its text through a ByRef Object.
        ' The result looks like the heading, then " - " and the customer's company name when a
        ' customer is linked.
        Dim lTesto As Object = ""
        CalcolaNumeroFattura(lTesto)
        If AssignedAndSet(Me.LinkAnagrafica) Then Return CStr(lTesto) & " - " & Me.LinkAnagrafica.RagioneSociale
        Return CStr(lTesto)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The short description followed by " - totale " and Totale in currency format.
        Return Me.CreaDescrizioneBreve(vFromEditor) & " - totale " & FormattaValuta(Me.Totale, True)
    End Function

    ''' <summary>An invoice needs the administrator, the customer and a date; totals follow the lines; the number is given when missing.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' Each failed check shows a message box and returns False before the base checks run.
        If Not AssignedAndSet(Me.LinkAmministratore) OrElse Not AssignedAndSet(Me.LinkAnagrafica) Then
            MSMsgBox("Indicare amministratore e cliente della fattura", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' Date.MinValue stands for a date that was never set.
        If Me.Data = Date.MinValue Then
            MSMsgBox("Indicare la data della fattura", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' The element is checked first so that GetNuovoNumero has an administrator and a date. The
        ' number is then filled only when it is 0, so changing Data's year later does not renumber
        ' the invoice.
        If Not VerificaElemento(vSender) Then Return False
        If Me.Numero = 0 Then Me.Numero = Me.GetNuovoNumero()
        ' Totals are recalculated only when there is at least one valid line; an invoice without
        ' lines keeps the amounts it already stores.
        If Me.Dettagli.Validi(True).Count > 0 Then CalcolaTotali()
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
