''' <summary>
''' One supplier invoice with withholding tax (or a "minimi" invoice) of a fiscal year: what was
''' paid to the supplier in the year, the withholding operated on it and the withholding paid
''' over with F24 for that year.
''' </summary>
Public Class CRitenuteOperate_Dettaglio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Fattura", PerFieldType.ftInteger, GetType(CFattura), "Fattura", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", Nothing)
            ' Rows default to eNormale. GetDettagli always overwrites the type, setting eMinimo
            ' only for minimi invoices without withholding.
            .CreaEAggiungiCampo("Tipo", PerFieldType.ftInteger, 0, False, True, eTipoDettaglioRitenutaOperata.eNormale, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Compenso_Pagato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Compenso pagato", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta_Operata", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Ritenuta operata", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta_Versata", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Ritenuta versata", Nothing, "")
        End With
    End Sub

    Public Property LinkFattura As CFattura
        Get
            Return DirectCast(Me.getCampo("Id_Fattura"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFattura)
            DirectCast(Me.getCampo("Id_Fattura"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Tipo As eTipoDettaglioRitenutaOperata
        Get
            Return CType(Me.getCampo("Tipo").AsInteger, eTipoDettaglioRitenutaOperata)
        End Get
        Set(value As eTipoDettaglioRitenutaOperata)
            Me.getCampo("Tipo").AsInteger = CInt(value)
        End Set
    End Property

    ''' <summary>Net amount paid to the supplier in the year.</summary>
    Public Property CompensoPagato As Decimal
        Get
            Return Me.getCampo("Compenso_Pagato").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Compenso_Pagato").AsCurrency = value
        End Set
    End Property

    Public Property RitenutaOperata As Decimal
        Get
            Return Me.getCampo("Ritenuta_Operata").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Ritenuta_Operata").AsCurrency = value
        End Set
    End Property

    Public Property RitenutaVersata As Decimal
        Get
            Return Me.getCampo("Ritenuta_Versata").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Ritenuta_Versata").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' The invoice properties here dereference LinkFattura without a check, so Id_Fattura must be
    ''' set. GetDettagli sets it on every row it adds.
    ''' </summary>
    Public ReadOnly Property ImponibileFattura As Decimal
        Get
            Return LinkFattura.Imponibile
        End Get
    End Property

    Public ReadOnly Property NonImponibileFattura As Decimal
        Get
            Return LinkFattura.ImportoNonImponibile
        End Get
    End Property

    Public ReadOnly Property IvaFattura As Decimal
        Get
            Return LinkFattura.IVA
        End Get
    End Property

    ''' <summary>
    ''' StampaCertificazioni divides by this value only after checking it is not zero.
    ''' </summary>
    Public ReadOnly Property NettoFattura As Decimal
        Get
            Return LinkFattura.Netto
        End Get
    End Property

    Public ReadOnly Property RitenutaAccontoFattura As Decimal
        Get
            Return LinkFattura.RitenutaAcconto
        End Get
    End Property

    Public ReadOnly Property RitenutaPrevidenzialeFattura As Decimal
        Get
            Return LinkFattura.RitenutaPrevidenziale
        End Get
    End Property

    Public ReadOnly Property NonSoggettoRA_MaSoggettoIVA_Fattura As Decimal
        Get
            Return LinkFattura.NonSoggettoRA_MaSoggettoIVA
        End Get
    End Property

    ''' <summary>"Fatt. n. X del dd/mm/yyyy - supplier", for the log.</summary>
    Public ReadOnly Property RiferimentoFattura As String
        Get
            Dim lF As CFattura = LinkFattura
            ' Returns "" when no invoice is linked, so the description never fails on a detached
            ' row.
            If Not AssignedAndSet(lF) Then Return ""
            Dim lRit As String = "Fatt. n. " & lF.Numero & " del " & FormattaData(lF.Data, eTipoFormatoData.eTFD_Italiano)
            If AssignedAndSet(lF.LinkAnagrafica) Then lRit &= " - " & lF.LinkAnagrafica.RagioneSociale
            Return lRit
        End Get
    End Property

    ''' <summary>
    ''' The withholding of the part of the invoice paid: the whole withholding once the net is
    ''' paid, else in proportion to the net paid (rounded to the cent).
    ''' </summary>
    Public Shared Function CalcolaRitenutaOperata(ByVal pRitenutaFattura As Decimal, ByVal pNettoFattura As Decimal, ByVal pPagato As Decimal) As Decimal
        ' A zero net returns the whole withholding rather than dividing by zero, as does a payment
        ' equal to or above the net.
        If pNettoFattura = 0 OrElse pPagato >= pNettoFattura Then Return pRitenutaFattura
        ' A zero or negative payment operates no withholding.
        If pPagato <= 0 Then Return 0
        ' Withholding 200 on a net of 800 with 300 paid gives 200 * 300 / 800 = 75. Withholding
        ' 100 with a third of the net paid gives 33.333…, rounded to 33.33.
        Return Math.Round(pRitenutaFattura * pPagato / pNettoFattura, 2, MidpointRounding.AwayFromZero)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return RiferimentoFattura
    End Function
End Class
