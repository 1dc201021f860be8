''' <summary>
''' Una scala di un edificio: raggruppa le unità immobiliari.
''' </summary>
Public Class CScala
    Inherits CPerElement

    ''' <summary>
    ''' Holds the units of this stair. It is filled through ElencoDettagli.Carica when
    ''' UnitàImmobiliari is read.
    ''' </summary>
    Private fCollUnità As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeTabella = "Scale"
        DescrizioneTabella = "Scale"
        NomeSingolo = "Scala"
        NomeSequence = "Seq" & NomeTabella

        ' Links the stair to its building (CEdificio). CreaDescrizioneLunga prefixes the
        ' building's long description only when this link is set.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Edificio", PerFieldType.ftInteger, GetType(CEdificio), "Edificio", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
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

    Public Property LinkEdificio As CEdificio
        Get
            Return DirectCast(getCampo("Id_Edificio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEdificio)
            DirectCast(getCampo("Id_Edificio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the base registration first, then adds the unit details. These are CUnitàImmobiliare
    ''' rows whose Id_Scala equals this stair's Id, ordered by Posizione and named "Unità
    ''' immobiliari".
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Scala", getCampo("Id")))
        DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CUnitàImmobiliare), vJoins, "Unità immobiliari").ListaOrdinamenti.Add("Posizione")
    End Sub

    Public ReadOnly Property UnitàImmobiliari As CPerDetails
        Get
            ' Loads fCollUnità from the detail registered in DoLoadDetails, so the units returned
            ' are those joined on Id_Scala.
            ElencoDettagli.Carica(fCollUnità, GetType(CUnitàImmobiliare))
            Return fCollUnità
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String
        ' Inside the editor, code and name are read from the control values, so unsaved edits
        ' already show. Otherwise the stored fields are used. For example, Codice "A" and Nome
        ' "Nord" give "A - Nord".
        If vFromEditor Then
            vRet = Txt_ConcatenaStringa(CStr(getCampo("Codice").GetControlValueValido), CStr(getCampo("Nome").GetControlValueValido), " - ")
        Else
            vRet = Txt_ConcatenaStringa(Codice, Nome, " - ")
        End If
        ' With neither a code nor a name, the text comes from the base class.
        If vRet = "" Then Return MyBase.CreaDescrizioneBreve(vFromEditor)
        Return vRet
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' For example, building "Edificio 1" with stair "A - Nord" gives "Edificio 1 - A - Nord".
        ' vFromEditor is not passed on to the building's description.
        If AssignedAndSet(LinkEdificio) Then
            Return Txt_ConcatenaStringa(LinkEdificio.CreaDescrizioneLunga, CreaDescrizioneBreve(vFromEditor), " - ")
        End If
        Return CreaDescrizioneBreve(vFromEditor)
    End Function

End Class
