''' <summary>
''' A payment made against an accounting entry, stored in the RegistrazioniContabiliPagamenti table.
''' The constructor declares its columns, and each property reads or writes one of them through
''' getCampo; the Link properties go through the linked element of a CPerLinkField.
''' InizializzaDaRegistrazioneContabile fills a new payment from its entry.
''' DoSuggerisciNumeroPagamento and DoCambiaContiEsercizi correct single fields, and the two Calcola
''' methods return text through their ByRef Sender. Before saving, CheckDati first copies the
''' entry's year when the payment has none, then runs VerificaElemento, which stops at the first
''' missing date or amount before calling the base checks.
''' </summary>
Public Class CRegistrazioneContabile_Pagamento
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Pagamenti delle registrazioni contabili"
        NomeTabella = "RegistrazioniContabiliPagamenti"
        NomeSingolo = "Pagamento"
        ' The sequence name is built from the table name, giving
        ' "SeqRegistrazioniContabiliPagamenti"; renaming the table renames the sequence too.
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            ' The registration link differs from the other five links in its sixth argument (False
            ' where they pass True).
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Conto_Esercizio", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "Conto", 0, True, False, 0, "", Nothing)
            ' The three catalogue links share the type CCatalogo and differ only in their caption
            ' and string argument (TipiPagamento, TipiOperazioniPagamento, CodiciTributoF24).
            .CreaEAggiungiCampoLinker("Id_Tipo_Pagamento", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo pagamento", 0, True, False, 0, "TipiPagamento", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Operazione", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo operazione", 0, True, False, 0, "TipiOperazioniPagamento", Nothing)
            .CreaEAggiungiCampoLinker("Id_Codice_Tributo", PerFieldType.ftInteger, GetType(CCatalogo), "Codice tributo", 0, True, False, 0, "CodiciTributoF24", Nothing)
            .CreaEAggiungiCampo("Numero_Pagamento", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
            ' The default date is taken from Today when the object is constructed, not when it is
            ' saved.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today.Date, Nothing, "", Nothing, "")
            ' Value date and due date default to the text "null" rather than to a date.
            .CreaEAggiungiCampo("Data_Valuta", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Scadenza", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Assegno", PerFieldType.ftString, 50, False, True, "", Nothing, "", Nothing, "")
            ' Stored as one character: a new payment starts confirmed ("S") and not excluded from
            ' fiscal reports ("N").
            .CreaEAggiungiCampo("Confermato", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Ignora_In_Fiscali", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            ' Defaults are -1 for the reference month, 0 for the withholding year and 1 for the
            ' accounting multiplier.
            .CreaEAggiungiCampo("Mese_Riferimento", PerFieldType.ftInteger, 0, False, True, -1, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Anno_Rit_Acc", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Moltiplicatore_Contabile", PerFieldType.ftInteger, 0, False, True, 1, Nothing, "", Nothing, "")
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

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkContoEsercizio As CPonteEsercizioConto
        Get
            Return DirectCast(Me.getCampo("Id_Conto_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            DirectCast(Me.getCampo("Id_Conto_Esercizio"), CPerLinkField).LinkedElement = value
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

    Public Property LinkTipoOperazione As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Operazione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Operazione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCodiceTributo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Codice_Tributo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Codice_Tributo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property NumeroPagamento As String
        Get
            Return Me.getCampo("Numero_Pagamento").AsString
        End Get
        Set(value As String)
            Me.getCampo("Numero_Pagamento").AsString = value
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

    Public Property DataValuta As Date
        Get
            Return Me.getCampo("Data_Valuta").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Valuta").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' A second name for the same Data_Valuta column as DataValuta, so writing either one changes
    ''' both.
    ''' </summary>
    Public Property Valuta As Date
        Get
            Return Me.getCampo("Data_Valuta").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Valuta").AsDateTime = value
        End Set
    End Property

    Public Property DataScadenza As Date
        Get
            Return Me.getCampo("Data_Scadenza").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Scadenza").AsDateTime = value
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

    Public Property Assegno As String
        Get
            Return Me.getCampo("Assegno").AsString
        End Get
        Set(value As String)
            Me.getCampo("Assegno").AsString = value
        End Set
    End Property

    Public Property Confermato As Boolean
        Get
            Return Me.getCampo("Confermato").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Confermato").AsBoolean = value
        End Set
    End Property

    Public Property MeseRiferimento As Integer
        Get
            Return Me.getCampo("Mese_Riferimento").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Mese_Riferimento").AsInteger = value
        End Set
    End Property

    Public Property AnnoRitAcc As Integer
        Get
            Return Me.getCampo("Anno_Rit_Acc").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Anno_Rit_Acc").AsInteger = value
        End Set
    End Property

    ''' <summary>The payment pays more withholding than was due (kept as a flag in SysUtils).</summary>
    Public Property VersamentoRitAccInEccesso As Boolean
        Get
            ' Only the exact text CStr(True) reads as True; a missing key yields the default
            ' CStr(False), and any other stored text also reads as False.
            Return TestoValore_GetValore(Me.SysUtils, "VersamentoRitAccInEccesso", "|", CStr(False), "") = CStr(True)
        End Get
        Set(value As Boolean)
            ' The value is stored as its CStr text, and the whole SysUtils string is replaced with
            ' what TestoValore_SetValore returns.
            Me.SysUtils = TestoValore_SetValore(Me.SysUtils, "VersamentoRitAccInEccesso", CStr(value), "|")
        End Set
    End Property

    ''' <summary>
    ''' Fills a new payment from its entry (pRegistrazione, or the one it is linked to): the year,
    ''' the date, the description and, with pImporto = -999999, what is still to be paid.
    ''' </summary>
    Public Sub InizializzaDaRegistrazioneContabile(Optional ByVal pRegistrazione As CRegistrazioneContabile = Nothing, Optional ByVal pTipoPagamento As CCatalogo = Nothing, Optional ByVal pTipoOperazione As Object = Nothing, Optional ByVal pContoEsercizio As CPonteEsercizioConto = Nothing, Optional ByVal pData As Date = Nothing, Optional ByVal pImporto As Decimal = -999999D)
        Dim lReg As CRegistrazioneContabile = pRegistrazione
        ' A given entry becomes the payment's link; without one, the entry already linked (if any)
        ' is used for the steps below.
        If Not Assigned(lReg) Then lReg = Me.LinkRegistrazioneContabile Else Me.LinkRegistrazioneContabile = lReg
        If Assigned(lReg) Then
            ' The year is copied only when the entry has one set, so an unset year on the entry
            ' never clears the payment's.
            If AssignedAndSet(lReg.LinkEsercizio) Then Me.LinkEsercizio = lReg.LinkEsercizio
            ' A description the caller has already filled is kept.
            If Me.Descrizione = "" Then Me.Descrizione = lReg.Descrizione
        End If
        If Assigned(pTipoPagamento) Then Me.LinkTipoPagamento = pTipoPagamento
        ' The third argument is the kind of operation (a catalogue item), or the bank flow record the
        ' payment comes from, whose description then completes the payment's.
        If TypeOf pTipoOperazione Is CCatalogo Then
            Me.LinkTipoOperazione = CType(pTipoOperazione, CCatalogo)
        ElseIf TypeOf pTipoOperazione Is CPerElement AndAlso Me.Descrizione = "" Then
            Me.Descrizione = CType(pTipoOperazione, CPerElement).CreaDescrizioneBreve()
        End If
        If Assigned(pContoEsercizio) Then
            Me.LinkContoEsercizio = pContoEsercizio
            ' The account's year is used only as a fallback: a year already taken from the entry
            ' wins over it.
            If Not AssignedAndSet(Me.LinkEsercizio) Then Me.LinkEsercizio = pContoEsercizio.LinkEsercizio
        End If
        ' An omitted Date parameter is Nothing, which for Date equals Date.MinValue, so both tests
        ' catch the missing date. The fallback is the entry's date if it has one, otherwise today.
        If pData = Nothing OrElse pData = Date.MinValue Then
            If Assigned(lReg) AndAlso lReg.Data <> Date.MinValue Then pData = lReg.Data Else pData = Today.Date
        End If
        Me.Data = pData
        ' The value date always starts equal to the payment date.
        Me.DataValuta = pData
        ' -999999 marks an omitted amount. For example, an entry with Residuo 150 gives a payment
        ' of 150, and no entry gives 0. An explicit 0 is stored as 0, and -999999 itself can never
        ' be passed as a real amount.
        If pImporto = -999999D Then
            If Assigned(lReg) Then Me.Importo = lReg.Residuo Else Me.Importo = 0
        Else
            Me.Importo = pImporto
        End If
    End Sub

    ''' <summary>Puts the next payment number of the year into the given field when it holds none.</summary>
    Public Sub DoSuggerisciNumeroPagamento(ByVal vSender As Object)
        ' The sender is expected to be the field to fill. When it is Nothing, the payment's own
        ' Numero_Pagamento field is used.
        Dim lCampo As CField = vSender
        Dim lMax As String
        If Not Assigned(lCampo) Then lCampo = Me.getCampo("Numero_Pagamento")
        ' A number already present is never overwritten.
        If lCampo.AsString <> "" Then Exit Sub
        If AssignedAndSet(Me.LinkEsercizio) Then
            ' The suggestion is the count of payments in the table for the same year plus one. For
            ' example, 12 payments give "13". It is a count, not the highest existing number.
            lMax = Me.GestoreDb.LeggiDaSqlConParametri("Select Count(*) From RegistrazioniContabiliPagamenti Where Id_Esercizio = @p0", Me.LinkEsercizio.Id)
        Else
            lMax = ""
        End If
        ' With no year, or a result that is not numeric, the count is taken as 0, so the
        ' suggestion is "1".
        If lMax = "" OrElse Not IsNumeric(lMax) Then lMax = "0"
        lCampo.AsString = CStr(CInt(lMax) + 1)
    End Sub

    ''' <summary>
    ''' After the payment moved to another year: the account must belong to that year, otherwise
    ''' it is dropped.
    ''' </summary>
    Public Sub DoCambiaContiEsercizi(ByVal vSender As Object)
        ' Nothing changes unless both the account and the year are set.
        If AssignedAndSet(Me.LinkContoEsercizio) AndAlso AssignedAndSet(Me.LinkEsercizio) Then
            ' The account is compared by the id of its year. On a mismatch the link is cleared,
            ' not moved to the new year.
            If Me.LinkContoEsercizio.LinkEsercizio.Id <> Me.LinkEsercizio.Id Then Me.LinkContoEsercizio = Nothing
        End If
    End Sub

    ''' <summary>The id of the last bank-transfer record (DisposizioneDieci) made for this payment, 0 if none.</summary>
    Public Function GetIdDisposizione10() As Integer
        ' Reads the highest DisposizioneDieci id referencing this payment's Id.
        Dim lValore As String = Me.GestoreDb.LeggiDaSqlConParametri("Select Max(Id) From DisposizioneDieci Where Id_Pagamento = @p0", Me.Id)
        ' An empty or non-numeric result, as when no row matches, gives 0.
        If lValore = "" OrElse Not IsNumeric(lValore) Then Return 0
        Return CInt(lValore)
    End Function

    ''' <summary>The payment's text on a receipt: the entry's description, the payment's own and the cheque.</summary>
    Public Sub CalcolaDescrizioneSpesaPagamento(ByRef Sender As Object)
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkRegistrazioneContabile) Then lTesto = Me.LinkRegistrazioneContabile.Descrizione
        ' The payment's description is added only when it differs from the entry's ignoring case.
        ' For example, entry "Acqua", payment "ACQUA" and cheque "123" give "Acqua - assegno 123".
        If Me.Descrizione <> "" AndAlso Me.Descrizione.ToLower <> lTesto.ToLower Then lTesto = Txt_ConcatenaStringa(lTesto, Me.Descrizione, " - ")
        If Me.Assegno <> "" Then lTesto = Txt_ConcatenaStringa(lTesto, "assegno " & Me.Assegno, " - ")
        ' The text is returned through the ByRef Sender, replacing whatever the caller passed in.
        Sender = lTesto
    End Sub

    ''' <summary>Entry number and payment number, as "entry/payment".</summary>
    Public Sub CalcolaNumeriRiferimento(ByRef Sender As Object)
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkRegistrazioneContabile) Then lTesto = CStr(Me.LinkRegistrazioneContabile.Numero)
        ' For example, entry number 45 and payment number "3" give "45/3". With no payment number,
        ' only the entry number is returned.
        If Me.NumeroPagamento <> "" Then lTesto = Txt_ConcatenaStringa(lTesto, Me.NumeroPagamento, "/")
        Sender = lTesto
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The text is "date - amount", followed by " - description" only when the description is
        ' not empty.
        Return FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano) & " - " & FormattaValuta(Me.Importo, True) & If(Me.Descrizione <> "", " - " & Me.Descrizione, "")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' With a linked entry, the entry's short description comes first, then " - pagamento " and
        ' the payment's own short text.
        If AssignedAndSet(Me.LinkRegistrazioneContabile) Then Return Me.LinkRegistrazioneContabile.CreaDescrizioneBreve() & " - pagamento " & Me.CreaDescrizioneBreve()
        Return Me.CreaDescrizioneBreve()
    End Function

    ''' <summary>A payment needs a date, an amount and, once confirmed, the account it moved.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' The checks run in order: the first failure shows its message and returns False without
        ' reaching the base checks.
        If Me.Data = Date.MinValue Then
            MSMsgBox("Indicare la data del pagamento", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' Only a zero amount is rejected; negative amounts pass.
        If Me.Importo = 0 Then
            MSMsgBox("Indicare l'importo del pagamento", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' The year is completed from the entry before validation, so a payment created without a
        ' year still gets its entry's.
        If Not AssignedAndSet(Me.LinkEsercizio) AndAlso AssignedAndSet(Me.LinkRegistrazioneContabile) Then Me.LinkEsercizio = Me.LinkRegistrazioneContabile.LinkEsercizio
        ' These checks stop on error whatever vFermaSuErrore says; only the base CheckDati
        ' receives it.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
