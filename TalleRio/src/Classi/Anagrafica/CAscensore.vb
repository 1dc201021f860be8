''' <summary>
''' Un ascensore di un condominio, con le scadenze (revisione, contratto di manutenzione) che vanno in
''' agenda.
''' </summary>
Public Class CAscensore
    Inherits CPerElement

    ''' <summary>
    ''' The constructor sets GestisciAgenda before declaring the fields. The agenda entries for this
    ''' record then come from the AggiornaInAgenda override below.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "Ascensori"
        DescrizioneTabella = "Ascensori"
        NomeSingolo = "Ascensore"
        NomeSequence = "Seq" & NomeTabella
        GestisciAgenda = True

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Scala", PerFieldType.ftInteger, GetType(CScala), "Scala", 0, True, False, 0, "", "")
        ' Descrizione is flagged as the descriptive field. It is also the first choice in
        ' CreaDescrizioneBreve.
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Matricola", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Manutentore", PerFieldType.ftInteger, GetType(CAnagrafica), "Manutentore", 0, True, False, 0, "", "")
        ' All three dates default to "null". AggiornaInAgenda reads them through AsDateTime and
        ' treats Date.MinValue as not set.
        ElencoCampi.CreaEAggiungiCampo("Ultima_Revisione", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Prossima_Revisione", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Scadenza_Contratto", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ' Attivo is a one-character flag with default "S", so a new lift starts active. No
        ' property here reads it.
        ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
    End Sub

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Matricola As String
        Get
            Return getCampo("Matricola").AsString
        End Get
        Set(value As String)
            getCampo("Matricola").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Only ProssimaRevisione and ScadenzaContratto go into the agenda. UltimaRevisione is kept on
    ''' the record but never scheduled.
    ''' </summary>
    Public Property UltimaRevisione As Date
        Get
            Return getCampo("Ultima_Revisione").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Ultima_Revisione").AsDateTime = value
        End Set
    End Property

    Public Property ProssimaRevisione As Date
        Get
            Return getCampo("Prossima_Revisione").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Prossima_Revisione").AsDateTime = value
        End Set
    End Property

    Public Property ScadenzaContratto As Date
        Get
            Return getCampo("Scadenza_Contratto").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Scadenza_Contratto").AsDateTime = value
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

    Public Property LinkScala As CScala
        Get
            Return DirectCast(getCampo("Id_Scala"), CPerLinkField).LinkedElement
        End Get
        Set(value As CScala)
            DirectCast(getCampo("Id_Scala"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkManutentore As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Manutentore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Manutentore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Mette in agenda la prossima revisione e la scadenza del contratto (quelle impostate).
    ''' </summary>
    Public Overrides Function AggiornaInAgenda(ByVal vSender As Object) As CPerCollection
        ' The result collection is set up to hold agenda elements before any are added. The
        ' elements are loaded with delegated child loading.
        Dim vColl As New CPerCollection(True, Me, GestoreDb)
        Dim vCatalogo As CCatalogo
        Dim vScad As CMSAgenda_Elemento

        vColl.CaricaElementi(GetType(CMSAgenda_Elemento), , False, TipoCaricamentoFigli.Delegato)

        ' Each deadline is added only when its date is set. For example, a lift with a next
        ' revision date but no contract date returns a collection with one element. A lift with
        ' neither date returns an empty collection.
        If ProssimaRevisione <> Date.MinValue Then
            ' Each kind of deadline has its own catalogue type, revisione or contratto. The same
            ' catalogue is passed both to GetElementoInAgenda and to Inizializza.
            vCatalogo = FunzioniEStampeBralaTix.MainAgenda().GetCatalogoTipo(CMSGestoreAgenda.eTipoAgenda.eTA_Ascensori_Revisione)
            vScad = GetElementoInAgenda(GetType(CMSAgenda_Elemento), vCatalogo)
            ' The condominio is copied onto the agenda element, so the entry is tied to the
            ' building as well as to the lift.
            vScad.LinkCondominio = LinkCondominio
            ' The start date is the deadline itself and the end date is Date.MinValue. The title
            ' uses the long description, so it reads like "Revisione ascensore" followed by
            ' condominio, then " - ", then the lift's name.
            vScad.Inizializza(Me, ProssimaRevisione, Date.MinValue, "Revisione ascensore " & CreaDescrizioneLunga(False), vCatalogo)
            vColl.AggiungiNuovo(vScad)
        End If
        If ScadenzaContratto <> Date.MinValue Then
            ' This branch repeats the revision branch for the contract expiry, with its own
            ' catalogue type and title prefix.
            vCatalogo = FunzioniEStampeBralaTix.MainAgenda().GetCatalogoTipo(CMSGestoreAgenda.eTipoAgenda.eTA_Ascensori_Contratto)
            vScad = GetElementoInAgenda(GetType(CMSAgenda_Elemento), vCatalogo)
            vScad.LinkCondominio = LinkCondominio
            vScad.Inizializza(Me, ScadenzaContratto, Date.MinValue, "Scadenza contratto ascensore " & CreaDescrizioneLunga(False), vCatalogo)
            vColl.AggiungiNuovo(vScad)
        End If
        Return vColl
    End Function

    ''' <summary>
    ''' The short text is chosen in order: Descrizione, then Matricola, then the base description.
    ''' For example, an empty Descrizione with Matricola "AB12" gives "AB12".
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String = Descrizione
        If vRet = "" Then vRet = Matricola
        If vRet = "" Then Return MyBase.CreaDescrizioneBreve(vFromEditor)
        Return vRet
    End Function

    ''' <summary>
    ''' The long text puts the condominio's short description before the lift's, joined by " - ".
    ''' The condominio part is left empty when no condominio is linked and set.
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vCond As String = ""
        If AssignedAndSet(LinkCondominio) Then vCond = LinkCondominio.CreaDescrizioneBreve
        ' Only the lift's own part receives vFromEditor. The condominio's part is built with its
        ' default argument.
        Return Txt_ConcatenaStringa(vCond, CreaDescrizioneBreve(vFromEditor), " - ")
    End Function

End Class
