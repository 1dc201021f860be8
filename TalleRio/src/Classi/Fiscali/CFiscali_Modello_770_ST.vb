''' <summary>
''' One line of the ST frame of a 770: a withholding payment of one tax code, reference month and
''' year and payment date, with the withholding operated, the amount paid, the interest and the
''' part paid in excess.
''' </summary>
Public Class CFiscali_Modello_770_ST
    Inherits CVirtualElement

    ''' <summary>
    ''' Registers the persisted fields by name. The typed properties further down read and write
    ''' them through getCampo, so a field renamed here must also be renamed in its property.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Codice_Tributo", PerFieldType.ftInteger, GetType(CCatalogo), "Codice tributo", 0, True, False, 0, "CodiciTributoF24", Nothing)
            .CreaEAggiungiCampo("Anno", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Anno", Nothing, "")
            .CreaEAggiungiCampo("Mese", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Mese", Nothing, "")
            ' The rest of the class treats Date.MinValue as "no payment date". CalcolaPosizione,
            ' IdentificativoRaggruppamento, CreaCampi and CreaDescrizioneBreve all test for it.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data versamento", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Ritenute operate", Nothing, "")
            .CreaEAggiungiCampo("Importo_Versato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo versato", Nothing, "")
            .CreaEAggiungiCampo("Interessi", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Interessi", Nothing, "")
            .CreaEAggiungiCampo("Versamento_In_Eccesso", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Versamento in eccesso", Nothing, "")
            .CreaEAggiungiCampo("Ravvedimento", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "Ravvedimento", Nothing, "")
        End With
        ' Calc_Posizione is not saved. Its value is computed on request by CalcolaPosizione.
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Posizione").EventManager.OnCalcolaCampo = AddressOf CalcolaPosizione
    End Sub

    ''' <summary>The ST line of the tax drawer matched with this one (VerificaCassetto).</summary>
    Public Property LinkSTCassettoFiscale As CFiscali_Modello_770_ST

    ''' <summary>
    ''' Builds a position key of date, then year and month, then tax code. The fixed-width date and
    ''' the zero-padded year and month make string order follow payment-date order. Example: date
    ''' 15/02/2023, Anno 2023, Mese 1, code "1040" gives "20230215-202301-1040". A line without a
    ''' date gets "00000000" and sorts first.
    ''' </summary>
    Public Sub CalcolaPosizione(ByRef Sender As Object)
        Dim lData As String = "00000000"
        If Data <> Date.MinValue Then lData = Format(Data, "yyyyMMdd")
        Sender = lData & "-" & Format(Anno, "0000") & Format(Mese, "00") & "-" & GetCodiceTributo()
    End Sub

    ''' <summary>
    ''' Returns an empty string when no tax code is linked. The record D builder rejects a line
    ''' whose code is empty, and EsisteDettaglioST treats an empty payment code as a match for any
    ''' code.
    ''' </summary>
    Public Function GetCodiceTributo() As String
        If AssignedAndSet(LinkCodiceTributo) Then Return LinkCodiceTributo.Valore
        Return ""
    End Function

    ''' <summary>
    ''' Lines with the same key are merged when the settings ask for it.
    ''' </summary>
    Public ReadOnly Property IdentificativoRaggruppamento As String
        Get
            ' Unlike the position key, this key puts the tax code first, separates parts with "|"
            ' and does not pad. Example: "1040|2023|1|20230215". An unset date leaves the last
            ' part empty.
            Dim lData As String = ""
            If Data <> Date.MinValue Then lData = Format(Data, "yyyyMMdd")
            Return GetCodiceTributo() & "|" & Anno & "|" & Mese & "|" & lData
        End Get
    End Property

    ''' <summary>
    ''' Adds a withholding payment to the line. A new line (pNuovo) takes its tax code, month, year
    ''' and date from the payment (or from its F24 line). The amount goes to the interest when the
    ''' registration is an interest or late charge (and marks the line as "ravvedimento"), to the
    ''' excess when the payment was in excess, else to the withholding; it is always paid. False
    ''' when the payment has no tax code.
    ''' </summary>
    Public Function AggiornaDati(ByVal pNuovo As Boolean, ByVal pPagamento As CRegistrazioneContabile_Pagamento, ByVal pGruppoLog As String) As Boolean
        ' Starting values come from the payment. A linked F24 detail can replace them below.
        Dim lTributo As CCatalogo = pPagamento.LinkCodiceTributo
        Dim lData As Date = pPagamento.Data
        Dim lErario As CF24_Erario_Dettaglio = Nothing

        ' Only a saved payment (Id not 0) is looked up in the F24 details. When several details
        ' point to the same payment, the first loaded one is used.
        If pPagamento.Id <> 0 Then
            Dim lColl As New CPerCollection(True, Me, MainDB)
            lColl.CaricaElementi(GetType(CF24_Erario_Dettaglio))
            lColl.ListaCondizioni.AggiungiFiltro("", "Id_Registrazione_Contabile_Pagamento", " = ", pPagamento.Id)
            lColl.Carica()
            If lColl.Count > 0 Then lErario = lColl(0)
        End If
        ' The F24 detail's tax code takes precedence over the payment's. The F24 payment date also
        ' takes precedence, but only when it is set.
        If lErario IsNot Nothing Then
            If AssignedAndSet(lErario.LinkCodiceTributo) Then lTributo = lErario.LinkCodiceTributo
            If AssignedAndSet(lErario.LinkF24) AndAlso lErario.LinkF24.DataVersamento <> Date.MinValue Then lData = lErario.LinkF24.DataVersamento
        End If

        Dim lReg As CRegistrazioneContabile = Nothing
        ' The raw id is checked first, so the registration link is only read when an id is
        ' present.
        If pPagamento.getCampo("Id_Registrazione_Contabile").AsInteger <> 0 Then lReg = pPagamento.LinkRegistrazioneContabile
        ' Last fallback for the tax code: the withholding code on the record of the invoice linked
        ' to the registration.
        If Not AssignedAndSet(lTributo) AndAlso AssignedAndSet(lReg) AndAlso AssignedAndSet(lReg.LinkFatturaRitenutaAcconto) AndAlso AssignedAndSet(lReg.LinkFatturaRitenutaAcconto.LinkAnagrafica) Then
            lTributo = lReg.LinkFatturaRitenutaAcconto.LinkAnagrafica.LinkCodiceRitenutaAcconto
        End If

        ' Only a new line takes its identity (code, date, year, month) from the payment. An
        ' existing line keeps its own values and only accumulates amounts.
        If pNuovo Then
            LinkCodiceTributo = lTributo
            Data = lData
            Anno = pPagamento.AnnoRitAcc
            Mese = pPagamento.MeseRiferimento
        End If

        ' The paid amount grows on every call, and the same amount also goes to exactly one of
        ' interest, excess or withholding. A line built only by these calls therefore has
        ' ImportoVersato equal to the sum of the other three.
        ImportoVersato += pPagamento.Importo
        Dim lTipo As eTipoRitenutaAcconto = eTipoRitenutaAcconto.eTRA_Ritenuta
        ' Without a registration, the payment counts as a plain withholding.
        If AssignedAndSet(lReg) Then lTipo = lReg.TipoRitenutaAcconto
        ' Reads a program-wide setting from the SysUtils text. It is on only when the stored value
        ' equals CStr(True); a missing value counts as off.
        Dim lInEccesso As Boolean = CBool(TestoValore_GetValore(pPagamento.SysUtils, "VersamentoRitAccInEccesso", "|", CStr(False), "") = CStr(True))

        ' Example: a payment of 100 whose registration type is eTRA_Mora adds 100 to
        ' ImportoVersato and 100 to Interessi, and sets Ravvedimento.
        Select Case lTipo
            Case eTipoRitenutaAcconto.eTRA_Interesse, eTipoRitenutaAcconto.eTRA_Mora
                Interessi += pPagamento.Importo
                Ravvedimento = True
            Case Else
                If lInEccesso Then
                    VersamentoInEccesso += pPagamento.Importo
                Else
                    Ritenuta += pPagamento.Importo
                End If
        End Select

        ' The amounts are already added even when this returns False.
        Return AssignedAndSet(lTributo)
    End Function

    ''' <summary>The fields of the line as ST row pRiga of a 770 record D.</summary>
    Public Function CreaCampi(ByVal pModello As CFiscali_Modello, ByVal pRiga As Integer) As List(Of String)
        Dim lRit As New List(Of String)
        ' Row 3 gives the prefix "ST003", so the period field becomes "ST003001".
        Dim lPrefisso As String = "ST" & Format(pRiga, "000")
        ' The period is always written as MMYYYY. Example: Mese 1, Anno 2023 gives "012023".
        lRit.Add(pModello.CreaCampoNonPosizionale(lPrefisso & "001", Format(Mese, "00") & Format(Anno, "0000"), False))
        ' Zero amounts, false flags and an unset date are left out. The tax code, period and paid
        ' amount are always written.
        If Ritenuta <> 0 Then lRit.Add(pModello.CreaCampoNonPosizionale(lPrefisso & "002", FISCALI_ImportoNP(Ritenuta), True))
        If Interessi <> 0 Then lRit.Add(pModello.CreaCampoNonPosizionale(lPrefisso & "006", FISCALI_ImportoNP(Interessi), True))
        If Ravvedimento Then lRit.Add(pModello.CreaCampoNonPosizionale(lPrefisso & "007", "1", True))
        ' For excess payments only the marker "A" is written; the excess amount itself is not a
        ' field here.
        If VersamentoInEccesso <> 0 Then lRit.Add(pModello.CreaCampoNonPosizionale(lPrefisso & "008", "A", False))
        lRit.Add(pModello.CreaCampoNonPosizionale(lPrefisso & "009", GetCodiceTributo(), False))
        lRit.Add(pModello.CreaCampoNonPosizionale(lPrefisso & "010", FISCALI_ImportoNP(ImportoVersato), True))
        If Data <> Date.MinValue Then lRit.Add(pModello.CreaCampoNonPosizionale(lPrefisso & "012", FISCALI_DataNP(Data), False))
        Return lRit
    End Function

    ''' <summary>
    ''' The record D builder uses this text in its log message when a line has no tax code.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lData As String = ""
        If Data <> Date.MinValue Then lData = FormattaData(Data, eTipoFormatoData.eTFD_Italiano)
        Return lData & " - tributo " & GetCodiceTributo() & " - " & Format(Mese, "00") & "/" & Anno & " - versato " & FormattaValuta(ImportoVersato, True)
    End Function

    ''' <summary>
    ''' The tax code is kept as a link field, and this property reads and sets its linked catalog
    ''' element.
    ''' </summary>
    Public Property LinkCodiceTributo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Codice_Tributo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Codice_Tributo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' This property and the ones after it map to the fields registered in the constructor by the
    ''' same names.
    ''' </summary>
    Public Property Anno As Integer
        Get
            Return Me.getCampo("Anno").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Anno").AsInteger = value
        End Set
    End Property

    Public Property Mese As Integer
        Get
            Return Me.getCampo("Mese").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Mese").AsInteger = value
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

    Public Property Ritenuta As Decimal
        Get
            Return Me.getCampo("Ritenuta").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Ritenuta").AsCurrency = value
        End Set
    End Property

    Public Property ImportoVersato As Decimal
        Get
            Return Me.getCampo("Importo_Versato").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Versato").AsCurrency = value
        End Set
    End Property

    Public Property Interessi As Decimal
        Get
            Return Me.getCampo("Interessi").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Interessi").AsCurrency = value
        End Set
    End Property

    Public Property VersamentoInEccesso As Decimal
        Get
            Return Me.getCampo("Versamento_In_Eccesso").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Versamento_In_Eccesso").AsCurrency = value
        End Set
    End Property

    Public Property Ravvedimento As Boolean
        Get
            Return Me.getCampo("Ravvedimento").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Ravvedimento").AsBoolean = value
        End Set
    End Property
End Class
