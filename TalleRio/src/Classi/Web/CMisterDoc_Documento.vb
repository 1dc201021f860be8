''' <summary>
''' Un documento prodotto per una richiesta MisterDoc, come riga "03" dei dati del sito:
''' 03|id documento|nome del file|data|descrizione. Nuovo = non ancora in archivio.
''' </summary>
Public Class CMisterDoc_Documento
    Inherits CVirtualElement

    ''' <summary>
    ''' A plain in-memory flag rather than one of the fields declared in the constructor, so it
    ''' starts False on every new instance and is only changed by callers.
    ''' </summary>
    Public Property Nuovo As Boolean = False

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Documento MisterDoc"
        ' Nome_File is flagged as the descriptive field. Descrizione is declared with length -1,
        ' while the other text fields have fixed lengths.
        ElencoCampi.CreaEAggiungiCampo("Id_Web", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Nome_File", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Property IdWeb As String
        Get
            Return getCampo("Id_Web").AsString
        End Get
        Set(value As String)
            getCampo("Id_Web").AsString = value
        End Set
    End Property

    Public Property NomeFile As String
        Get
            Return getCampo("Nome_File").AsString
        End Get
        Set(value As String)
            getCampo("Nome_File").AsString = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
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

    ''' <summary>
    ''' pDati is an already split "03" row. Index 0, the record type, is never read. Index 1 is read
    ''' unconditionally, so the array needs at least two items. The later columns are optional and a
    ''' short row leaves those fields untouched: {"03","A1","f.pdf"} sets only IdWeb and NomeFile.
    ''' </summary>
    Public Sub InizializzaDaRigaTestoOnline(pDati As String())
        IdWeb = pDati(1)
        If pDati.Length > 2 Then NomeFile = pDati(2)
        If pDati.Length > 3 Then Data = CSV_LeggiCampoData(pDati(3))
        If pDati.Length > 4 Then Descrizione = pDati(4)
    End Sub

    ''' <summary>
    ''' Joins file name and description with " - ", for example "f.pdf - Visura".
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(NomeFile, Descrizione, " - ", False)
    End Function

End Class
