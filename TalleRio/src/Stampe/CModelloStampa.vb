''' <summary>
''' Un modello di stampa: un testo (RTF) con campi unione, oppure un modulo personalizzato con le
''' dimensioni della pagina (in centimetri), il numero di righe e l'orientamento; il tipo di
''' impaginazione lo lega a una categoria (catalogo TipiImpaginazione / TipiImpaginazioneTesto).
''' </summary>
Public Class CModelloStampa
    Inherits CPerElement

    ''' <summary>
    ''' Sets the table metadata. The sequence name comes from the table name, so it reads
    ''' "SeqModelloModuli".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "ModelloModuli"
        DescrizioneTabella = "Modelli di stampa"
        NomeSingolo = "Modello di stampa"
        NomeSequence = "Seq" & NomeTabella

        ' The model name, up to 250 characters, is marked as the descriptive field, so it is the
        ' one used to recognise the record.
        ElencoCampi.CreaEAggiungiCampo("Nome_Modello", PerFieldType.ftString, 250, False, True, "", Nothing, "Nome", Nothing, "").CampoDescrittivo = True
        ' The layout type links to a CCatalogo entry. The extra arguments point it at the
        ' "TipiImpaginazione" catalogue.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Impaginazione", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, "TipiImpaginazione", "")
        ' The flag is stored as one character. The default "N" makes a new model a custom form,
        ' not an RTF text.
        ElencoCampi.CreaEAggiungiCampo("Editor_Testo", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "Modello di testo", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Testo_RTF", PerFieldType.ftRtf, -1, False, True, "", Nothing, "Testo", Nothing, "")
        ' The page size defaults to 21 × 29.7 cm, an A4 page in portrait, matching the "S" default
        ' of Orientamento_Verticale.
        ElencoCampi.CreaEAggiungiCampo("Larghezza", PerFieldType.ftDouble, 0, False, True, 21, Nothing, "Larghezza (cm)", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Altezza", PerFieldType.ftDouble, 0, False, True, 29.7, Nothing, "Altezza (cm)", Nothing, "")
        ' A new model prints one row per page until changed.
        ElencoCampi.CreaEAggiungiCampo("Numero_Righe", PerFieldType.ftInteger, 0, False, True, 1, Nothing, "Numero di righe", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Orientamento_Verticale", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "Orientamento verticale", Nothing, "")
    End Sub

    Public Property Nome As String
        Get
            Return getCampo("Nome_Modello").AsString
        End Get
        Set(value As String)
            getCampo("Nome_Modello").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes go through the link field, so assigning a CCatalogo sets the stored
    ''' Id_Tipo_Impaginazione.
    ''' </summary>
    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Impaginazione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Impaginazione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Decides which fields matter: TestoRTF when True, the page size, rows and orientation when
    ''' False.
    ''' </summary>
    Public Property EditorTesto As Boolean
        Get
            Return getCampo("Editor_Testo").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Editor_Testo").AsBoolean = value
        End Set
    End Property

    Public Property TestoRTF As String
        Get
            Return getCampo("Testo_RTF").AsString
        End Get
        Set(value As String)
            getCampo("Testo_RTF").AsString = value
        End Set
    End Property

    ''' <summary>Larghezza della pagina in centimetri.</summary>
    Public Property Larghezza As Double
        Get
            Return getCampo("Larghezza").AsDouble
        End Get
        Set(value As Double)
            getCampo("Larghezza").AsDouble = value
        End Set
    End Property

    ''' <summary>Altezza della pagina in centimetri.</summary>
    Public Property Altezza As Double
        Get
            Return getCampo("Altezza").AsDouble
        End Get
        Set(value As Double)
            getCampo("Altezza").AsDouble = value
        End Set
    End Property

    Public Property NumeroRighe As Integer
        Get
            Return getCampo("Numero_Righe").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Numero_Righe").AsInteger = value
        End Set
    End Property

    Public Property OrientamentoVerticale As Boolean
        Get
            Return getCampo("Orientamento_Verticale").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Orientamento_Verticale").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' The short description is the model name alone, so two models with the same name cannot be
    ''' told apart from it.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Nome
    End Function

End Class
