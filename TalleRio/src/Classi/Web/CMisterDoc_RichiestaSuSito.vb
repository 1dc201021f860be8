''' <summary>
''' Una richiesta fatta sul sito MisterDoc, come riga "02" dei dati del sito:
''' 02|codice servizio|id richiesta|data|stato|già sincronizzata (0/1)|riferimento|descrizione,
''' con i suoi documenti (righe "03"). Le classi derivate distinguono i servizi.
''' </summary>
Public Class CMisterDoc_RichiestaSuSito
    Inherits CVirtualElement

    ''' <summary>
    ''' Created on first read of Documenti and never declared as a field, so the documents live only
    ''' in memory.
    ''' </summary>
    Private mDocumenti As CPerCollection

    ''' <summary>
    ''' Plain in-memory text, not one of the fields declared in the constructor.
    ''' </summary>
    Public Property DescrizioneNuoviDati As String = ""

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Richiesta MisterDoc"
        With ElencoCampi
            ' Id_Gruppo ties the request to its CMisterDoc_GruppoSuSito, which the computed
            ' columns and VerificaFiltriStatoRichieste read. Id_Tipo points to the service item of
            ' the TipiAllegato catalog, set by InizializzaDaDatiSito from the service code.
            .CreaEAggiungiCampoLinker("Id_Gruppo", PerFieldType.ftInteger, GetType(CMisterDoc_GruppoSuSito), "", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Servizio", 0, True, False, 0, "TipiAllegato", Nothing)
            .CreaEAggiungiCampo("Id_Richiesta_Web", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Richiesta", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Stato", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Già_Sincronizzato", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Riferimento", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        End With
    End Sub

    ''' <summary>
    ''' Declares the computed columns by name. Each name must match one wired in
    ''' DoAssegnaEventiACampi, because that method looks them up with getCampo.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        For Each sNome As String In New String() {"Calc_GruppoCondominio", "Calc_DataRichiesta", "Calc_Tipo", "Calc_GruppoRichiesta", "Calc_Stato"}
            ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente(sNome)
        Next
    End Sub

    ''' <summary>
    ''' Hooks each computed column to its handler. Every handler returns its value by assigning the
    ''' ByRef Sender argument.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        ElencoCampiNonPersistenti.getCampo("Calc_GruppoCondominio").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaGruppoCondominio)
        ElencoCampiNonPersistenti.getCampo("Calc_DataRichiesta").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaDataRichiesta)
        ElencoCampiNonPersistenti.getCampo("Calc_Tipo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaTipo)
        ElencoCampiNonPersistenti.getCampo("Calc_GruppoRichiesta").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaGruppoRichiesta)
        ElencoCampiNonPersistenti.getCampo("Calc_Stato").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaStato)
    End Sub

    Private Sub CalcolaGruppoCondominio(ByRef Sender As Object)
        ' Both the group and the group's condominium must be set; if either is missing the column
        ' shows the fixed text "Nessun condominio".
        If AssignedAndSet(LinkGruppo) AndAlso AssignedAndSet(LinkGruppo.LinkCondominio) Then
            Sender = LinkGruppo.LinkCondominio.SysDescrizioneBreve
        Else
            Sender = "Nessun condominio"
        End If
    End Sub

    Private Sub CalcolaDataRichiesta(ByRef Sender As Object)
        Sender = DataRichiesta
    End Sub

    Private Sub CalcolaTipo(ByRef Sender As Object)
        Sender = If(AssignedAndSet(LinkTipo), LinkTipo.Descrizione, "")
    End Sub

    Private Sub CalcolaGruppoRichiesta(ByRef Sender As Object)
        ' Pads the group id to ten digits, so 42 becomes "0000000042". Without a group the result
        ' is empty.
        Sender = If(AssignedAndSet(LinkGruppo), Format(LinkGruppo.IdGruppo, "0000000000"), "")
    End Sub

    Private Sub CalcolaStato(ByRef Sender As Object)
        ' Shows the name of the enum item through Enum_GetNomeItem rather than the raw stored
        ' number.
        Sender = Enum_GetNomeItem(GetType(eMisterDoc_StatoRisposta), Stato, False, , True)
    End Sub

    Public Property LinkGruppo As CMisterDoc_GruppoSuSito
        Get
            Return DirectCast(getCampo("Id_Gruppo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMisterDoc_GruppoSuSito)
            DirectCast(getCampo("Id_Gruppo"), CPerLinkField).LinkedElement = value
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

    Public Property IdRichiestaWeb As String
        Get
            Return getCampo("Id_Richiesta_Web").AsString
        End Get
        Set(value As String)
            getCampo("Id_Richiesta_Web").AsString = value
        End Set
    End Property

    Public Property DataRichiesta As Date
        Get
            Return getCampo("Data_Richiesta").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Richiesta").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The field stores the plain integer, and the getter casts it back to the enum without
    ''' checking it.
    ''' </summary>
    Public Property Stato As eMisterDoc_StatoRisposta
        Get
            Return CType(getCampo("Stato").AsInteger, eMisterDoc_StatoRisposta)
        End Get
        Set(value As eMisterDoc_StatoRisposta)
            getCampo("Stato").AsInteger = CInt(value)
        End Set
    End Property

    Public Property GiàSincronizzato As Boolean
        Get
            Return getCampo("Già_Sincronizzato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Già_Sincronizzato").AsBoolean = value
        End Set
    End Property

    ''' <summary>A chi o a cosa si riferisce la richiesta (codice fiscale, immobile...).</summary>
    Public Property Riferimento As String
        Get
            Return getCampo("Riferimento").AsString
        End Get
        Set(value As String)
            getCampo("Riferimento").AsString = value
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

    Public ReadOnly Property Documenti As CPerCollection
        Get
            ' Created on first access, so callers never get Nothing. It starts empty, and nothing
            ' in this class adds to it.
            If mDocumenti Is Nothing Then mDocumenti = New CPerCollection(GetType(CMisterDoc_Documento))
            Return mDocumenti
        End Get
    End Property

    ''' <summary>
    ''' pDati is a split "02" row. Index 0, the record type, is skipped. Index 1, the service code,
    ''' is always read and mapped to its catalog item through MainGestoreMisterDoc. The later
    ''' columns are optional, and a short row leaves the remaining fields as they were.
    ''' </summary>
    Public Overridable Sub InizializzaDaDatiSito(pDati As String())
        LinkTipo = MainGestoreMisterDoc.GetCatalogoServizio(MainGestoreMisterDoc.GetEnumServizio(pDati(1)))
        If pDati.Length > 2 Then IdRichiestaWeb = pDati(2)
        If pDati.Length > 3 Then DataRichiesta = CSV_LeggiCampoData(pDati(3))
        ' A non-numeric state column is ignored, so the previous state stays.
        If pDati.Length > 4 AndAlso IsNumeric(pDati(4)) Then Stato = CType(CInt(pDati(4)), eMisterDoc_StatoRisposta)
        ' Only the exact text "1" counts as already synchronized; "0", "" or any other text gives
        ' False.
        If pDati.Length > 5 Then GiàSincronizzato = (pDati(5) = "1")
        If pDati.Length > 6 Then Riferimento = pDati(6)
        If pDati.Length > 7 Then Descrizione = pDati(7)
    End Sub

    ''' <summary>
    ''' L'allegato (di MisterDoc, di quel servizio) già in archivio con quell'identificativo sul
    ''' sito; Nothing se il documento non è ancora stato scaricato.
    ''' </summary>
    Public Function GetAllegato(pTipo As eTipoServizioMisterDoc, pIdWeb As String) As CAllegato
        ' An empty id returns Nothing without running a query.
        If pIdWeb = "" Then Return Nothing
        Dim vColl As New CPerCollection(GetType(CAllegato), Nothing, Nothing)
        ' The conditions are joined with AND: same external id, MisterDoc flag "S" and, when
        ' available, the service's catalog type.
        vColl.ListaCondizioni.AggiungiFiltro("", "Id_Esterno", " = ", MainDB.SqlString(pIdWeb), "", True, " AND ", "", "", Nothing, Nothing)
        vColl.ListaCondizioni.AggiungiFiltro("", "Is_MisterDoc", " = ", MainDB.SqlString("S"), "", True, " AND ", "", "", Nothing, Nothing)
        Dim vCatalogo As CCatalogo = MainGestoreMisterDoc.GetCatalogoServizio(pTipo)
        ' If the service has no catalog item, the type condition is dropped, so an attachment with
        ' that id from any type can match.
        If AssignedAndSet(vCatalogo) Then vColl.ListaCondizioni.AggiungiFiltro("", "Id_Tipo", " = ", CStr(vCatalogo.Id), "", True, " AND ", "", "", Nothing, Nothing)
        vColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        ' With several matches, the first one in load order is returned.
        If vColl.Count = 0 Then Return Nothing
        Return CType(vColl(0), CAllegato)
    End Function

    ''' <summary>
    ''' La richiesta passa i filtri di stato dell'elenco: esclude le terminate già sincronizzate
    ''' (se richiesto) e, salvo pAccettaSempreSeGruppoBloccato, quelle col download bloccato.
    ''' </summary>
    Public Function VerificaFiltriStatoRichieste(pAccettaSempreSeGruppoBloccato As Boolean) As Boolean
        ' A blocked download skips every other check, and the result is exactly the caller's flag.
        If Stato = eMisterDoc_StatoRisposta.DownloadBloccato Then Return pAccettaSempreSeGruppoBloccato
        ' The exclusion setting comes from the group's LinkStatoRichieste. With no group, or no
        ' setting, nothing is excluded here.
        Dim vStato As CMisterDoc_RichiesteSuSito = If(AssignedAndSet(LinkGruppo), LinkGruppo.LinkStatoRichieste, Nothing)
        ' Excluded only when all of these hold: the setting asks to exclude finished requests, the
        ' request is already synchronized, and its state is not DisponibiliNuoviDati. A
        ' synchronized request that has new data still passes.
        If vStato IsNot Nothing AndAlso vStato.EscludiTerminate AndAlso GiàSincronizzato AndAlso Stato <> eMisterDoc_StatoRisposta.DisponibiliNuoviDati Then Return False
        Return True
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Builds "type: reference - description", for example "Visura: Via Roma - Casa". The inner
        ' join is done first, then the service description is put in front with ": ".
        Return Txt_ConcatenaStringa(If(AssignedAndSet(LinkTipo), LinkTipo.Descrizione, ""), Txt_ConcatenaStringa(Riferimento, Descrizione, " - ", False), ": ", False)
    End Function

End Class
