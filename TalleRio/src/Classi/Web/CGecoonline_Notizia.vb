''' <summary>
''' Una notizia da pubblicare sul sito condominiale: data, titolo, testo e chi può vederla.
''' Tabella GecoonlineNotizie.
''' </summary>
Public Class CGecoonline_Notizia
    Inherits CPerElement

    ''' <summary>
    ''' Filled only by the ElencoDettagli.Carica call in the Diritti getter. It holds the rights
    ''' that DoLoadDetails registers for this news item.
    ''' </summary>
    Private mDiritti As CPerDetails

    Public Sub New()
        MyBase.New()
        ' The sequence name is built from the table name, so it reads SeqGecoonlineNotizie.
        ' Renaming the table also changes the sequence used.
        NomeTabella = "GecoonlineNotizie"
        DescrizioneTabella = "Notizie del sito condominiale"
        NomeSingolo = "Notizia del sito condominiale"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Today.Date, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Titolo", PerFieldType.ftString, 255, False, False, "", Nothing, "", Nothing, "").CampoDescrittivo = True
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Id_Web", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vJoins As New CPerListaJoins
        ' Rights rows are matched by their Id_Oggetto against this item's Id field. They are
        ' registered as CDiritto details, the type that the Diritti getter asks ElencoDettagli
        ' for.
        vJoins.Add(New CPerJoin("Id_Oggetto", getCampo("Id")))
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CDiritto), vJoins, "Diritti")
    End Sub

    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property Titolo As String
        Get
            Return getCampo("Titolo").AsString
        End Get
        Set(value As String)
            getCampo("Titolo").AsString = value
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

    ''' <summary>Chi può vedere la notizia sul sito.</summary>
    Public ReadOnly Property Diritti As CPerDetails
        Get
            ' Each read of Diritti goes through ElencoDettagli.Carica before mDiritti is returned,
            ' so the rights are loaded here on access rather than when the news item is built.
            ElencoDettagli.Carica(mDiritti, GetType(CDiritto), True)
            Return mDiritti
        End Get
    End Property

End Class
