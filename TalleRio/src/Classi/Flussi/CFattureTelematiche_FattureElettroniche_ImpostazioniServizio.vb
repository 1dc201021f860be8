''' <summary>
''' Le impostazioni del servizio fatture elettroniche: servizi attivi (SDI, Agenzia delle Entrate, TMAX), PDF di cortesia, decodifica, descrizioni, documenti registrati senza XML, invio al sito, blocchi di scaricamento e indirizzo del servizio.
''' </summary>
Public Class CFattureTelematiche_FattureElettroniche_ImpostazioniServizio
    Inherits CFlussi_Impostazioni

    ''' <summary>
    ''' Every setting is declared with its default before CaricaImpostazioni runs, so stored values
    ''' load into existing fields. Unlike the per-computer settings class, this class does not
    ''' override GetValoreChiave, so its key is not the machine name.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni servizio fatture elettroniche"
        DescrizioneTabella = "Impostazioni servizio fatture elettroniche"
        ' The three service switches start off, so no service is active until one is turned on and
        ' saved.
        ElencoCampi.CreaEAggiungiCampo("Attiva_Servizio_ADE", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Attiva_Servizio_DALRINIX", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Attiva_Servizio_TMAX", PerFieldType.ftBoolean, 1, False, True, False)
        ' Courtesy PDF creation is the only boolean setting that defaults to True.
        ElencoCampi.CreaEAggiungiCampo("Crea_PDF_Cortesia", PerFieldType.ftBoolean, 1, False, True, True)
        ElencoCampi.CreaEAggiungiCampo("Decodifica_Su_Server", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Descrizione_Da_Causale", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Documenti_Registrati_Senza_XML", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Mostra_Scarico_Cumulativo", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Non_Inviare_XML_Sul_Sito", PerFieldType.ftBoolean, 1, False, True, False)
        ' This defaults to 50 downloads and is stored as an integer. Nothing here checks it
        ' against zero or a negative count.
        ElencoCampi.CreaEAggiungiCampo("Numero_Download_XML", PerFieldType.ftInteger, 0, False, True, 50)
        ElencoCampi.CreaEAggiungiCampo("PDF_Cortesia_Vecchio_Formato", PerFieldType.ftBoolean, 1, False, True, False)
        ' The default points at the local machine until a real service address is stored.
        ElencoCampi.CreaEAggiungiCampo("URL_IAF", PerFieldType.ftString, 250, False, True, "http://127.0.0.1")
        CaricaImpostazioni()
    End Sub

    ''' <summary>
    ''' The value is read from and written to the Attiva_Servizio_ADE field with no extra logic, so
    ''' callers see exactly what is stored.
    ''' </summary>
    Public Property Attiva_ServizioADE As Boolean
        Get
            Return getCampo("Attiva_Servizio_ADE").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attiva_Servizio_ADE").AsBoolean = value
        End Set
    End Property

    Public Property Attiva_ServizioDALRINIX As Boolean
        Get
            Return getCampo("Attiva_Servizio_DALRINIX").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attiva_Servizio_DALRINIX").AsBoolean = value
        End Set
    End Property

    Public Property Attiva_ServizioTMAX As Boolean
        Get
            Return getCampo("Attiva_Servizio_TMAX").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attiva_Servizio_TMAX").AsBoolean = value
        End Set
    End Property

    Public Property CreaPDFCortesia As Boolean
        Get
            Return getCampo("Crea_PDF_Cortesia").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Crea_PDF_Cortesia").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' This defaults to False, so decoding stays on the client side unless the option is enabled.
    ''' </summary>
    Public Property DecodificaSuServer As Boolean
        Get
            Return getCampo("Decodifica_Su_Server").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Decodifica_Su_Server").AsBoolean = value
        End Set
    End Property

    Public Property DescrizioneDaCausale As Boolean
        Get
            Return getCampo("Descrizione_Da_Causale").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Descrizione_Da_Causale").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' This defaults to False, like every other switch except the courtesy PDF one.
    ''' </summary>
    Public Property DocumentiRegistratiSenzaXML As Boolean
        Get
            Return getCampo("Documenti_Registrati_Senza_XML").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Documenti_Registrati_Senza_XML").AsBoolean = value
        End Set
    End Property

    Public Property MostraScaricoCumulativo As Boolean
        Get
            Return getCampo("Mostra_Scarico_Cumulativo").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Mostra_Scarico_Cumulativo").AsBoolean = value
        End Set
    End Property

    Public Property NonInviareXMLSulSito As Boolean
        Get
            Return getCampo("Non_Inviare_XML_Sul_Sito").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Non_Inviare_XML_Sul_Sito").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Changing this value changes only the stored field; nothing in this class limits how it is
    ''' used.
    ''' </summary>
    Public Property NumeroDownloadXML As Integer
        Get
            Return getCampo("Numero_Download_XML").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Numero_Download_XML").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' This is a separate switch from CreaPDFCortesia. Both are stored independently, and this
    ''' class does not check that they are consistent with each other.
    ''' </summary>
    Public Property PDFCortesia_VecchioFormato As Boolean
        Get
            Return getCampo("PDF_Cortesia_Vecchio_Formato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("PDF_Cortesia_Vecchio_Formato").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' The value is kept as a plain string. No check of its format is done here.
    ''' </summary>
    Public Property URL_IAF As String
        Get
            Return getCampo("URL_IAF").AsString
        End Get
        Set(value As String)
            getCampo("URL_IAF").AsString = value
        End Set
    End Property

End Class
