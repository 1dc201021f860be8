''' <summary>
''' Un pagamento (scadenza) di una fattura telematica: data, importo, modalità, IBAN del fornitore, codice del pagamento, conto dell'esercizio da cui pagare, conferma e l'eventuale pagamento già registrato.
''' </summary>
Public Class CFattureTelematiche_Pagamento
    Inherits CVirtualElement

    ''' <summary>
    ''' Each payment points to its invoice and, through further links, to a payment mode, an account
    ''' of the financial year and an existing accounting payment.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' This is the owning invoice, stored as an integer id. The default of 0 means the payment
        ' is not yet attached.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fattura_Telematica", PerFieldType.ftInteger, GetType(CFattureTelematiche_Fattura), "", 0, True)
        ' The date starts as "null", so a new payment has no date until one is set.
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
        ' The text fields are capped at 50, 100 and 40 characters, which limits what Assegno,
        ' CodicePagamento and IBAN_Fornitore can store.
        ElencoCampi.CreaEAggiungiCampo("Assegno", PerFieldType.ftString, 50, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_Pagamento", PerFieldType.ftString, 100, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("IBAN_Fornitore", PerFieldType.ftString, 40, False, True, "")
        ' Stored as a one-character flag with the default "N" and exposed as a Boolean through
        ' AsBoolean, so a new payment starts unconfirmed.
        ElencoCampi.CreaEAggiungiCampo("Confermato", PerFieldType.ftStrBool, 1, False, True, "N")
        ' Uses the same TipiPagamento catalogue as the default payment type in
        ' CFattureTelematiche_ImpostazioniDefault.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Modalita_Pagamento", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "TipiPagamento")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Conto_Esercizio", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "", 0, True)
        ' This links to a payment already in the accounts. The default of 0 means there is none.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Pagamento_Esistente", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Pagamento), "", 0, True)
    End Sub

    Public Property LinkFattura As CFattureTelematiche_Fattura
        Get
            Return getCampo("Id_Fattura_Telematica").LinkedElement
        End Get
        Set(value As CFattureTelematiche_Fattura)
            getCampo("Id_Fattura_Telematica").LinkedElement = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property Importo As Decimal
        Get
            Return getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property Assegno As String
        Get
            Return getCampo("Assegno").AsString
        End Get
        Set(value As String)
            getCampo("Assegno").AsString = value
        End Set
    End Property

    Public Property CodicePagamento As String
        Get
            Return getCampo("Codice_Pagamento").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Pagamento").AsString = value
        End Set
    End Property

    Public Property IBAN_Fornitore As String
        Get
            Return getCampo("IBAN_Fornitore").AsString
        End Get
        Set(value As String)
            getCampo("IBAN_Fornitore").AsString = value
        End Set
    End Property

    Public Property Confermato As Boolean
        Get
            Return getCampo("Confermato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Confermato").AsBoolean = value
        End Set
    End Property

    Public Property LinkModalitàPagamento As CCatalogo
        Get
            Return getCampo("Id_Modalita_Pagamento").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Modalita_Pagamento").LinkedElement = value
        End Set
    End Property

    Public Property LinkContoEsercizio As CPonteEsercizioConto
        Get
            Return getCampo("Id_Conto_Esercizio").LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            getCampo("Id_Conto_Esercizio").LinkedElement = value
        End Set
    End Property

    Public Property LinkPagamentoEsistente As CRegistrazioneContabile_Pagamento
        Get
            Return getCampo("Id_Pagamento_Esistente").LinkedElement
        End Get
        Set(value As CRegistrazioneContabile_Pagamento)
            getCampo("Id_Pagamento_Esistente").LinkedElement = value
        End Set
    End Property

    ''' <summary>Il riferimento del pagamento: data, importo e modalità.</summary>
    Public Sub CalcolaRiferimento(ByRef Sender As Object)
        ' The reference is built piece by piece, joined with " - ". For example, a dated payment
        ' with mode "Bonifico" and IBAN IT00X gives date, amount, "Bonifico" and "IBAN IT00X" in
        ' that order.
        Dim vRis As String = FormattaData(Data, eTipoFormatoData.eFTD_ItalianoCorto)
        vRis = Txt_ConcatenaStringa(vRis, FormattaValuta(Importo, True), " - ")
        ' The mode description is added only when a mode is linked and set.
        If AssignedAndSet(LinkModalitàPagamento) Then vRis = Txt_ConcatenaStringa(vRis, LinkModalitàPagamento.Descrizione, " - ")
        ' An empty IBAN adds nothing. A filled one is added with the "IBAN " prefix.
        If IBAN_Fornitore <> "" Then vRis = Txt_ConcatenaStringa(vRis, "IBAN " & IBAN_Fornitore, " - ")
        ' The text is returned through the ByRef Object parameter rather than as a return value.
        ' CreaDescrizioneBreve depends on this.
        Sender = vRis
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Declared as Object so it matches the ByRef Object parameter and receives the text
        ' directly.
        Dim vRis As Object = ""
        CalcolaRiferimento(vRis)
        ' CStr turns the Object filled by CalcolaRiferimento back into a String.
        Return CStr(vRis)
    End Function

End Class
