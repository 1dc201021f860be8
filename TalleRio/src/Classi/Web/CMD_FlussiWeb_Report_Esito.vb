''' <summary>
''' L'esito di un invio di un flusso per un destinatario: canale, a chi, codice dell'invio, stato
''' e messaggio del servizio. Tabella MultidialogoEsiti.
''' </summary>
Public Class CMD_FlussiWeb_Report_Esito
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        ' NomeSequence is derived from the table name, so it becomes "SeqMultidialogoEsiti".
        ' Renaming the table also renames the sequence.
        NomeTabella = "MultidialogoEsiti"
        DescrizioneTabella = "Multidialogo - esiti degli invii"
        NomeSingolo = "Postalizzazione - esito"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            ' These fields link to the flow, the anagrafica and the send type. The send type is
            ' taken from the "MD_Tipo_Flusso" catalog.
            .CreaEAggiungiCampoLinker("Id_Multidialogo_Flusso", PerFieldType.ftInteger, GetType(CMultidialogo_Flusso), "", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Anagrafica", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Invio", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo invio", 0, True, False, 0, "MD_Tipo_Flusso", Nothing)
            ' Inviare_A and Messaggio are declared with length -1, while Send_Code and Stato have
            ' 255. Inviare_A is the only field marked as descriptive.
            .CreaEAggiungiCampo("Inviare_A", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
            .CreaEAggiungiCampo("Send_Code", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Stato", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Messaggio", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            ' The date field has no default value, unlike the text fields, which default to "".
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
        End With
    End Sub

    ''' <summary>
    ''' Every property reaches its field by name through getCampo. Renaming a field in the
    ''' constructor means changing the same string here.
    ''' </summary>
    Public Property LinkFlusso As CMultidialogo_Flusso
        Get
            Return DirectCast(getCampo("Id_Multidialogo_Flusso"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMultidialogo_Flusso)
            DirectCast(getCampo("Id_Multidialogo_Flusso"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoInvio As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Invio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Invio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property InviareA As String
        Get
            Return getCampo("Inviare_A").AsString
        End Get
        Set(value As String)
            getCampo("Inviare_A").AsString = value
        End Set
    End Property

    Public Property SendCode As String
        Get
            Return getCampo("Send_Code").AsString
        End Get
        Set(value As String)
            getCampo("Send_Code").AsString = value
        End Set
    End Property

    Public Property Stato As String
        Get
            Return getCampo("Stato").AsString
        End Get
        Set(value As String)
            getCampo("Stato").AsString = value
        End Set
    End Property

    Public Property Messaggio As String
        Get
            Return getCampo("Messaggio").AsString
        End Get
        Set(value As String)
            getCampo("Messaggio").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Read and written with AsDateTime, the only date accessor in the class.
    ''' </summary>
    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

End Class
