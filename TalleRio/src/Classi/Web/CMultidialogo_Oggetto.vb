''' <summary>
''' Un oggetto di un gruppo di un flusso di postalizzazione: un file da spedire (Percorso) oppure
''' un testo (SMS). Tabella MultidialogoOggetti.
''' </summary>
Public Class CMultidialogo_Oggetto
    Inherits CPerElement

    ''' <summary>
    ''' Sets the table name, its description, the singular name and the sequence name ("Seq"
    ''' followed by the table name). It then registers the three fields that the properties below
    ''' read and write by exact name, so a field renamed here must also be renamed in its accessor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "MultidialogoOggetti"
        DescrizioneTabella = "Multidialogo - oggetti"
        NomeSingolo = "Postalizzazione - oggetto"
        NomeSequence = "Seq" & NomeTabella

        ' Integer link field that ties this object to its CMultidialogo_OggettiDestinatari group;
        ' GetPercorsoDaSpedire walks through it to reach the flow's folder.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Oggetti_Destinatari", PerFieldType.ftInteger, GetType(CMultidialogo_OggettiDestinatari), "", 0, False, False, 0, "", Nothing)
        ' Percorso is an unbounded string (length -1) and is the descriptive field of the record.
        ElencoCampi.CreaEAggiungiCampo("Percorso", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Testo", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Property LinkOggettiDestinatari As CMultidialogo_OggettiDestinatari
        Get
            ' The DirectCast works only because this field was created with
            ' CreaEAggiungiCampoLinker in the constructor.
            Return DirectCast(getCampo("Id_Oggetti_Destinatari"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMultidialogo_OggettiDestinatari)
            DirectCast(getCampo("Id_Oggetti_Destinatari"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Percorso As String
        Get
            Return getCampo("Percorso").AsString
        End Get
        Set(value As String)
            getCampo("Percorso").AsString = value
        End Set
    End Property

    Public Property Testo As String
        Get
            Return getCampo("Testo").AsString
        End Get
        Set(value As String)
            getCampo("Testo").AsString = value
        End Set
    End Property

    Public ReadOnly Property GetSoloNomeFile As String
        Get
            ' An empty path returns an empty name at once, without calling System.IO.Path.
            If Percorso = "" Then Return ""
            ' Both "\" and "/" become the current system's separator before GetFileName. With "/"
            ' as separator, "C:\Flussi\lettera.pdf" becomes "C:/Flussi/lettera.pdf", which gives
            ' "lettera.pdf".
            Return System.IO.Path.GetFileName(Percorso.Replace("\", System.IO.Path.DirectorySeparatorChar).Replace("/", System.IO.Path.DirectorySeparatorChar))
        End Get
    End Property

    ''' <summary>Dove il file viene copiato per la spedizione: la cartella del flusso nell'archivio.</summary>
    Public ReadOnly Property GetPercorsoDaSpedire As String
        Get
            ' The flow's folder is written with "\": the separators are made this system's ones.
            Return (LinkOggettiDestinatari.LinkFlusso.GetCartellaFilePerInvio & "\" & GetSoloNomeFile).Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Get
    End Property

    Public Function EsisteAncoraSuDisco() As Boolean
        ' AndAlso skips the disk check when the path is empty, so an SMS-only object always gives
        ' False.
        Return Percorso <> "" AndAlso My.Computer.FileSystem.FileExists(Percorso)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' A file object is described by its bare file name; otherwise by its SMS text, which may
        ' itself be empty.
        If Percorso <> "" Then Return GetSoloNomeFile
        Return Testo
    End Function

End Class
