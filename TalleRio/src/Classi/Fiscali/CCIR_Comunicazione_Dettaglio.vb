''' <summary>
''' One option of a CIR communication (credit transfer or invoice discount): the unit (land
''' register), the person who exercises it and its amount, the transferee and the date.
''' </summary>
Public Class CCIR_Comunicazione_Dettaglio
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        ' The sequence name is derived from the table name, giving "Seq" followed by
        ' ComunicazioniCIRDettagli.
        NomeTabella = "ComunicazioniCIRDettagli"
        DescrizioneTabella = "CLPC - Dettagli delle comunicazioni CIR"
        NomeSingolo = "CLPC - Dettaglio comunicazione CIR"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            ' Id_CIR ties the detail to its communication; Id_Credito_Ceduto ties it to the credit
            ' transfer record it refers to.
            .CreaEAggiungiCampoLinker("Id_CIR", PerFieldType.ftInteger, GetType(CCIR_Comunicazione), "", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Credito_Ceduto", PerFieldType.ftInteger, GetType(CCLPC_CreditoCeduto), "", 0, True, False, 0, "", Nothing)
            ' The UI_ fields hold the land-register identification of the unit as text: the
            ' identifier may be as long as the database allows, and the other parts up to 10
            ' characters.
            .CreaEAggiungiCampo("UI_Identificativo", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "Unità", Nothing, "")
            .CreaEAggiungiCampo("UI_Sezione", PerFieldType.ftString, 10, False, True, "", Nothing, "Sezione", Nothing, "")
            .CreaEAggiungiCampo("UI_Foglio", PerFieldType.ftString, 10, False, True, "", Nothing, "Foglio", Nothing, "")
            .CreaEAggiungiCampo("UI_Particella", PerFieldType.ftString, 10, False, True, "", Nothing, "Particella", Nothing, "")
            .CreaEAggiungiCampo("UI_Estensione_Particella", PerFieldType.ftString, 10, False, True, "", Nothing, "Estensione particella", Nothing, "")
            .CreaEAggiungiCampo("UI_Subalterno", PerFieldType.ftString, 10, False, True, "", Nothing, "Subalterno", Nothing, "")
            ' Both tax-code fields are 16 characters long, the length of an Italian personal
            ' fiscal code.
            .CreaEAggiungiCampo("Soggetto_CF", PerFieldType.ftString, 16, False, True, "", Nothing, "C.F. soggetto", Nothing, "")
            .CreaEAggiungiCampo("Soggetto_Importo_Opzione", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo opzione", Nothing, "")
            .CreaEAggiungiCampo("Fornitore_CF", PerFieldType.ftString, 16, False, True, "", Nothing, "C.F. cessionario", Nothing, "")
            ' The default "null" leaves a new detail without a transfer date.
            .CreaEAggiungiCampo("Fornitore_Data_Cessione", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data cessione", Nothing, "")
            ' The two catalogue links each take their values from the catalogue whose name is
            ' passed, CLPC_TipoCessioneCredito for the option type and CLPC_TipoCessionario for
            ' the transferee type.
            .CreaEAggiungiCampoLinker("Id_Tipo_Cessione", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo opzione", 0, True, False, 0, "CLPC_TipoCessioneCredito", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Cessionario", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo cessionario", 0, True, False, 0, "CLPC_TipoCessionario", Nothing)
        End With
    End Sub

    ''' <summary>
    ''' Like every property below, this is a wrapper over the field of the same name; the object
    ''' stores nothing of its own.
    ''' </summary>
    Public Property LinkComunicazione As CCIR_Comunicazione
        Get
            Return DirectCast(getCampo("Id_CIR"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCIR_Comunicazione)
            DirectCast(getCampo("Id_CIR"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCreditoCeduto As CCLPC_CreditoCeduto
        Get
            Return DirectCast(getCampo("Id_Credito_Ceduto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCLPC_CreditoCeduto)
            DirectCast(getCampo("Id_Credito_Ceduto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property UI_Identificativo As String
        Get
            Return getCampo("UI_Identificativo").AsString
        End Get
        Set(value As String)
            getCampo("UI_Identificativo").AsString = value
        End Set
    End Property

    Public Property UI_Sezione As String
        Get
            Return getCampo("UI_Sezione").AsString
        End Get
        Set(value As String)
            getCampo("UI_Sezione").AsString = value
        End Set
    End Property

    Public Property UI_Foglio As String
        Get
            Return getCampo("UI_Foglio").AsString
        End Get
        Set(value As String)
            getCampo("UI_Foglio").AsString = value
        End Set
    End Property

    Public Property UI_Particella As String
        Get
            Return getCampo("UI_Particella").AsString
        End Get
        Set(value As String)
            getCampo("UI_Particella").AsString = value
        End Set
    End Property

    Public Property UI_EstensioneParticella As String
        Get
            Return getCampo("UI_Estensione_Particella").AsString
        End Get
        Set(value As String)
            getCampo("UI_Estensione_Particella").AsString = value
        End Set
    End Property

    Public Property UI_Subalterno As String
        Get
            Return getCampo("UI_Subalterno").AsString
        End Get
        Set(value As String)
            getCampo("UI_Subalterno").AsString = value
        End Set
    End Property

    Public Property Soggetto_CF As String
        Get
            Return getCampo("Soggetto_CF").AsString
        End Get
        Set(value As String)
            getCampo("Soggetto_CF").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a currency field with default 0, read and written as Decimal.
    ''' </summary>
    Public Property Soggetto_ImportoOpzione As Decimal
        Get
            Return getCampo("Soggetto_Importo_Opzione").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Soggetto_Importo_Opzione").AsCurrency = value
        End Set
    End Property

    Public Property Fornitore_CF As String
        Get
            Return getCampo("Fornitore_CF").AsString
        End Get
        Set(value As String)
            getCampo("Fornitore_CF").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' A detail saved with the "null" default has no date set here.
    ''' </summary>
    Public Property Fornitore_DataCessione As Date
        Get
            Return getCampo("Fornitore_Data_Cessione").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Fornitore_Data_Cessione").AsDateTime = value
        End Set
    End Property

    Public Property LinkTipoCessione As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Cessione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Cessione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoCessionario As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Cessionario"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Cessionario"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>"CIR of dd/mm/yyyy - option - transferee C.F.", for lists and messages.</summary>
    Public Function GetRiferimento() As String
        ' Starts from "CIR" and appends each part only when it is present, so a detail with no
        ' communication, type or transferee gives just "CIR". With all of them set it reads "CIR
        ' del dd/mm/yyyy - type - C.F. cessionario" followed by the code.
        Dim lRit As String = "CIR"
        ' The communication date is written in the Italian format.
        If AssignedAndSet(LinkComunicazione) Then lRit &= " del " & FormattaData(LinkComunicazione.Data, eTipoFormatoData.eTFD_Italiano)
        If AssignedAndSet(LinkTipoCessione) Then lRit &= " - " & LinkTipoCessione.Descrizione
        ' An empty transferee code adds nothing.
        If Fornitore_CF <> "" Then lRit &= " - C.F. cessionario " & Fornitore_CF
        Return lRit
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The subject's code and the amount are appended unconditionally, so " - C.F. " appears
        ' even when Soggetto_CF is empty.
        Return GetRiferimento() & " - C.F. " & Soggetto_CF & " - " & FormattaValuta(Soggetto_ImportoOpzione, True)
    End Function
End Class
