''' <summary>
''' Le impostazioni comuni dell'importazione delle fatture telematiche: conferma dei pagamenti, date di registrazione, descrizioni, allegati, verifica dei documenti e tempo massimo delle richieste.
''' </summary>
Public Class CFattureTelematiche_ImpostazioniGlobali
    Inherits CFlussi_Impostazioni

    ''' <summary>
    ''' Every field is declared with a default value as its last argument, and the fields are added
    ''' before CaricaImpostazioni runs at the end.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The singular name and the table description are given the same text.
        NomeSingolo = "Impostazioni fatture telematiche"
        DescrizioneTabella = "Impostazioni fatture telematiche"
        ' Payment confirmation defaults to True, while the Multidialogo settings declare their own
        ' field with the same name and a default of False.
        ElencoCampi.CreaEAggiungiCampo("Conferma_I_Pagamenti", PerFieldType.ftBoolean, 1, False, True, True)
        ' This field and Conferma_I_Pagamenti are two independent flags, each with its own
        ' default. This one starts as False.
        ElencoCampi.CreaEAggiungiCampo("Conferma_Solo_I_Pagamenti_Scaduti", PerFieldType.ftBoolean, 1, False, True, False)
        ' This date option and Data_Registrazione_Odierna on the next line both default to False,
        ' so neither date choice is active on new settings.
        ElencoCampi.CreaEAggiungiCampo("Data_Registrazione_Come_Data_Pagamento", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Data_Registrazione_Odierna", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Descrizioni_Maiuscole", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Esercizio_Pagamento_Da_Data", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Gecoonline", PerFieldType.ftBoolean, 1, False, True, False)
        ' Importing the attached PDFs is on by default (True), unlike most flags here.
        ElencoCampi.CreaEAggiungiCampo("Importa_PDF", PerFieldType.ftBoolean, 1, False, True, True)
        ' Both id lists are free strings declared with length -1 and an empty default. The
        ' property only reads and writes the raw text, without parsing it.
        ElencoCampi.CreaEAggiungiCampo("Lista_Id_Tipo_Pagamenti_Da_Confermare", PerFieldType.ftString, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Lista_Id_Tipo_Pagamenti_Da_Importare_Sempre", PerFieldType.ftString, -1, False, True, "")
        ' The document check period defaults to 3.
        ElencoCampi.CreaEAggiungiCampo("Mesi_Verifica_Documenti", PerFieldType.ftInteger, 0, False, True, 3)
        ' Hiding invoices that are already posted is on by default (True).
        ElencoCampi.CreaEAggiungiCampo("Nascondi_Contabilizzate", PerFieldType.ftBoolean, 1, False, True, True)
        ElencoCampi.CreaEAggiungiCampo("Non_Creare_Pagamenti", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Seleziona_Regola_Anche_Da_PIVA_O_CF", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Separa_Condomini_In_Report", PerFieldType.ftBoolean, 1, False, True, False)
        ' The request time limit is an integer with a default of 120000.
        ElencoCampi.CreaEAggiungiCampo("Timeout", PerFieldType.ftInteger, 0, False, True, 120000)
        ' Runs only after every field above has been registered, so the load finds each field by
        ' name.
        CaricaImpostazioni()
    End Sub

    ''' <summary>
    ''' Every property reads and writes through getCampo with a literal field name. That string must
    ''' match the name registered in the constructor exactly, because a mismatch is not caught at
    ''' compile time.
    ''' </summary>
    Public Property ConfermaIPagamenti As Boolean
        Get
            Return getCampo("Conferma_I_Pagamenti").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Conferma_I_Pagamenti").AsBoolean = value
        End Set
    End Property

    Public Property ConfermaSoloIPagamentiScaduti As Boolean
        Get
            Return getCampo("Conferma_Solo_I_Pagamenti_Scaduti").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Conferma_Solo_I_Pagamenti_Scaduti").AsBoolean = value
        End Set
    End Property

    Public Property DataRegistrazioneComeDataPagamento As Boolean
        Get
            Return getCampo("Data_Registrazione_Come_Data_Pagamento").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Data_Registrazione_Come_Data_Pagamento").AsBoolean = value
        End Set
    End Property

    Public Property DataRegistrazioneOdierna As Boolean
        Get
            Return getCampo("Data_Registrazione_Odierna").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Data_Registrazione_Odierna").AsBoolean = value
        End Set
    End Property

    Public Property DescrizioniMaiuscole As Boolean
        Get
            Return getCampo("Descrizioni_Maiuscole").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Descrizioni_Maiuscole").AsBoolean = value
        End Set
    End Property

    Public Property EsercizioPagamentoDaData As Boolean
        Get
            Return getCampo("Esercizio_Pagamento_Da_Data").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Esercizio_Pagamento_Da_Data").AsBoolean = value
        End Set
    End Property

    Public Property Gecoonline As Boolean
        Get
            Return getCampo("Gecoonline").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Gecoonline").AsBoolean = value
        End Set
    End Property

    Public Property ImportaPDF As Boolean
        Get
            Return getCampo("Importa_PDF").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Importa_PDF").AsBoolean = value
        End Set
    End Property

    Public Property ListaIdTipoPagamentiDaConfermare As String
        Get
            Return getCampo("Lista_Id_Tipo_Pagamenti_Da_Confermare").AsString
        End Get
        Set(value As String)
            getCampo("Lista_Id_Tipo_Pagamenti_Da_Confermare").AsString = value
        End Set
    End Property

    Public Property ListaIdTipoPagamentiDaImportareSempre As String
        Get
            Return getCampo("Lista_Id_Tipo_Pagamenti_Da_Importare_Sempre").AsString
        End Get
        Set(value As String)
            getCampo("Lista_Id_Tipo_Pagamenti_Da_Importare_Sempre").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Read and written as an integer. The setter stores any value, including 0 or a negative one,
    ''' with no range check.
    ''' </summary>
    Public Property MesiVerificaDocumenti As Integer
        Get
            Return getCampo("Mesi_Verifica_Documenti").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Mesi_Verifica_Documenti").AsInteger = value
        End Set
    End Property

    Public Property NascondiContabilizzate As Boolean
        Get
            Return getCampo("Nascondi_Contabilizzate").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Nascondi_Contabilizzate").AsBoolean = value
        End Set
    End Property

    Public Property NonCrearePagamenti As Boolean
        Get
            Return getCampo("Non_Creare_Pagamenti").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Non_Creare_Pagamenti").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' The property name is spelled differently from the field name
    ''' Seleziona_Regola_Anche_Da_PIVA_O_CF. Only the quoted field name has to match the
    ''' constructor.
    ''' </summary>
    Public Property SelezionaRegolaAncheaDaPIVAoCF As Boolean
        Get
            Return getCampo("Seleziona_Regola_Anche_Da_PIVA_O_CF").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Seleziona_Regola_Anche_Da_PIVA_O_CF").AsBoolean = value
        End Set
    End Property

    Public Property SeparaCondominiInReport As Boolean
        Get
            Return getCampo("Separa_Condomini_In_Report").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Separa_Condomini_In_Report").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' The setter has no range check, so whatever integer a caller assigns is stored as it is.
    ''' </summary>
    Public Property Timeout As Integer
        Get
            Return getCampo("Timeout").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Timeout").AsInteger = value
        End Set
    End Property

End Class
