''' <summary>
''' Le scelte dello scaricamento dei dati da BancoPosta: amministratore, periodo, documenti da scaricare (rendicontazione RH, modelli 896, lista movimenti e il suo tipo di data), unione dei file, conti da scaricare, cartella di destinazione e l'esito dell'ultimo scaricamento.
''' </summary>
Public Class CFlussiTelematici_ImpostazioniDownloadBancoPosta
    Inherits CFlussi_Impostazioni

    ''' <summary>
    ''' Held only in memory. It is not one of the fields registered in the constructor.
    ''' </summary>
    Private mPontiConti As CPerCollection
    ''' <summary>
    ''' Typed as Object, so any value can be stored and readers must cast it themselves. Like
    ''' PontiConti, it sits outside the registered fields.
    ''' </summary>
    Private mUltimaRispostaDownload As Object

    ''' <summary>
    ''' Registers the stored settings with their defaults. Only the RH download, the active-only
    ''' filter and opening the folder start as True. The two period dates start null and the path
    ''' starts empty.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Scaricamento dati BancoPosta"
        DescrizioneTabella = "Scaricamento dati BancoPosta"
        ' Link to the administrator, kept in the field as an integer id with default 0.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Scarica_RH", PerFieldType.ftBoolean, 1, False, True, True)
        ElencoCampi.CreaEAggiungiCampo("Scarica_896", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Scarica_Lista_Movimenti", PerFieldType.ftBoolean, 1, False, True, False)
        ' A plain integer with default 0. There is no range check here, so any integer is stored
        ' as given.
        ElencoCampi.CreaEAggiungiCampo("Tipo_Data_Lista_Movimenti", PerFieldType.ftInteger, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Merge_RH", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Merge_896", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Solo_Conti_E_Condomini_Attivi", PerFieldType.ftBoolean, 1, False, True, True)
        ElencoCampi.CreaEAggiungiCampo("Apri_Cartella_Dopo_Download", PerFieldType.ftBoolean, 1, False, True, True)
        ElencoCampi.CreaEAggiungiCampo("Path_Download", PerFieldType.ftString, -1, False, True, "")
    End Sub

    ''' <summary>
    ''' Each accessor looks its field up through getCampo by the exact name registered in the
    ''' constructor. Because the name is a string, a misspelling is not caught when compiling.
    ''' </summary>
    Public Property LinkAmministratore As CAmministratore
        Get
            Return getCampo("Id_Amministratore").LinkedElement
        End Get
        Set(value As CAmministratore)
            getCampo("Id_Amministratore").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Start of the period. Like DataFine, it has a null default until it is set.
    ''' </summary>
    Public Property DataInizio As Date
        Get
            Return getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Boolean settings read and written through AsBoolean on fields registered with size 1.
    ''' </summary>
    Public Property ScaricaRH As Boolean
        Get
            Return getCampo("Scarica_RH").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Scarica_RH").AsBoolean = value
        End Set
    End Property

    Public Property Scarica896 As Boolean
        Get
            Return getCampo("Scarica_896").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Scarica_896").AsBoolean = value
        End Set
    End Property

    Public Property ScaricaListaMovimenti As Boolean
        Get
            Return getCampo("Scarica_Lista_Movimenti").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Scarica_Lista_Movimenti").AsBoolean = value
        End Set
    End Property

    Public Property TipoDataListaMovimenti As Integer
        Get
            Return getCampo("Tipo_Data_Lista_Movimenti").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Tipo_Data_Lista_Movimenti").AsInteger = value
        End Set
    End Property

    Public Property MergeRH As Boolean
        Get
            Return getCampo("Merge_RH").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Merge_RH").AsBoolean = value
        End Set
    End Property

    Public Property Merge896 As Boolean
        Get
            Return getCampo("Merge_896").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Merge_896").AsBoolean = value
        End Set
    End Property

    Public Property SoloContiECondominiAttivi As Boolean
        Get
            Return getCampo("Solo_Conti_E_Condomini_Attivi").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Solo_Conti_E_Condomini_Attivi").AsBoolean = value
        End Set
    End Property

    Public Property ApriCartellaDopoDownload As Boolean
        Get
            Return getCampo("Apri_Cartella_Dopo_Download").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Apri_Cartella_Dopo_Download").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in a text field registered with length -1 and an empty default.
    ''' </summary>
    Public Property PathDownload As String
        Get
            Return getCampo("Path_Download").AsString
        End Get
        Set(value As String)
            getCampo("Path_Download").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Assigned and read as a whole collection reference. The class neither creates nor copies it,
    ''' so it stays Nothing until something assigns it.
    ''' </summary>
    Public Property PontiConti As CPerCollection
        Get
            Return mPontiConti
        End Get
        Set(value As CPerCollection)
            mPontiConti = value
        End Set
    End Property

    ''' <summary>
    ''' Whatever was stored last stays here until the next assignment replaces it.
    ''' </summary>
    Public Property UltimaRispostaDownload As Object
        Get
            Return mUltimaRispostaDownload
        End Get
        Set(value As Object)
            mUltimaRispostaDownload = value
        End Set
    End Property

    ''' <summary>Le impostazioni sono per computer (la cartella di destinazione è locale).</summary>
    Public Overrides Function GetValoreChiave() As String
        ' The key is the machine name, so each computer has its own record. A computer that is
        ' renamed looks under its new name.
        Return Environment.MachineName
    End Function

End Class
