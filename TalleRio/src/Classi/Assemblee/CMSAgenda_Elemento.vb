''' <summary>
''' Una scadenza dell'agenda: tipo (catalogo "TipiAgenda"), data, descrizione, condominio ed
''' esercizio, l'oggetto da cui nasce (Id_Oggetto e Nome_Classe, come per GetElementoInAgenda), la
''' data del promemoria e gli utenti a cui è assegnata.
''' </summary>
Public Class CMSAgenda_Elemento
    Inherits CPerElement

    Private fCollUtenti As CPerDetails
    Private fOggetto As CPerElement

    Public Sub New()
        MyBase.New()
        ' Records live in table AgendaElementi, and NomeSequence is built from it, giving
        ' "SeqAgendaElementi".
        Me.NomeTabella = "AgendaElementi"
        Me.DescrizioneTabella = "Scadenze dell'agenda"
        Me.NomeSingolo = "Scadenza agenda"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            ' The type is a link to a CCatalogo row of the "TipiAgenda" catalogue.
            ' CalcolaDataPromemoria looks up the type's saved reminder settings, and
            ' GeteEnumModelloTestoComunicazione matches its Valore.
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo scadenza", 0, False, False, 0, "TipiAgenda")
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, False, Nothing, Nothing, "Data")
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Data fine")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "Descrizione")
            .CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, -1, False, True, Nothing, Nothing, "Annotazioni")
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
            ' Id_Oggetto and Nome_Classe together point at the element this deadline comes from.
            ' They are plain fields, not a linker, because the element can be of any class.
            ' LinkOggetto reads and writes both of them.
            .CreaEAggiungiCampo("Id_Oggetto", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Nome_Classe", PerFieldType.ftString, 100, False, True, "")
            .CreaEAggiungiCampoLinker("Id_Priorita", PerFieldType.ftInteger, GetType(CCatalogo), "Priorità", 0, True, False, 0, CSchedaLavoro.NOME_CATALOGO_PRIORITA)
            .CreaEAggiungiCampo("Data_Promemoria", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Promemoria dal")
            ' This is stored as a one-character string flag with default "N". GetPromemoriaScaduti
            ' in CMSGestoreAgenda selects rows by Completato = "N".
            .CreaEAggiungiCampo("Completato", PerFieldType.ftStrBool, 1, False, False, "N", Nothing, "Completata")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)

        vCollDettagli = DirectCast(vSender, CPerCollDetails)
        vListaJoins = New CPerListaJoins
        ' The join ties each user row's Id_Elemento_Agenda to this element's Id. The Utenti
        ' property loads its rows through this detail.
        vListaJoins.Add(New CPerJoin("Id_Elemento_Agenda", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CMSAgenda_Elemento_Utente), vListaJoins, "Utenti")
    End Sub

    ''' <summary>
    ''' Prepara la scadenza per l'oggetto pOggetto: date, descrizione, tipo e data del promemoria
    ''' (la data meno i giorni di preavviso del tipo, se il tipo ne ha).
    ''' </summary>
    Public Sub Inizializza(ByVal pOggetto As CPerElement, ByVal pDataInizio As Date, ByVal pDataFine As Date, ByVal pDescrizione As String, ByVal pTipo As CCatalogo)
        ' Setting LinkOggetto also fills Id_Oggetto and Nome_Classe. An object that is not yet
        ' saved has Id 0, and then the LinkOggetto getter returns Nothing.
        Me.LinkOggetto = pOggetto
        Me.DataInizio = pDataInizio
        Me.DataFine = pDataFine
        Me.Descrizione = pDescrizione
        ' If no type is given, the current LinkTipo is left unchanged. The reminder date below is
        ' still worked out from pTipo, so it uses the default notice period.
        If Assigned(pTipo) Then Me.LinkTipo = pTipo
        Me.DataPromemoria = CalcolaDataPromemoria(pDataInizio, pTipo)
    End Sub

    ''' <summary>La data da cui la scadenza va ricordata: pData meno il preavviso del tipo.</summary>
    Public Shared Function CalcolaDataPromemoria(ByVal pData As Date, ByVal pTipo As CCatalogo) As Date
        ' An unset date means no reminder. It gives Date.MinValue, which IsPromemoriaScaduto
        ' treats as "nothing to remind".
        If pData = Date.MinValue Then Return Date.MinValue
        Dim vDef As CAgenda_DefaultTipo = Nothing
        ' A type with Id 0 is never looked up, so it falls through to the default notice period
        ' below.
        If Assigned(pTipo) AndAlso pTipo.Id <> 0 Then vDef = MainAgenda().DefaultPromemoriaDaTipo(pTipo)
        If Assigned(vDef) Then
            ' If the type's saved settings switch reminders off, the result is MinValue, so the
            ' deadline never shows up as a due reminder.
            If Not vDef.Promemoria Then Return Date.MinValue
            ' The time of day is dropped before the days are subtracted. A deadline on day 20 at
            ' 14:30 with GiorniPreavviso 5 gives day 15 at 00:00.
            Return pData.Date.AddDays(-vDef.GiorniPreavviso)
        End If
        ' This is reached when there is no type, or when the type has no saved settings.
        Return pData.Date.AddDays(-CAgenda_DefaultTipo.GIORNI_PREAVVISO_PREDEFINITI)
    End Function

    ''' <summary>True se alla data pData la scadenza, non completata, va ricordata.</summary>
    Public Function IsPromemoriaScaduto(ByVal pData As Date) As Boolean
        If Me.Completato Then Return False
        If Me.DataPromemoria = Date.MinValue Then Return False
        ' Only calendar days are compared. A reminder dated today is due at any hour of pData.
        Return Me.DataPromemoria.Date <= pData.Date
    End Function

    Public Sub AggiungiUtente(ByVal pUtente As CUtente)
        If Not Assigned(pUtente) Then Exit Sub
        ' A user already in Utenti is not added again. The check is by Id_Utente, so each user
        ' appears at most once.
        If Utenti.TrovaIlPrimoDalValoreDelCampo("Id_Utente", pUtente.Id) IsNot Nothing Then Exit Sub
        Dim vUtente As CMSAgenda_Elemento_Utente = Utenti.AggiungiNuovo()
        vUtente.LinkUtente = pUtente
        ' This flags that the user details of this element have changed.
        Me.SegnaDettagliModificati()
    End Sub

    Public Sub RimuoviUtente(ByVal pUtente As CUtente)
        If Not Assigned(pUtente) Then Exit Sub
        Dim vUtente As CPerElement = Utenti.TrovaIlPrimoDalValoreDelCampo("Id_Utente", pUtente.Id)
        If vUtente Is Nothing Then Exit Sub
        ' Only the first row with this user is invalidated. AggiungiUtente never adds a second row
        ' for the same user.
        Utenti.Invalida(vUtente)
        Me.SegnaDettagliModificati()
    End Sub

    ''' <summary>Le anagrafiche a cui comunicare la scadenza, ricavate dall'oggetto da cui nasce.</summary>
    Public Function GetAnagrafiche() As CPerCollection
        Dim vRet As New CPerCollection(GetType(CAnagrafica))
        ' LinkOggetto may load the element from the database each time it is not already cached.
        Dim vOggetto As CPerElement = Me.LinkOggetto
        ' Only three source types give contacts: the supplier of a work assignment, the company of
        ' a policy, or everyone summoned to a meeting. Any other source, or none, returns an empty
        ' collection.
        If TypeOf vOggetto Is CSchedaLavoro_Incarico Then
            With CType(vOggetto, CSchedaLavoro_Incarico)
                If AssignedAndSet(.LinkFornitore) Then vRet.AggiungiNuovo(.LinkFornitore)
            End With
        ElseIf TypeOf vOggetto Is CPolizza Then
            With CType(vOggetto, CPolizza)
                If AssignedAndSet(.LinkCompagnia) Then vRet.AggiungiNuovo(.LinkCompagnia)
            End With
        ElseIf TypeOf vOggetto Is CAssemblea Then
            With CType(vOggetto, CAssemblea)
                For Each vAnag As CAnagrafica In .GetConvocati()
                    vRet.AggiungiNuovo(vAnag)
                Next
            End With
        End If
        Return vRet
    End Function

    ''' <summary>Il modello di testo per comunicare la scadenza (NonDefinito se non ce n'è uno).</summary>
    Public Function GeteEnumModelloTestoComunicazione() As eCCRModelloTesto
        ' The source class decides first. Meetings, work assignments and instalment deadlines each
        ' have their own template, whatever the deadline's type is.
        Select Case Me.NomeClasse
            Case GetType(CAssemblea).Name
                Return eCCRModelloTesto.PostalizzazioneAssembleaConvocazione
            Case GetType(CSchedaLavoro_Incarico).Name
                Return eCCRModelloTesto.PostalizzazioneSchedaLavoroIncaricoSollecito
            Case GetType(CGruppoRate_Scadenza).Name
                Return eCCRModelloTesto.PostalizzazioneRataScadenza
        End Select
        If AssignedAndSet(Me.LinkTipo) Then
            ' Valore holds the enum number as text. eTA_Durc compares as "6" and eTA_Visura as
            ' "7".
            Select Case Me.LinkTipo.Valore
                Case CStr(CInt(eTipoAgenda.eTA_Durc))
                    Return eCCRModelloTesto.PostalizzazioneScadenzaDURC
                Case CStr(CInt(eTipoAgenda.eTA_Visura))
                    Return eCCRModelloTesto.PostalizzazioneScadenzaVISURA
            End Select
        End If
        Return eCCRModelloTesto.NonDefinito
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is the formatted start date followed by the description, separated
        ' by " - ". CreaDescrizioneLunga puts the type in front of this.
        Return Txt_ConcatenaStringa(FormattaData(Me.DataInizio), Me.Descrizione, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vTipo As String = ""
        If AssignedAndSet(Me.LinkTipo) Then vTipo = Me.LinkTipo.Descrizione
        Return Txt_ConcatenaStringa(vTipo, Me.CreaDescrizioneBreve(vFromEditor), " - ")
    End Function

    Public ReadOnly Property Utenti As CPerDetails
        Get
            ' Carica fills fCollUtenti on first use, from the "Utenti" detail declared in
            ' DoLoadDetails. It then returns the same collection.
            Me.ElencoDettagli.Carica(fCollUtenti, GetType(CMSAgenda_Elemento_Utente))
            Return fCollUtenti
        End Get
    End Property

    ''' <summary>L'oggetto da cui nasce la scadenza (Id_Oggetto e Nome_Classe).</summary>
    Public Property LinkOggetto As CPerElement
        Get
            Dim vId As Integer = Me.getCampo("Id_Oggetto").AsInteger
            ' If either half of the reference is missing, there is no source object.
            If vId = 0 OrElse Me.NomeClasse = "" Then Return Nothing
            ' The cached object is reused only while its Id and class name still match the stored
            ' fields. Any change to them forces a fresh load.
            If fOggetto Is Nothing OrElse fOggetto.Id <> vId OrElse fOggetto.GetType.Name <> Me.NomeClasse Then
                fOggetto = Nothing
                Dim vTipo As Type = CGestoreDB.TrovaTipoElemento(Me.NomeClasse)
                ' If the stored class name cannot be resolved to a type, fOggetto stays Nothing
                ' and the getter returns Nothing.
                If vTipo IsNot Nothing Then fOggetto = GestoreDb.CreaECaricaElemento(vTipo, vId)
            End If
            Return fOggetto
        End Get
        Set(value As CPerElement)
            ' The value is cached so the getter returns this same instance, without reloading,
            ' while its Id and type name match.
            fOggetto = value
            If value Is Nothing Then
                Me.getCampo("Id_Oggetto").AsInteger = 0
                Me.getCampo("Nome_Classe").AsString = ""
            Else
                Me.getCampo("Id_Oggetto").AsInteger = value.Id
                ' Only the short type name is stored, without namespace. The getter resolves it
                ' back through CGestoreDB.TrovaTipoElemento.
                Me.getCampo("Nome_Classe").AsString = value.GetType.Name
            End If
        End Set
    End Property

    Public ReadOnly Property NomeClasse As String
        Get
            Return Me.getCampo("Nome_Classe").AsString
        End Get
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property DataInizio As Date
        Get
            Return Me.getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return Me.getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    Public Property DataPromemoria As Date
        Get
            Return Me.getCampo("Data_Promemoria").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Promemoria").AsDateTime = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Annotazioni As String
        Get
            Return Me.getCampo("Annotazioni").AsString
        End Get
        Set(value As String)
            Me.getCampo("Annotazioni").AsString = value
        End Set
    End Property

    Public Property LinkPriorita As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Priorita"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Priorita"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Completato As Boolean
        Get
            Return Me.getCampo("Completato").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Completato").AsBoolean = value
        End Set
    End Property
End Class
