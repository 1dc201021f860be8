''' <summary>
''' The payment outcome of one F24 of a flow, as the bank returns it: date, amount and outcome.
''' </summary>
Public Class CEsitoPagamentoF24
    Inherits CPerElement

    ''' <summary>
    ''' Each outcome is a row of table EsitiPagamentoF24, numbered by sequence SeqEsitiPagamentoF24.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "EsitiPagamentoF24"
        DescrizioneTabella = "Esiti di pagamento F24"
        NomeSingolo = "Esito di pagamento F24"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            ' The flow link has no label, so it ties the outcome to the flow it came in without
            ' being shown in the editor.
            .CreaEAggiungiCampoLinker("Id_Flusso", PerFieldType.ftInteger, GetType(CFlussoF24), "", 0, False, False, 0, "", Nothing)
            ' The F24 link is labelled "F24" and identifies which form of the flow this outcome
            ' pays.
            .CreaEAggiungiCampoLinker("Id_F24", PerFieldType.ftInteger, GetType(CF24), "F24", 0, True, False, 0, "", Nothing)
            ' The default is "null", so an outcome read without a date shows whatever FormattaData
            ' gives for an empty date.
            .CreaEAggiungiCampo("Data_Pagamento", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo", Nothing, "")
            ' Stored as a one-character flag with default "N", so a new outcome reads as not paid
            ' until Pagato is set.
            .CreaEAggiungiCampo("Pagato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "Pagato", Nothing, "")
            ' The bank's outcome text, up to 255 characters, labelled "Esito". It has no property
            ' here and is read and written through getCampo("Descrizione").
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "", Nothing, "Esito", Nothing, "")
        End With
    End Sub

    Public Property LinkF24 As CF24
        Get
            Return DirectCast(getCampo("Id_F24"), CPerLinkField).LinkedElement
        End Get
        Set(value As CF24)
            DirectCast(getCampo("Id_F24"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property DataPagamento As Date
        Get
            Return getCampo("Data_Pagamento").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Pagamento").AsDateTime = value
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

    Public Property Pagato As Boolean
        Get
            Return getCampo("Pagato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Pagato").AsBoolean = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' An outcome paid for 120.00 reads as the Italian date, " - ", the formatted amount, then
        ' " - pagato"; with Pagato false the last part is " - non pagato".
        Return FormattaData(DataPagamento, eTipoFormatoData.eTFD_Italiano) & " - " & FormattaValuta(Importo, True) & IIf(Pagato, " - pagato", " - non pagato")
    End Function
End Class
