''' <summary>
''' Modello (senza tabella) della ricerca dei condomini: i criteri (solo attivi, rappresentante fiscale
''' attuale o dell'anno fiscale, testo contenuto nel codice, nel nome o in SysUtils) e le righe trovate (Dettagli, una
''' CCondomini_Dettaglio per condominio).
''' </summary>
Public Class CCondomini
    Inherits CVirtualElement

    Private fDettagli As CPerDetails
    Private fDettagliCaricati As Boolean

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Elenco dei condomini"
        NomeSingolo = "Condomini"

        ElencoCampi.CreaEAggiungiCampo("Attivi", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Rappresentante_Fiscale", PerFieldType.ftInteger, GetType(CAmministratore), "Rappresentante fiscale", 0, True, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Tipo_Rappresentante_Fiscale", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Like_Sysutils", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
    End Sub

    ''' <summary>
    ''' Solo i condomini attivi e non ceduti.
    ''' </summary>
    Public Property Attivi As Boolean
        Get
            Return getCampo("Attivi").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attivi").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Solo i condomini di questo rappresentante fiscale (nessuno = tutti).
    ''' </summary>
    Public Property LinkRappresentanteFiscale As CAmministratore
        Get
            Return DirectCast(getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Quale rappresentante fiscale confrontare: l'attuale o quello dei modelli dell'anno fiscale (770).
    ''' </summary>
    Public Property TipoRappresentanteFiscale As eTipoRappresentanteFiscale
        Get
            Return CType(getCampo("Tipo_Rappresentante_Fiscale").AsInteger, eTipoRappresentanteFiscale)
        End Get
        Set(value As eTipoRappresentanteFiscale)
            getCampo("Tipo_Rappresentante_Fiscale").AsInteger = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' Testo che il codice, il nome o SysUtils del condominio deve contenere ("" = nessun filtro).
    ''' </summary>
    Public Property LikeSysutils As String
        Get
            Return getCampo("Like_Sysutils").AsString
        End Get
        Set(value As String)
            getCampo("Like_Sysutils").AsString = value
        End Set
    End Property

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        fDettagli = DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CCondomini_Dettaglio), New CPerListaJoins, "Dettagli", False)
        fDettagli.AutoCaricamento = False
    End Sub

    ''' <summary>
    ''' I condomini che rispondono ai criteri.
    ''' </summary>
    Public Function CaricaCondomini(ByVal pTipoOrdinamento As eTipoOrdinamento) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CCondominio), Me, MainDB)
        Dim vRappr As CAmministratore = LinkRappresentanteFiscale

        vColl.LimitaRecordRisultati = False
        If Attivi Then
            vColl.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", "'S'")
            vColl.ListaCondizioni.AggiungiFiltro("", "Ceduto", " <> ", "'S'")
        End If
        If AssignedAndSet(vRappr) Then
            If TipoRappresentanteFiscale = eTipoRappresentanteFiscale.eDellAnnoFiscale Then
                vColl.ListaCondizioni.AggiungiFiltro("", "Id_Rappresentante_Fiscale_770", " = ", CStr(vRappr.Id))
            Else
                vColl.ListaCondizioni.AggiungiFiltro("", "Id_Rappresentante_Fiscale", " = ", CStr(vRappr.Id))
            End If
        End If
        If LikeSysutils <> "" Then
            ' The text is looked for in what the list shows (code and name) as well as in SysUtils.
            Dim vTesto As String = MainDB.SqlString("%" & LikeSysutils.ToLower & "%")
            vColl.ListaCondizioni.AggiungiFiltro("", "(" & MainDB.SqlLower() & "(SysUtils) like " & vTesto & " Or " & MainDB.SqlLower() & "(Codice) like " & vTesto &
                                                 " Or " & MainDB.SqlLower() & "(Nome)", " like ", vTesto & ")")
        End If
        Select Case pTipoOrdinamento
            Case eTipoOrdinamento.eTO_Nome
                vColl.ListaOrdinamenti.Add("Nome")
            Case eTipoOrdinamento.eTO_Codice
                vColl.ListaOrdinamenti.Add("Codice")
            Case eTipoOrdinamento.eTO_Tipo
                vColl.ListaOrdinamenti.Add("Id_Tipo")
                vColl.ListaOrdinamenti.Add("Nome")
            Case Else
                vColl.ListaOrdinamenti.Add("Posizione")
                vColl.ListaOrdinamenti.Add("Nome")
        End Select
        vColl.Carica()
        Return vColl
    End Function

    ''' <summary>
    ''' Le righe trovate; con pRicarica la ricerca viene rifatta.
    ''' </summary>
    Public Function GetDettagli(ByVal pRicarica As Boolean, Optional ByVal pTipoOrdinamento As eTipoOrdinamento = eTipoOrdinamento.eTO_Posizione) As CPerDetails
        ElencoDettagli.CaricaDalNome(fDettagli, "Dettagli")
        If pRicarica OrElse Not fDettagliCaricati Then
            fDettagli.Clear()
            For Each vCond As CCondominio In CaricaCondomini(pTipoOrdinamento)
                Dim vRiga As CCondomini_Dettaglio = fDettagli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                vRiga.LinkCondominio = vCond
            Next
            fDettagli.ForzaStatoDopoCaricamentoManuale()
            fDettagliCaricati = True
        End If
        Return fDettagli
    End Function

    ''' <summary>
    ''' Il pulsante Cerca dell'editor rifà la ricerca con i criteri scritti.
    ''' </summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim vCerca As New CPerProcedura(Me)
        vCerca.Nome = "Cerca"
        vCerca.EventManager.OnEvent = Sub(vSender As Object) GetDettagli(True)
        DirectCast(Sender, CPerProcedureList).Add(vCerca)
    End Sub

    Public ReadOnly Property Dettagli As CPerDetails
        Get
            Return GetDettagli(False)
        End Get
    End Property

    ''' <summary>
    ''' L'elenco si apre con i condomini già cercati secondo i criteri attuali.
    ''' </summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        GetDettagli(False)
        MyBase.RichiamaModifica(vSender, vCallerObject)
    End Sub

End Class
