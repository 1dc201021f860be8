''' <summary>
''' A supplier's invoice (or other document) attached to an expense entry: amounts, VAT, social
''' security surcharge and withholding tax. Netto is what is paid to the supplier, Totale the
''' invoice total; the withholding is paid to the tax office by its own entry.
''' </summary>
Public Class CFattura
    Inherits CPerElement

    ''' <summary>
    ''' Every amount field defaults to 0 and both flags to "N". Netto and Totale are stored values:
    ''' they are written by CalcolaDaImponibile and the two scorporo functions, and are never
    ''' recomputed when read.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Fatture dei fornitori"
        NomeTabella = "Fatture"
        NomeSingolo = "Fattura"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo fattura", 0, True, False, 0, "TipiFattura", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Causale", PerFieldType.ftInteger, GetType(CCatalogo), "Causale", 0, True, False, 0, "TipiCausale", Nothing)
            .CreaEAggiungiCampoLinker("Id_Conto_Pagamento", PerFieldType.ftInteger, GetType(CPonteAnagraficaConto), "Conto di pagamento", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Regime_Fiscale", PerFieldType.ftInteger, GetType(CCatalogo), "Regime fiscale", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Fattura_Studio", PerFieldType.ftInteger, GetType(CFatturaStudio), "Fattura di studio", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Numero_Fattura", PerFieldType.ftString, 50, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Numero_Protocollo", PerFieldType.ftString, 50, False, True, "", Nothing, "", Nothing, "")
            ' A new invoice is dated today by default.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Today.Date, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_Imponibile", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_non_Imponibile", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            ' The percentages are kept in percent units, for example 22 for 22%. Every calculation
            ' below divides them by 100.
            .CreaEAggiungiCampo("Iva_Perc", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Iva_Calc", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta_Acc_Perc", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta_Acc_Calc", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta_Prev_Perc", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta_Prev_Calc", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            ' This part of the taxable amount is taken out of the withholding base in
            ' CalcolaDaImponibile. It is the S of ScorporaFatturaDaNetto. It is always read from
            ' the stored field, never from its editor.
            .CreaEAggiungiCampo("Non_Soggetto_RA_Ma_Soggetto_IVA", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Netto", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Totale", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Regime_Minimi", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ignora_Versamento_RA", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Id_Web", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Gestore", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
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
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoCausale As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Causale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Causale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkContoCorrente As CPonteAnagraficaConto
        Get
            Return DirectCast(Me.getCampo("Id_Conto_Pagamento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteAnagraficaConto)
            DirectCast(Me.getCampo("Id_Conto_Pagamento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRegimeFiscale As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Regime_Fiscale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Regime_Fiscale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFatturaStudio As CFatturaStudio
        Get
            Return DirectCast(Me.getCampo("Id_Fattura_Studio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFatturaStudio)
            DirectCast(Me.getCampo("Id_Fattura_Studio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Numero As String
        Get
            Return Me.getCampo("Numero_Fattura").AsString
        End Get
        Set(value As String)
            Me.getCampo("Numero_Fattura").AsString = value
        End Set
    End Property

    Public Property NumeroProtocollo As String
        Get
            Return Me.getCampo("Numero_Protocollo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Numero_Protocollo").AsString = value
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

    Public Property Imponibile As Decimal
        Get
            Return Me.getCampo("Importo_Imponibile").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Imponibile").AsCurrency = value
        End Set
    End Property

    Public Property ImportoNonImponibile As Decimal
        Get
            Return Me.getCampo("Importo_non_Imponibile").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_non_Imponibile").AsCurrency = value
        End Set
    End Property

    Public Property PercentualeIVA As Double
        Get
            Return Me.getCampo("Iva_Perc").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Iva_Perc").AsDouble = value
        End Set
    End Property

    Public Property IVA As Decimal
        Get
            Return Me.getCampo("Iva_Calc").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Iva_Calc").AsCurrency = value
        End Set
    End Property

    Public Property PercentualeRitenutaAcconto As Double
        Get
            Return Me.getCampo("Ritenuta_Acc_Perc").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Ritenuta_Acc_Perc").AsDouble = value
        End Set
    End Property

    Public Property RitenutaAcconto As Decimal
        Get
            Return Me.getCampo("Ritenuta_Acc_Calc").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Ritenuta_Acc_Calc").AsCurrency = value
        End Set
    End Property

    Public Property PercentualeRitenutaPrevidenziale As Double
        Get
            Return Me.getCampo("Ritenuta_Prev_Perc").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Ritenuta_Prev_Perc").AsDouble = value
        End Set
    End Property

    Public Property RitenutaPrevidenziale As Decimal
        Get
            Return Me.getCampo("Ritenuta_Prev_Calc").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Ritenuta_Prev_Calc").AsCurrency = value
        End Set
    End Property

    Public Property NonSoggettoRA_MaSoggettoIVA As Decimal
        Get
            Return Me.getCampo("Non_Soggetto_RA_Ma_Soggetto_IVA").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Non_Soggetto_RA_Ma_Soggetto_IVA").AsCurrency = value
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

    Public Property Totale As Decimal
        Get
            Return Me.getCampo("Totale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Totale").AsCurrency = value
        End Set
    End Property

    Public Property RegimeMinimi As Boolean
        Get
            Return Me.getCampo("Regime_Minimi").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Regime_Minimi").AsBoolean = value
        End Set
    End Property

    Public Property IgnoraVersamentoRA As Boolean
        Get
            Return Me.getCampo("Ignora_Versamento_RA").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Ignora_Versamento_RA").AsBoolean = value
        End Set
    End Property

    Public Property IdWeb As String
        Get
            Return Me.getCampo("Id_Web").AsString
        End Get
        Set(value As String)
            Me.getCampo("Id_Web").AsString = value
        End Set
    End Property

    Public Property Gestore As eFattureTelematiche_Partner
        Get
            ' The integer is returned as the eFattureTelematiche_Partner value through implicit
            ' conversion.
            Return Me.getCampo("Gestore").AsInteger
        End Get
        Set(value As eFattureTelematiche_Partner)
            Me.getCampo("Gestore").AsInteger = value
        End Set
    End Property

    ''' <summary>"Tipo n. X del dd/mm/yyyy".</summary>
    Public ReadOnly Property GetRiferimento As String
        Get
            ' Without an invoice type, the reference starts with "Fattura". A type's Descrizione
            ' replaces it, for example "Fattura n. 12 del " followed by the date in Italian
            ' format.
            Dim lTipo As String = "Fattura"
            If AssignedAndSet(Me.LinkTipoFattura) Then lTipo = Me.LinkTipoFattura.Descrizione
            Return lTipo & " n. " & Me.Numero & " del " & FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano)
        End Get
    End Property

    ''' <summary>An occasional service (withholding causal "M"), not a professional invoice.</summary>
    Public ReadOnly Property IsPrestazioneOccasionale As Boolean
        Get
            ' The causal value is upper-cased before the comparison, so "m" counts as well.
            Return AssignedAndSet(Me.LinkTipoCausale) AndAlso Me.LinkTipoCausale.Valore.ToUpper = "M"
        End Get
    End Property

#Region "Scorporo"

    ''' <summary>A field's value, as typed in its editor when pDaControlli.</summary>
    Private Function Valore(ByVal pCampo As String, ByVal pDaControlli As Boolean) As Double
        Dim lValore As Object
        ' When pDaControlli is set, the value comes from the field's editor, so figures typed but
        ' not yet saved are used. Otherwise the stored value is read.
        If pDaControlli Then lValore = Me.getCampo(pCampo).GetControlValueValido(True, True) Else lValore = Me.getCampo(pCampo).AsDouble
        ' A missing or non-numeric value counts as 0, so an empty editor acts like a zero rate or
        ' amount.
        If lValore Is Nothing OrElse Not IsNumeric(lValore) Then Return 0
        Return CDbl(lValore)
    End Function

    Private Sub Imposta(ByVal pCampo As String, ByVal pValore As Decimal, ByVal pAggiornaControlli As Boolean)
        ' The stored value is always written. The editor is updated only when asked to and when
        ' the field has one.
        Me.getCampo(pCampo).AsCurrency = pValore
        If pAggiornaControlli AndAlso Assigned(Me.getCampo(pCampo).Editor) Then MainController.DefaultToControl(Me.getCampo(pCampo).Editor, pValore, True)
    End Sub

    ''' <summary>
    ''' Fills every amount from the taxable amount I: surcharge C = I * p, VAT = (I + C) * iva,
    ''' withholding = (I - the part not subject to it) * ra, Totale = I + C + VAT + non-taxable,
    ''' Netto = Totale - withholding. Under the flat-rate regime there is no VAT and no withholding.
    ''' </summary>
    Private Sub CalcolaDaImponibile(ByVal pImponibile As Decimal, ByVal pNonImponibile As Decimal, ByVal pAggiornaControlli As Boolean)
        ' Under the flat-rate regime, VAT and withholding stay 0 whatever their rates, but the
        ' social security surcharge is still applied.
        Dim lMinimi As Boolean = Me.RegimeMinimi
        ' Each amount is rounded to cents, halves away from zero. With I = 1000 and p = 4, the
        ' surcharge is 40.00.
        Dim lPrev As Decimal = Math.Round(pImponibile * CDec(Valore("Ritenuta_Prev_Perc", pAggiornaControlli)) / 100, 2, MidpointRounding.AwayFromZero)
        Dim lIva As Decimal = 0
        Dim lRA As Decimal = 0
        If Not lMinimi Then
            ' VAT is charged on the taxable amount plus the surcharge. At 22% on 1040 it is
            ' 228.80.
            lIva = Math.Round((pImponibile + lPrev) * CDec(Valore("Iva_Perc", pAggiornaControlli)) / 100, 2, MidpointRounding.AwayFromZero)
            ' The withholding base leaves out the part not subject to it. At 20% on 1000 - 0 it is
            ' 200.00.
            lRA = Math.Round((pImponibile - Me.NonSoggettoRA_MaSoggettoIVA) * CDec(Valore("Ritenuta_Acc_Perc", pAggiornaControlli)) / 100, 2, MidpointRounding.AwayFromZero)
        End If
        ' Continuing the example: Totale = 1000 + 40 + 228.80 + 0 = 1268.80, and Netto = 1268.80 -
        ' 200 = 1068.80.
        Dim lTotale As Decimal = pImponibile + lPrev + lIva + pNonImponibile
        ' Every amount is overwritten, including the field the user typed. The scorporo functions
        ' rely on this and then correct the rounding residue.
        Imposta("Importo_Imponibile", pImponibile, pAggiornaControlli)
        Imposta("Importo_non_Imponibile", pNonImponibile, pAggiornaControlli)
        Imposta("Ritenuta_Prev_Calc", lPrev, pAggiornaControlli)
        Imposta("Iva_Calc", lIva, pAggiornaControlli)
        Imposta("Ritenuta_Acc_Calc", lRA, pAggiornaControlli)
        Imposta("Totale", lTotale, pAggiornaControlli)
        Imposta("Netto", lTotale - lRA, pAggiornaControlli)
    End Sub

    ''' <summary>
    ''' Works the taxable amount back from the total: I = (Totale - non-taxable) / ((1 + p)(1 + iva)),
    ''' then fills every amount. pErrore says why it could not.
    ''' </summary>
    Public Function ScorporaFatturaDaTotale(ByVal pAggiornaControlli As Boolean, ByVal pImportoNonImponibile As Double, ByRef pErrore As String) As Boolean
        ' The typed total is read before anything is written, because CalcolaDaImponibile
        ' overwrites Totale.
        Dim lTotale As Double = Valore("Totale", pAggiornaControlli)
        Dim lP As Double = Valore("Ritenuta_Prev_Perc", pAggiornaControlli) / 100
        ' Under the flat-rate regime the VAT rate is ignored in the divisor. The withholding needs
        ' no handling here, since it does not enter the total.
        Dim lI As Double = If(Me.RegimeMinimi, 0, Valore("Iva_Perc", pAggiornaControlli) / 100)
        ' A zero total cannot be split and is rejected. pErrore carries the message, and the
        ' fields are left untouched.
        If lTotale = 0 Then
            pErrore = "Indicare il totale della fattura"
            Return False
        End If
        ' Only magnitudes are compared, so the sign of the total does not matter for this check.
        If Math.Abs(pImportoNonImponibile) > Math.Abs(lTotale) Then
            pErrore = "L'importo non imponibile supera il totale della fattura"
            Return False
        End If
        ' I = (Totale - non-taxable) / ((1 + p)(1 + iva)). For example, 1268.80 / (1.04 × 1.22) =
        ' 1268.80 / 1.2688 = 1000.00, rounded to cents.
        Dim lImponibile As Decimal = CDec(Math.Round((lTotale - pImportoNonImponibile) / ((1 + lP) * (1 + lI)), 2, MidpointRounding.AwayFromZero))
        CalcolaDaImponibile(lImponibile, CDec(pImportoNonImponibile), pAggiornaControlli)
        ' The rounding of the taxable amount must not change the total typed.
        Dim lDiff As Decimal = CDec(lTotale) - Me.Totale
        If lDiff <> 0 Then
            Imposta("Iva_Calc", Me.IVA + lDiff, pAggiornaControlli)
            Imposta("Totale", CDec(lTotale), pAggiornaControlli)
            Imposta("Netto", CDec(lTotale) - Me.RitenutaAcconto, pAggiornaControlli)
        End If
        ' On success the error text is cleared, so callers can rely on pErrore being empty
        ' whenever the result is True.
        pErrore = ""
        Return True
    End Function

    ''' <summary>
    ''' Works the taxable amount back from the net paid to the supplier:
    ''' I = (Netto - non-taxable - S * ra) / ((1 + p)(1 + iva) - ra), S being the part not subject
    ''' to withholding; then fills every amount.
    ''' </summary>
    Public Function ScorporaFatturaDaNetto(ByVal pAggiornaControlli As Boolean, ByVal pImportoNonImponibile As Double, ByRef pErrore As String) As Boolean
        ' The typed net is read first, because CalcolaDaImponibile overwrites Netto.
        Dim lNetto As Double = Valore("Netto", pAggiornaControlli)
        Dim lP As Double = Valore("Ritenuta_Prev_Perc", pAggiornaControlli) / 100
        Dim lI As Double = If(Me.RegimeMinimi, 0, Valore("Iva_Perc", pAggiornaControlli) / 100)
        ' The withholding rate is zeroed under the flat-rate regime, matching CalcolaDaImponibile,
        ' which charges none there.
        Dim lR As Double = If(Me.RegimeMinimi, 0, Valore("Ritenuta_Acc_Perc", pAggiornaControlli) / 100)
        Dim lS As Double = CDbl(Me.NonSoggettoRA_MaSoggettoIVA)
        Dim lDivisore As Double = (1 + lP) * (1 + lI) - lR
        If lNetto = 0 Then
            pErrore = "Indicare il netto della fattura"
            Return False
        End If
        ' A divisor of zero or below would give an infinite taxable amount or one of the wrong
        ' sign, so such rates are rejected.
        If lDivisore <= 0 Then
            pErrore = "Percentuali non valide: impossibile scorporare la fattura dal netto"
            Return False
        End If
        ' Continuing the example with N = 0 and S = 0: 1068.80 / 1.0688 = 1000.
        Dim lImponibile As Double = (lNetto - pImportoNonImponibile + lS * lR) / lDivisore
        ' A taxable amount whose sign is opposite to the net means the non-taxable amount
        ' outweighs the net.
        If lImponibile * lNetto < 0 Then
            pErrore = "L'importo non imponibile supera il netto della fattura"
            Return False
        End If
        CalcolaDaImponibile(CDec(Math.Round(lImponibile, 2, MidpointRounding.AwayFromZero)), CDec(pImportoNonImponibile), pAggiornaControlli)
        ' The cent residue is added to both VAT and Totale. This keeps Totale - withholding equal
        ' to the typed net, which is then restored exactly.
        Dim lDiff As Decimal = CDec(lNetto) - Me.Netto
        If lDiff <> 0 Then
            Imposta("Iva_Calc", Me.IVA + lDiff, pAggiornaControlli)
            Imposta("Totale", Me.Totale + lDiff, pAggiornaControlli)
            Imposta("Netto", CDec(lNetto), pAggiornaControlli)
        End If
        ' On success the error text is cleared, so an empty pErrore goes with a True result.
        pErrore = ""
        Return True
    End Function

#End Region

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = Me.GetRiferimento
        ' The supplier's name comes before the reference only when a supplier is set.
        If AssignedAndSet(Me.LinkAnagrafica) Then lTesto = Me.LinkAnagrafica.RagioneSociale & " - " & lTesto
        Return lTesto
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long description is the short one followed by the invoice total formatted as
        ' currency.
        Return Me.CreaDescrizioneBreve(vFromEditor) & " - totale " & FormattaValuta(Me.Totale, True)
    End Function

    ''' <summary>An invoice needs its supplier, number and date.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' The supplier, number and date are checked in that order. The first missing item shows
        ' its message and stops the verification before the base check.
        If Not AssignedAndSet(Me.LinkAnagrafica) Then
            MSMsgBox("Indicare il fornitore della fattura", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' A number made only of spaces counts as missing, and so does a date left at
        ' Date.MinValue.
        If Me.Numero.Trim = "" OrElse Me.Data = Date.MinValue Then
            MSMsgBox("Indicare numero e data della fattura", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' This class's own checks run first. If they fail, the base CheckDati is never reached.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
