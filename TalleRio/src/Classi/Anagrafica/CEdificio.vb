''' <summary>
''' Un edificio del condominio, con i dati catastali comuni alle sue unità (sezione, foglio, mappale,
''' estensione della particella) e le sue scale.
''' </summary>
Public Class CEdificio
    Inherits CPerElement

    ''' <summary>
    ''' Holds the stairs collection that the Scale property fills through ElencoDettagli.Carica; the
    ''' constructor does not set it.
    ''' </summary>
    Private fCollScale As CPerDetails

    ''' <summary>
    ''' Sets up the table metadata and fields; the sequence name is built from the table name, so
    ''' here it is "SeqEdifici".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "Edifici"
        DescrizioneTabella = "Edifici"
        NomeSingolo = "Edificio"
        NomeSequence = "Seq" & NomeTabella

        ' Links the building to its CCondominio through Id_Condominio; CreaDescrizioneLunga reads
        ' this link.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
        ' Nome is flagged as the descriptive field, next to the 20-character Codice.
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ' The four cadastral fields are declared with size -1, while Codice and Nome have fixed
        ' lengths (20 and 250).
        ElencoCampi.CreaEAggiungiCampo("Sezione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Foglio", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Mappale", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Estensione_Particella", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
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

    Public Property Sezione As String
        Get
            Return getCampo("Sezione").AsString
        End Get
        Set(value As String)
            getCampo("Sezione").AsString = value
        End Set
    End Property

    Public Property Foglio As String
        Get
            Return getCampo("Foglio").AsString
        End Get
        Set(value As String)
            getCampo("Foglio").AsString = value
        End Set
    End Property

    Public Property Mappale As String
        Get
            Return getCampo("Mappale").AsString
        End Get
        Set(value As String)
            getCampo("Mappale").AsString = value
        End Set
    End Property

    Public Property EstensioneParticella As String
        Get
            Return getCampo("Estensione_Particella").AsString
        End Get
        Set(value As String)
            getCampo("Estensione_Particella").AsString = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Calls the base first, so the inherited details are added before the stairs; then registers
    ''' CScala details whose Id_Edificio must match this record's Id, sorted by Posizione.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Edificio", getCampo("Id")))
        DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CScala), vJoins, "Scale").ListaOrdinamenti.Add("Posizione")
    End Sub

    Public ReadOnly Property Scale As CPerDetails
        Get
            ' Carica gets the cache field and the CScala type; the property then returns whatever
            ' fCollScale holds after that call.
            ElencoDettagli.Carica(fCollScale, GetType(CScala))
            Return fCollScale
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String
        If vFromEditor Then
            ' From the editor, the values come from the field controls through
            ' GetControlValueValido rather than from the stored fields, so the description follows
            ' what is on screen.
            vRet = Txt_ConcatenaStringa(CStr(getCampo("Codice").GetControlValueValido), CStr(getCampo("Nome").GetControlValueValido), " - ")
        Else
            vRet = Txt_ConcatenaStringa(Codice, Nome, " - ")
        End If
        ' If neither Codice nor Nome gives any text, the base class builds the description.
        If vRet = "" Then Return MyBase.CreaDescrizioneBreve(vFromEditor)
        Return vRet
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' Prefixes the condominium's short description, e.g. "Cond. Alfa - A - Torre Nord". The
        ' condominium part is built without vFromEditor; only the building part honours it.
        If AssignedAndSet(LinkCondominio) Then
            Return Txt_ConcatenaStringa(LinkCondominio.CreaDescrizioneBreve, CreaDescrizioneBreve(vFromEditor), " - ")
        End If
        Return CreaDescrizioneBreve(vFromEditor)
    End Function

End Class
