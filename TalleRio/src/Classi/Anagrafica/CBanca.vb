''' <summary>
''' Una banca (o Poste, cassa, fondo: il tipo viene dal catalogo TipiBanca), con le sue filiali.
''' </summary>
Public Class CBanca
    Inherits CPerElement

    ''' <summary>
    ''' Holds the branch collection once the Filiali property has filled it, and stays Nothing until
    ''' then.
    ''' </summary>
    Private fCollFiliali As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeTabella = "Banche"
        DescrizioneTabella = "Banche"
        NomeSingolo = "Banca"
        NomeSequence = "Seq" & NomeTabella

        ' Codice and ABI are short text fields of 20 and 5 characters, and Nome is the descriptive
        ' field that the short description returns.
        ElencoCampi.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, 250, False, False, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("ABI", PerFieldType.ftString, 5, False, True, "", Nothing, "", Nothing, "")
        ' The type is a link to a catalogue entry limited to the TipiBanca list; CCondominio reads
        ' LinkTipo.Id of an account's bank to decide whether the account counts as a bank or post
        ' account.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, "TipiBanca", "")
    End Sub

    Public Property Codice As String
        Get
            Return getCampo("Codice").AsString
        End Get
        Set(value As String)
            getCampo("Codice").AsString = value
        End Set
    End Property

    Public Property Nome As String
        Get
            Return getCampo("Nome").AsString
        End Get
        Set(value As String)
            getCampo("Nome").AsString = value
        End Set
    End Property

    Public Property ABI As String
        Get
            Return getCampo("ABI").AsString
        End Get
        Set(value As String)
            getCampo("ABI").AsString = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Banca", getCampo("Id")))
        ' The branches are the rows whose Id_Banca equals this bank's Id. They are registered
        ' under the name "Filiali" and ordered by Nome.
        DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CFiliale), vJoins, "Filiali").ListaOrdinamenti.Add("Nome")
    End Sub

    Public ReadOnly Property Filiali As CPerDetails
        Get
            ' Fills fCollFiliali from the CFiliale detail registered in DoLoadDetails, so it must
            ' be read through this property and not through the field.
            ElencoDettagli.Carica(fCollFiliali, GetType(CFiliale))
            Return fCollFiliali
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' From the editor it reads the value currently typed in the Nome control instead of the
        ' stored field, so the caption follows unsaved edits.
        If vFromEditor Then Return CStr(getCampo("Nome").GetControlValueValido)
        Return Nome
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' Nome "Banca Alfa" with ABI "03069" gives "Banca Alfa - ABI 03069". With an empty ABI the
        ' second piece is "", so no "ABI " prefix appears.
        Return Txt_ConcatenaStringa(CreaDescrizioneBreve(vFromEditor), IIf(ABI <> "", "ABI " & ABI, ""), " - ")
    End Function

End Class
