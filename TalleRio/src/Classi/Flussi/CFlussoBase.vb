''' <summary>
''' Base dei flussi di disposizioni creati dal programma (bonifici CBI, F24): descrizione, data di creazione,
''' tipo (IN invio, RIT ritorno, CANC annullamento, ES esiti...), il testo del file e il log.
''' </summary>
Public Class CFlussoBase
    Inherits CPerElement

    Private mLOG As List(Of CMessaggio)

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 250, False, True, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Data_Creazione", PerFieldType.ftDateTime, 0, False, True, Now)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, "TipiFlussiMAV")
        ElencoCampi.CreaEAggiungiCampo("Testo", PerFieldType.ftString, -1, False, True, "")
    End Sub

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

    ''' <summary>Il testo del flusso letto (ritorni, esiti).</summary>
    Public Property Testo As String
        Get
            Return getCampo("Testo").AsString
        End Get
        Set(value As String)
            getCampo("Testo").AsString = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return getCampo("Id_Tipo").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Tipo").LinkedElement = value
        End Set
    End Property

    Public Property LOG As List(Of CMessaggio)
        Get
            If mLOG Is Nothing Then mLOG = New List(Of CMessaggio)
            Return mLOG
        End Get
        Set(value As List(Of CMessaggio))
            mLOG = value
        End Set
    End Property

    ''' <summary>Il testo del file da inviare; ogni tipo di flusso scrive il suo.</summary>
    Public Overridable Function CreaTesto() As String
        Return ""
    End Function

    ''' <summary>Conserva il testo di un flusso ricevuto; False se è vuoto.</summary>
    Public Overridable Function LeggiDati(vString As String) As Boolean
        If String.IsNullOrEmpty(vString) Then Return False
        Testo = vString
        Return True
    End Function

    ''' <summary>La cartella proposta per il file (la cartella Documenti).</summary>
    Public Overridable Function SuggerisciCartella() As String
        Return GetCartellaMyDocument()
    End Function

    ''' <summary>Il nome proposto per il file: data e ora di creazione (aaaammgg_hhmm), tagliato a pLunghezzaMassimaNome.</summary>
    Public Overridable Function SuggerisciNomeFile(Sender As Object, Optional pLunghezzaMassimaNome As Integer = 0) As String
        Dim vData As Date = DataCreazione
        If vData = Date.MinValue Then vData = Now
        Dim vNome As String = vData.ToString("yyyyMMdd_HHmm")
        If pLunghezzaMassimaNome > 0 Then vNome = Txt_Tronca(vNome, pLunghezzaMassimaNome)
        Return vNome
    End Function

    ''' <summary>Rilegge i dati dei campi dalla maschera.</summary>
    Friend Overridable Shadows Function RefreshDati(vSender As Object) As Boolean
        Return MyBase.RefreshDati(vSender)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Descrizione
    End Function

End Class
