''' <summary>
''' A row of the suppliers' residuals (CResidui): an expense entry with its supplier, what it owes,
''' what was paid (confirmed) and what is waiting for confirmation.
''' </summary>
Public Class CResiduo
    Inherits CMiniBase_Dettaglio

    ''' <summary>
    ''' Holds the exception found by LinkEccezione. It stays Nothing when the lookup returned an
    ''' empty collection, and nothing in this class clears it afterwards.
    ''' </summary>
    Private fEccezione As CEccezione
    ''' <summary>
    ''' Set to True before the lookup runs, so LinkEccezione queries the exception manager once per
    ''' instance. A result of Nothing is cached as well, and later changes to LinkEsercizio or
    ''' LinkFornitore do not trigger a new lookup.
    ''' </summary>
    Private fEccezioneLetta As Boolean

    ''' <summary>
    ''' Four linker fields hold ids that the Link properties resolve to objects: the parent
    ''' CResidui, the accounting entry, the supplier and the exercise. Every other field starts
    ''' empty, zero, "N" or Date.MinValue. Other members treat Date.MinValue as "no date", as
    ''' CalcolaDataFattura and IsDURCVerificabile show.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' Ties the row to the CResidui collection that owns it.
            .CreaEAggiungiCampoLinker("Id_Padre", PerFieldType.ftInteger, GetType(CResidui))
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile))
            .CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica))
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio))
            .CreaEAggiungiCampo("Registrazione_Descrizione", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Registrazione_Numero", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Registrazione_Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Nome_Condominio", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Nome_Esercizio_Esteso", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Nome_Esercizio", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Codice_Condominio", PerFieldType.ftString, -1, False, True, "")
            ' Zero puts the row in the "SPESE" group of Calc_GruppoTipo; any nonzero value puts it
            ' in "RITENUTE D'ACCONTO".
            .CreaEAggiungiCampo("Tipo_Ritenuta_Acconto", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Ragione_Sociale", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Fattura_Tipo", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Fattura_Numero", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Fattura_Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_DURC", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            ' A one-character string defaulting to "N", read and written as a Boolean through
            ' VerificaCertificati. It is the switch that IsDURCVerificabile checks first.
            .CreaEAggiungiCampo("Verifica_Certificati", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampo("Certificazione_Straordinaria", PerFieldType.ftStrBool, 1, False, True, "N")
            ' Dovuto and Pagato are the two terms of Saldo. Da_Confermare is kept apart and never
            ' subtracted there.
            .CreaEAggiungiCampo("Dovuto", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Pagato", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Da_Confermare", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Da_Confermare_Prima_Scadenza", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
    End Sub

    ''' <summary>
    ''' Each name registered here must match exactly the name DoAssegnaEventiACampi looks up to
    ''' attach a calculator. The base call runs first so the inherited non-persistent fields exist
    ''' too.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        With ElencoCampiNonPersistenti
            .CreaEAggiungiCampoNonPersistente("Calc_Nominativo")
            .CreaEAggiungiCampoNonPersistente("Calc_TipoNumeroFattura")
            .CreaEAggiungiCampoNonPersistente("Calc_DataFattura")
            .CreaEAggiungiCampoNonPersistente("Calc_Dovuto")
            .CreaEAggiungiCampoNonPersistente("Calc_Pagato")
            .CreaEAggiungiCampoNonPersistente("Calc_Saldo")
            .CreaEAggiungiCampoNonPersistente("Calc_DaConfermare")
            .CreaEAggiungiCampoNonPersistente("Calc_Condominio")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceCondominio")
            .CreaEAggiungiCampoNonPersistente("Calc_EsercizioBreve")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceCondominioEsercizioBreve")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceCondominioEsercizioLungo")
            .CreaEAggiungiCampoNonPersistente("Calc_GruppoGenerico")
            .CreaEAggiungiCampoNonPersistente("Calc_GruppoTipo")
            .CreaEAggiungiCampoNonPersistente("Calc_IBANContoCorrenteFattura")
            .CreaEAggiungiCampoNonPersistente("Calc_NumeroContoCorrenteFattura")
        End With
    End Sub

    ''' <summary>
    ''' Depends on DoCreaCampiNonPersistenti having created every field looked up here. Each handler
    ''' writes its text into the ByRef argument rather than returning it.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        With ElencoCampiNonPersistenti
            .getCampo("Calc_Nominativo").EventManager.OnCalcolaCampo = AddressOf CalcolaNominativo
            .getCampo("Calc_TipoNumeroFattura").EventManager.OnCalcolaCampo = AddressOf CalcolaTipoNumeroFattura
            .getCampo("Calc_DataFattura").EventManager.OnCalcolaCampo = AddressOf CalcolaDataFattura
            ' The money fields become formatted text for display only; the Decimal values stay
            ' available through Dovuto, Pagato, Saldo and DaConfermare.
            .getCampo("Calc_Dovuto").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = FormattaValuta(Me.Dovuto, True)
            .getCampo("Calc_Pagato").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = FormattaValuta(Me.Pagato, True)
            .getCampo("Calc_Saldo").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = FormattaValuta(Me.Saldo, True)
            .getCampo("Calc_DaConfermare").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = FormattaValuta(Me.DaConfermare, True)
            ' Plain concatenation: NomeCondominio "Alfa" and NomeEsercizioEsteso "Ordinario" give
            ' "Alfa - Ordinario". An empty part still leaves its separator, as in " - Ordinario".
            .getCampo("Calc_Condominio").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = Me.NomeCondominio & " - " & Me.NomeEsercizioEsteso
            .getCampo("Calc_CodiceCondominio").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = Me.getCampo("Codice_Condominio").AsString
            .getCampo("Calc_EsercizioBreve").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = Me.getCampo("Nome_Esercizio").AsString
            ' Codice_Condominio "A1" and Nome_Esercizio "E1" give "A1/E1"; the long form on the
            ' next line gives "A1 - Alfa - Ordinario".
            .getCampo("Calc_CodiceCondominioEsercizioBreve").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = Me.getCampo("Codice_Condominio").AsString & "/" & Me.getCampo("Nome_Esercizio").AsString
            .getCampo("Calc_CodiceCondominioEsercizioLungo").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = Me.getCampo("Codice_Condominio").AsString & " - " & Me.NomeCondominio & " - " & Me.NomeEsercizioEsteso
            ' A constant, so every residual row lands in the same generic group.
            .getCampo("Calc_GruppoGenerico").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = "RESIDUI"
            .getCampo("Calc_GruppoTipo").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = If(Me.getCampo("Tipo_Ritenuta_Acconto").AsInteger <> 0, "RITENUTE D'ACCONTO", "SPESE")
            ' Goes through the IBAN property, so the invoice's account wins and the supplier's
            ' default account is the fallback.
            .getCampo("Calc_IBANContoCorrenteFattura").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = Me.IBAN
            ' Unlike Calc_IBANContoCorrenteFattura, this has no fallback to the supplier. It is
            ' empty whenever the invoice carries no account.
            .getCampo("Calc_NumeroContoCorrenteFattura").EventManager.OnCalcolaCampo = AddressOf CalcolaNumeroContoCorrenteFattura
        End With
    End Sub

    ''' <summary>
    ''' The accounting entry is the only route to the invoice that IBAN and
    ''' CalcolaNumeroContoCorrenteFattura read.
    ''' </summary>
    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The supplier feeds the IBAN fallback, the DURC check and the exception lookup.
    ''' </summary>
    Public Property LinkFornitore As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Fornitore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Fornitore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The exercise supplies the condominium that LinkEccezione passes to the exception manager.
    ''' </summary>
    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Registrazione_Descrizione As String
        Get
            Return Me.getCampo("Registrazione_Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Registrazione_Descrizione").AsString = value
        End Set
    End Property

    Public Property NomeCondominio As String
        Get
            Return Me.getCampo("Nome_Condominio").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Condominio").AsString = value
        End Set
    End Property

    Public Property NomeEsercizioEsteso As String
        Get
            Return Me.getCampo("Nome_Esercizio_Esteso").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Esercizio_Esteso").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Date.MinValue means the DURC date is unknown, which IsDURCVerificabile(True) treats as not
    ''' checkable.
    ''' </summary>
    Public Property DataDURC As Date
        Get
            Return Me.getCampo("Data_DURC").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_DURC").AsDateTime = value
        End Set
    End Property

    Public Property VerificaCertificati As Boolean
        Get
            Return Me.getCampo("Verifica_Certificati").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Verifica_Certificati").AsBoolean = value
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

    Public Property Dovuto As Decimal
        Get
            Return Me.getCampo("Dovuto").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Dovuto").AsCurrency = value
        End Set
    End Property

    Public Property Pagato As Decimal
        Get
            Return Me.getCampo("Pagato").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Pagato").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' Amount waiting for confirmation. It is not part of Saldo and only shows through
    ''' Calc_DaConfermare.
    ''' </summary>
    Public Property DaConfermare As Decimal
        Get
            Return Me.getCampo("Da_Confermare").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Da_Confermare").AsCurrency = value
        End Set
    End Property

    Public Property DaConfermare_PrimaScadenza As Date
        Get
            Return Me.getCampo("Da_Confermare_Prima_Scadenza").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Da_Confermare_Prima_Scadenza").AsDateTime = value
        End Set
    End Property

    ''' <summary>What is still to be paid: owed less the confirmed payments.</summary>
    Public ReadOnly Property Saldo As Decimal
        Get
            ' Dovuto 1000,00 and Pagato 600,00 give 400,00. A row paid beyond what it owes gives a
            ' negative value.
            Return Me.Dovuto - Me.Pagato
        End Get
    End Property

    ''' <summary>The IBAN to pay into: the invoice's account, else the supplier's default one.</summary>
    Public ReadOnly Property IBAN As String
        Get
            Dim lFattura As CFattura = Nothing
            ' The invoice is fetched only when an accounting entry is linked; otherwise lFattura
            ' stays Nothing and the next test fails at once.
            If AssignedAndSet(Me.LinkRegistrazioneContabile) Then lFattura = Me.LinkRegistrazioneContabile.GetFatturaCollegata()
            ' Each link of the chain (invoice, its current account, that account's bank account)
            ' is tested in turn. A gap at any level falls through to the supplier.
            If AssignedAndSet(lFattura) AndAlso AssignedAndSet(lFattura.LinkContoCorrente) AndAlso AssignedAndSet(lFattura.LinkContoCorrente.LinkConto) Then Return lFattura.LinkContoCorrente.LinkConto.IBAN
            If AssignedAndSet(Me.LinkFornitore) Then
                ' Reached only when the invoice gave no IBAN.
                Dim lPonte As CPonteAnagraficaConto = Me.LinkFornitore.GetContoCorrentePredefinito(True)
                If AssignedAndSet(lPonte) AndAlso AssignedAndSet(lPonte.LinkConto) Then Return lPonte.LinkConto.IBAN
            End If
            ' Neither the invoice nor the supplier yielded an account.
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The supplier's DURC can be checked: a supplier that asked for certificate checks; with
    ''' pSoloConScadenza only when its DURC date is known.
    ''' </summary>
    Public Function IsDURCVerificabile(Optional ByVal pSoloConScadenza As Boolean = False) As Boolean
        ' No supplier, or certificate checks off, gives False whatever pSoloConScadenza is.
        If Not AssignedAndSet(Me.LinkFornitore) OrElse Not Me.VerificaCertificati Then Return False
        ' With pSoloConScadenza True, a supplier with VerificaCertificati on but DataDURC left at
        ' Date.MinValue gives False; any real date gives True.
        If pSoloConScadenza Then Return Me.DataDURC <> Date.MinValue
        Return True
    End Function

    ''' <summary>The supplier-payment exception of the condominium and supplier, if any is in force today.</summary>
    Public ReadOnly Property LinkEccezione As CEccezione
        Get
            If Not fEccezioneLetta Then
                fEccezioneLetta = True
                Dim lCondominio As CCondominio = Nothing
                If AssignedAndSet(Me.LinkEsercizio) Then lCondominio = Me.LinkEsercizio.LinkCondominio
                ' Today.Date is the day of the first read, since the result is cached. lCondominio
                ' is Nothing when no exercise is linked, and LinkFornitore may be Nothing; both
                ' are passed as they are.
                Dim lColl As CPerCollection = FunzioniEStampeBralaTix.MainGestoreEccezioni.GetEccezioni(eEccezioniTipo.PagamentoFornitore, Today.Date, lCondominio, Me.LinkFornitore)
                ' When several exceptions come back, only the first in the collection's order is
                ' kept.
                If lColl.Count > 0 Then fEccezione = lColl(0)
            End If
            Return fEccezione
        End Get
    End Property

    ''' <summary>The number of the account the invoice is to be paid into.</summary>
    Public Sub CalcolaNumeroContoCorrenteFattura(ByRef Sender As Object)
        ' Cleared first so that every early exit leaves an empty string.
        Sender = ""
        If Not AssignedAndSet(Me.LinkRegistrazioneContabile) Then Exit Sub
        Dim lFattura As CFattura = Me.LinkRegistrazioneContabile.GetFatturaCollegata()
        If AssignedAndSet(lFattura) AndAlso AssignedAndSet(lFattura.LinkContoCorrente) AndAlso AssignedAndSet(lFattura.LinkContoCorrente.LinkConto) Then Sender = lFattura.LinkContoCorrente.LinkConto.Numero
    End Sub

    Public Sub CalcolaNominativo(ByRef Sender As Object)
        ' The display name is the stored Ragione_Sociale, not read from LinkFornitore.
        Sender = Me.getCampo("Ragione_Sociale").AsString
    End Sub

    Public Sub CalcolaTipoNumeroFattura(ByRef Sender As Object)
        ' Joins the invoice type and number with " n. " between them.
        Sender = Txt_ConcatenaStringa(Me.getCampo("Fattura_Tipo").AsString, Me.getCampo("Fattura_Numero").AsString, " n. ")
    End Sub

    Public Sub CalcolaDataFattura(ByRef Sender As Object)
        Dim lData As Date = Me.getCampo("Fattura_Data").AsDateTime
        ' An unset invoice date shows as empty text rather than as a formatted minimum date.
        If lData = Date.MinValue Then Sender = "" Else Sender = FormattaData(lData, eTipoFormatoData.eTFD_Italiano)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Name and entry description joined by " - ", then " - " and the formatted Saldo are
        ' always appended, even when both texts are empty.
        Return Txt_ConcatenaStringa(Me.getCampo("Ragione_Sociale").AsString, Me.Registrazione_Descrizione, " - ") & " - " & FormattaValuta(Me.Saldo, True)
    End Function
End Class
