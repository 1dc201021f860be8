''' <summary>
''' Una fattura di un flusso di fatture di utenze (una riga del file): condominio, utenza (codice flusso e contatore), documento, periodo di fornitura, importi, scadenza, allegato PDF, regola di ripartizione e la registrazione di spesa creata.
''' </summary>
Public Class CFlussoFatture_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' Registers the stored fields and their defaults: links default to 0, dates to null, amounts
    ''' to 0, Stato to 0 and AbilitaPagamento to "N". Every property below reads and writes one of
    ''' these fields by the exact name given here, so renaming a field means changing both places.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Link to the parent flow. GetTagFatturaPerAllegato and CreaSpesaConsuntiva take the
        ' supplier from the flow's LinkFornitore.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Flusso", PerFieldType.ftInteger, GetType(CFlussoFatture), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Contatore", PerFieldType.ftInteger, GetType(CContatore), "", 0, True)
        ' The distribution rule supplies both the financial year and the detail rows, with
        ' sub-chapters and quotas, that CreaSpesaConsuntiva splits the amount over.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Regola_Ripartizione", PerFieldType.ftInteger, GetType(CRegolaDiRipartizione), "", 0, True)
        ' Account for the payment. Without it, CreaSpesaConsuntiva adds no payment even when
        ' AbilitaPagamento is set.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Ponte_Esercizio_Conto", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "", 0, True)
        ' Filled in by CreaSpesaConsuntiva. While it is set, DatoElaborabile returns False.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "", 0, True)
        ' Catalog link limited to the "TipiFattura" catalog. CreaSpesaConsuntiva copies it into
        ' the invoice type.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Documento", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "TipiFattura")
        ElencoCampi.CreaEAggiungiCampo("Stato", PerFieldType.ftInteger, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Codice_Fiscale_Condominio", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Nome_Condominio", PerFieldType.ftString, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_Flusso", PerFieldType.ftString, 100, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Numero_Documento", PerFieldType.ftString, 50, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Documento", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Data_Scadenza", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Fornitura_Dal", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Fornitura_Al", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Importo_Imponibile", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo_Non_Imponibile", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo_Iva", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo_Ritenuta_Acconto", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo_Ritenuta_Previdenziale", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo_Netto", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo_Totale", PerFieldType.ftCurrency, 0, False, True, 0)
        ' Stored as a one-character string flag with default "N", and read as a Boolean through
        ' AsBoolean.
        ElencoCampi.CreaEAggiungiCampo("Abilita_Pagamento", PerFieldType.ftStrBool, 1, False, True, "N")
        ElencoCampi.CreaEAggiungiCampo("Percorso_Allegato", PerFieldType.ftString, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Gruppo", PerFieldType.ftString, -1, False, True, "")
    End Sub

    Public Property LinkFlusso As CFlussoFatture
        Get
            Return getCampo("Id_Flusso").LinkedElement
        End Get
        Set(value As CFlussoFatture)
            getCampo("Id_Flusso").LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return getCampo("Id_Condominio").LinkedElement
        End Get
        Set(value As CCondominio)
            getCampo("Id_Condominio").LinkedElement = value
        End Set
    End Property

    Public Property LinkContatore As CContatore
        Get
            Return getCampo("Id_Contatore").LinkedElement
        End Get
        Set(value As CContatore)
            getCampo("Id_Contatore").LinkedElement = value
        End Set
    End Property

    Public Property LinkRegolaRiparizione As CRegolaDiRipartizione
        Get
            Return getCampo("Id_Regola_Ripartizione").LinkedElement
        End Get
        Set(value As CRegolaDiRipartizione)
            getCampo("Id_Regola_Ripartizione").LinkedElement = value
        End Set
    End Property

    Public Property LinkPonteEsercizioConto As CPonteEsercizioConto
        Get
            Return getCampo("Id_Ponte_Esercizio_Conto").LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            getCampo("Id_Ponte_Esercizio_Conto").LinkedElement = value
        End Set
    End Property

    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return getCampo("Id_Registrazione_Contabile").LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            getCampo("Id_Registrazione_Contabile").LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoDocumento As CCatalogo
        Get
            Return getCampo("Id_Tipo_Documento").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Tipo_Documento").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as an integer. CType does not validate the number, so a value with no matching member
    ''' comes back as an undefined enum value rather than an error.
    ''' </summary>
    Public Property Stato As eFlussoFatture_Stato
        Get
            Return CType(getCampo("Stato").AsInteger, eFlussoFatture_Stato)
        End Get
        Set(value As eFlussoFatture_Stato)
            getCampo("Stato").AsInteger = CInt(value)
        End Set
    End Property

    Public Property CodiceFiscaleCondominio As String
        Get
            Return getCampo("Codice_Fiscale_Condominio").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Fiscale_Condominio").AsString = value
        End Set
    End Property

    Public Property NomeCondominio As String
        Get
            Return getCampo("Nome_Condominio").AsString
        End Get
        Set(value As String)
            getCampo("Nome_Condominio").AsString = value
        End Set
    End Property

    Public Property CodiceFlusso As String
        Get
            Return getCampo("Codice_Flusso").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Flusso").AsString = value
        End Set
    End Property

    Public Property NumeroDocumento As String
        Get
            Return getCampo("Numero_Documento").AsString
        End Get
        Set(value As String)
            getCampo("Numero_Documento").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' CreaSpesaConsuntiva treats Date.MinValue as "no date" and uses today for the registration
    ''' instead.
    ''' </summary>
    Public Property DataDocumento As Date
        Get
            Return getCampo("Data_Documento").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Documento").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Date.MinValue here moves the payment to the registration date.
    ''' </summary>
    Public Property DataScadenza As Date
        Get
            Return getCampo("Data_Scadenza").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Scadenza").AsDateTime = value
        End Set
    End Property

    Public Property FornituraDal As Date
        Get
            Return getCampo("Fornitura_Dal").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Fornitura_Dal").AsDateTime = value
        End Set
    End Property

    Public Property FornituraAl As Date
        Get
            Return getCampo("Fornitura_Al").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Fornitura_Al").AsDateTime = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property ImportoImponibile As Decimal
        Get
            Return getCampo("Importo_Imponibile").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Imponibile").AsCurrency = value
        End Set
    End Property

    Public Property ImportoNonImponibile As Decimal
        Get
            Return getCampo("Importo_Non_Imponibile").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Non_Imponibile").AsCurrency = value
        End Set
    End Property

    Public Property ImportoIva As Decimal
        Get
            Return getCampo("Importo_Iva").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Iva").AsCurrency = value
        End Set
    End Property

    Public Property ImportoRitenutaAcconto As Decimal
        Get
            Return getCampo("Importo_Ritenuta_Acconto").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Ritenuta_Acconto").AsCurrency = value
        End Set
    End Property

    Public Property ImportoRitenutaPrevidenziale As Decimal
        Get
            Return getCampo("Importo_Ritenuta_Previdenziale").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Ritenuta_Previdenziale").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' Netto plus the withholding (ritenuta d'acconto) forms the amount that is split over the rule
    ''' rows. Netto alone is the payment amount.
    ''' </summary>
    Public Property ImportoNetto As Decimal
        Get
            Return getCampo("Importo_Netto").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Netto").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' Used as the amount to split only when Netto plus the withholding comes to zero.
    ''' </summary>
    Public Property ImportoTotale As Decimal
        Get
            Return getCampo("Importo_Totale").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Totale").AsCurrency = value
        End Set
    End Property

    Public Property AbilitaPagamento As Boolean
        Get
            Return getCampo("Abilita_Pagamento").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Abilita_Pagamento").AsBoolean = value
        End Set
    End Property

    Public Property PercorsoAllegato As String
        Get
            Return getCampo("Percorso_Allegato").AsString
        End Get
        Set(value As String)
            getCampo("Percorso_Allegato").AsString = value
        End Set
    End Property

    Public Property Gruppo As String
        Get
            Return getCampo("Gruppo").AsString
        End Get
        Set(value As String)
            getCampo("Gruppo").AsString = value
        End Set
    End Property

    ''' <summary>True se la fattura si può registrare: senza errori e non ancora registrata.</summary>
    Public Function DatoElaborabile() As Boolean
        ' Once CreaSpesaConsuntiva has linked a registration, this turns False even when Stato has
        ' no error, so one row is not registered twice.
        Return Stato = eFlussoFatture_Stato.NessunErrore AndAlso Not AssignedAndSet(LinkRegistrazioneContabile)
    End Function

    ''' <summary>Il riferimento del documento scritto nell'allegato: id fornitore, numero e data.</summary>
    Public Function GetTagFatturaPerAllegato() As String
        ' Falls back to 0 when the flow or its supplier is missing, so a tag is always built. For
        ' supplier 12 and number "A5", the tag starts "12_A5_" and ends with the document date in
        ' the short format without symbols.
        Dim vIdFornitore As Integer = 0
        If AssignedAndSet(LinkFlusso) AndAlso AssignedAndSet(LinkFlusso.LinkFornitore) Then vIdFornitore = LinkFlusso.LinkFornitore.Id
        Return CStr(vIdFornitore) & "_" & NumeroDocumento & "_" & FormattaData(DataDocumento, eTipoFormatoData.eFTD_CortaNoSimboli)
    End Function

    ''' <summary>
    ''' Prepara (senza salvarla) la registrazione di spesa a consuntivo della fattura nell'esercizio della regola di
    ''' ripartizione: righe sulle voci della regola in proporzione alle loro quote (il resto dell'arrotondamento
    ''' sull'ultima), la fattura del fornitore del flusso con i suoi importi e, se il pagamento è abilitato e c'è il
    ''' conto, il pagamento alla scadenza. False se manca la regola, il suo esercizio o le sue voci.
    ''' </summary>
    Public Function CreaSpesaConsuntiva() As Boolean
        Dim vRegola As CRegolaDiRipartizione = LinkRegolaRiparizione
        ' Returns before any registration is touched, so a refused call leaves
        ' LinkRegistrazioneContabile as it was.
        If Not AssignedAndSet(vRegola) OrElse Not AssignedAndSet(vRegola.LinkEsercizio) Then Return False
        Dim vRighe As New List(Of CRegolaDiRipartizione_Dettaglio)
        Dim vTotQuote As Double = 0
        ' Only the rule's valid detail rows take part. Their quotas are summed as a Double to give
        ' the divisor for the split.
        Dim vDettagliRegola As CPerDetails = vRegola.ElencoDettagli.TrovaDalNome("Dettagli")
        If vDettagliRegola Is Nothing Then Return False
        For Each vRiga As CRegolaDiRipartizione_Dettaglio In vDettagliRegola.Validi(True)
            vRighe.Add(vRiga)
            vTotQuote += vRiga.Quota
        Next
        ' A zero total would divide by zero in the split below, so it is refused in the same way
        ' as a rule with no rows.
        If vRighe.Count = 0 OrElse vTotQuote = 0 Then Return False

        ' Reuses an already linked registration, so repeating the call updates it instead of
        ' creating a second one. The header fields are overwritten each time.
        Dim vReg As CRegistrazioneContabile = LinkRegistrazioneContabile
        If Not AssignedAndSet(vReg) Then vReg = New CRegistrazioneContabile
        vReg.LinkEsercizio = vRegola.LinkEsercizio
        ' Looks the type up in the global "TipiRegistrazione" collection, matching the "Valore"
        ' field against the final-balance enum's integer written as a string.
        vReg.LinkTipo = CType(MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)), False, "", False, ""), CCatalogo)
        vReg.Data = If(DataDocumento = Date.MinValue, Today, DataDocumento)
        vReg.Descrizione = Descrizione

        ' The registration may be an existing one, so its current rows go through InvalidaTutti
        ' before the new rule rows are appended.
        vReg.Dettagli.InvalidaTutti()
        ' Example: Netto 80 and a withholding of 20 give 100. With three rows of quota 1, the
        ' first two rows get Math.Round(100 * 1/3, 2) = 33.33 each, and the last gets 100 - 66.66
        ' = 33.34. The rows always sum exactly to the amount.
        Dim vImporto As Decimal = ImportoNetto + ImportoRitenutaAcconto
        If vImporto = 0 Then vImporto = ImportoTotale
        Dim vAssegnato As Decimal = 0
        For i As Integer = 0 To vRighe.Count - 1
            Dim vDett As CRegistrazioneContabile_Dettaglio = CType(vReg.Dettagli.AggiungiNuovo(), CRegistrazioneContabile_Dettaglio)
            vDett.LinkSottocapitolo = vRighe(i).LinkSottocapitolo
            ' The rule row's own description takes priority. The invoice description is used only
            ' when the row's description is empty.
            vDett.Descrizione = If(vRighe(i).Descrizione <> "", vRighe(i).Descrizione, Descrizione)
            ' The last row takes the remainder instead of a rounded share, which absorbs every
            ' rounding difference from the earlier rows.
            If i = vRighe.Count - 1 Then
                vDett.Importo = vImporto - vAssegnato
            Else
                ' Math.Round on a Decimal with no mode given rounds halves to the even digit, so
                ' 0.125 becomes 0.12.
                vDett.Importo = Math.Round(vImporto * CDec(vRighe(i).Quota / vTotQuote), 2)
                vAssegnato += vDett.Importo
            End If
        Next

        ' Reuses the invoice already attached to the registration, or adds one, so the amounts
        ' below replace earlier values rather than duplicating them.
        Dim vFatt As CFattura = vReg.GetFatturaCollegata()
        If Not AssignedAndSet(vFatt) Then vFatt = CType(vReg.Fatture.AggiungiNuovo(), CFattura)
        ' The supplier comes from the parent flow. Without a flow, the invoice keeps whatever
        ' counterparty it already has.
        If AssignedAndSet(LinkFlusso) Then vFatt.LinkAnagrafica = LinkFlusso.LinkFornitore
        vFatt.LinkTipoFattura = LinkTipoDocumento
        vFatt.Numero = NumeroDocumento
        vFatt.Data = DataDocumento
        vFatt.Imponibile = ImportoImponibile
        vFatt.ImportoNonImponibile = ImportoNonImponibile
        vFatt.IVA = ImportoIva
        vFatt.RitenutaAcconto = ImportoRitenutaAcconto
        vFatt.RitenutaPrevidenziale = ImportoRitenutaPrevidenziale
        vFatt.Netto = ImportoNetto
        vFatt.Totale = ImportoTotale

        ' The Count = 0 test stops a repeated call from adding a second payment. An existing
        ' payment is left exactly as it is.
        If AbilitaPagamento AndAlso AssignedAndSet(LinkPonteEsercizioConto) AndAlso vReg.Pagamenti.Count = 0 Then
            Dim vPag As CRegistrazioneContabile_Pagamento = CType(vReg.Pagamenti.AggiungiNuovo(), CRegistrazioneContabile_Pagamento)
            ' The payment is for ImportoNetto, not for the split amount, and falls due on
            ' DataScadenza or, when that is missing, on the registration date.
            vPag.InizializzaDaRegistrazioneContabile(vReg, Nothing, Nothing, LinkPonteEsercizioConto, If(DataScadenza = Date.MinValue, vReg.Data, DataScadenza), ImportoNetto)
        End If
        ' Computed only after the rows, the invoice and the payment are in place, so the total
        ' reflects all of them.
        vReg.Importo = vReg.GetImporto()
        ' Linking the registration here is what makes DatoElaborabile return False from now on.
        LinkRegistrazioneContabile = vReg
        Return True
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Joins the condominium name, the flow code and the document number, in that order, with "
        ' - " as the separator.
        Return Txt_ConcatenaStringa(Txt_ConcatenaStringa(NomeCondominio, CodiceFlusso, " - "), NumeroDocumento, " - ")
    End Function

End Class
