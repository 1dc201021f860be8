''' <summary>
''' Un invio come lo riporta il servizio di postalizzazione: codici, descrizione, date, tipo,
''' stato, importo, fattura e registrazione contabile collegata.
''' </summary>
Public Class CPostalizzazione_FlussiWeb_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' Declares every field of the record. Each property below reads and writes its field through
    ''' getCampo with the same literal name, so a field renamed here must be renamed in its accessor
    ''' too.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' Send_Code and Multi_Send_Code are 255-character strings, both empty by default;
            ' GetSendCodePerRicercaFlusso chooses between them.
            .CreaEAggiungiCampo("Send_Code", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Multi_Send_Code", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
            ' Date fields default to Nothing, which for a VB Date is Date.MinValue; DataInvio
            ' relies on that value to mean "not sent yet".
            .CreaEAggiungiCampo("Data_Creazione", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Invio", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
            ' Type and state are links to CCatalogo entries, each created with its own string
            ' argument, "MD_Tipo_Flusso" and "MD_Stato".
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, "MD_Tipo_Flusso", Nothing)
            .CreaEAggiungiCampoLinker("Id_Stato", PerFieldType.ftInteger, GetType(CCatalogo), "Stato", 0, True, False, 0, "MD_Stato", Nothing)
            ' The three flags are one-unit boolean fields that start as False.
            .CreaEAggiungiCampo("Presenza_Errori", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Is_Price_Confirmed", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Indirect_Payment", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Invoice_Number", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Invoice_Data", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Invoice_Link", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            ' The amount is stored as a currency field with default 0 and is exposed as Decimal
            ' through AsCurrency.
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            ' Optional link to the accounting registration connected to this send.
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione", 0, True, False, 0, "", Nothing)
        End With
    End Sub

    Public Property SendCode As String
        Get
            Return getCampo("Send_Code").AsString
        End Get
        Set(value As String)
            getCampo("Send_Code").AsString = value
        End Set
    End Property

    Public Property MultiSendCode As String
        Get
            Return getCampo("Multi_Send_Code").AsString
        End Get
        Set(value As String)
            getCampo("Multi_Send_Code").AsString = value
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

    Public Property DataCreazione As Date
        Get
            Return getCampo("Data_Creazione").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Creazione").AsDateTime = value
        End Set
    End Property

    ''' <summary>Date.MinValue = non ancora spedito.</summary>
    Public Property DataInvio As Date
        Get
            Return getCampo("Data_Invio").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Invio").AsDateTime = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            ' DirectCast to CPerLinkField holds only for fields created with
            ' CreaEAggiungiCampoLinker. The same pattern serves LinkStato and
            ' LinkRegistrazioneContabile.
            Return DirectCast(getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkStato As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Stato"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Stato"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property PresenzaErrori As Boolean
        Get
            Return getCampo("Presenza_Errori").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Presenza_Errori").AsBoolean = value
        End Set
    End Property

    Public Property IsPriceConfirmed As Boolean
        Get
            Return getCampo("Is_Price_Confirmed").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Is_Price_Confirmed").AsBoolean = value
        End Set
    End Property

    Public Property IndirectPayment As Boolean
        Get
            Return getCampo("Indirect_Payment").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Indirect_Payment").AsBoolean = value
        End Set
    End Property

    Public Property InvoiceNumber As String
        Get
            Return getCampo("Invoice_Number").AsString
        End Get
        Set(value As String)
            getCampo("Invoice_Number").AsString = value
        End Set
    End Property

    Public Property InvoiceData As Date
        Get
            Return getCampo("Invoice_Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Invoice_Data").AsDateTime = value
        End Set
    End Property

    Public Property InvoiceLink As String
        Get
            Return getCampo("Invoice_Link").AsString
        End Get
        Set(value As String)
            getCampo("Invoice_Link").AsString = value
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

    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return DirectCast(getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>Il codice con cui cercare il flusso locale: quello del multinvio se c'è.</summary>
    Public Function GetSendCodePerRicercaFlusso() As String
        ' The multi-send code wins whenever it is non-empty. SendCode "A1" with MultiSendCode "M9"
        ' gives "M9"; with MultiSendCode "" it gives "A1"; with both empty it gives "".
        If MultiSendCode <> "" Then Return MultiSendCode
        Return SendCode
    End Function

    ''' <summary>Il flusso locale che ha generato l'invio, Nothing se non c'è.</summary>
    Public Function GetFlusso() As CMultidialogo_Flusso
        ' Takes the same code that GetSendCodePerRicercaFlusso picks, so sends that belong to one
        ' multi-send look up one shared flow.
        Dim sCodice As String = GetSendCodePerRicercaFlusso()
        ' With neither code set, returns Nothing without calling MainPostalizzazione, so such a
        ' record is never matched to a local flow.
        If sCodice = "" Then Return Nothing
        ' The lookup itself is left to MainPostalizzazione.GetFlusso; its result, possibly
        ' Nothing, is passed back unchanged.
        Return MainPostalizzazione.GetFlusso(sCodice)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Joins the creation date, in Italian format, and the description with " - ". A record
        ' with no creation date formats Date.MinValue, which is what the field holds by default.
        Return Txt_ConcatenaStringa(FormattaData(DataCreazione, eTipoFormatoData.eTFD_Italiano), Descrizione, " - ", False)
    End Function

End Class
