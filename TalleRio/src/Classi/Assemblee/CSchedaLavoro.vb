''' <summary>
''' Una scheda lavoro di un condominio: la segnalazione (chi, quando, cosa), il tipo, gli incarichi
''' ai fornitori con i loro interventi, le unità immobiliari coinvolte e gli eventuali sinistri.
''' La scheda è aperta finché non ha un esito; ChiudiScheda le dà l'esito e la data di chiusura.
''' </summary>
Public Class CSchedaLavoro
    Inherits CPerElement

    ''' <summary>
    ''' Name of the catalogue of work-card types; the Id_Tipo field uses it.
    ''' </summary>
    Public Const NOME_CATALOGO_TIPI As String = "TipiSchedeLavori"
    ''' <summary>
    ''' Name of the outcome catalogue. Both the Id_Esito field and GetEsitoCompletata use it, so the
    ''' "completata" outcome lives in the same catalogue the field offers.
    ''' </summary>
    Public Const NOME_CATALOGO_ESITI As String = "EsitiSchedeLavori"
    ''' <summary>
    ''' Name of the priority catalogue, used by Id_Priorita.
    ''' </summary>
    Public Const NOME_CATALOGO_PRIORITA As String = "OrdineDiPriorità"

    ''' <summary>
    ''' This field and the next two cache the detail lists that the Incarichi, UnitàImmobiliari and
    ''' Sinistri getters fill on first access.
    ''' </summary>
    Private fCollIncarichi As CPerDetails
    Private fCollUI As CPerDetails
    Private fCollSinistri As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "SchedeLavori"
        Me.DescrizioneTabella = "Schede lavori"
        Me.NomeSingolo = "Scheda lavoro"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            Dim vCampo As CPerField = .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False)
            ' The condominium field is the only one added to ElencoChiediCampi here.
            Me.ElencoChiediCampi.Add(vCampo)
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, NOME_CATALOGO_TIPI)
            .CreaEAggiungiCampoLinker("Id_Priorita", PerFieldType.ftInteger, GetType(CCatalogo), "Priorità", 0, True, False, 0, NOME_CATALOGO_PRIORITA)
            ' The report date defaults to Today, taken when the constructor runs.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today, Nothing, "Data segnalazione")
            .CreaEAggiungiCampoLinker("Id_Segnalatore", PerFieldType.ftInteger, GetType(CAnagrafica), "Segnalatore", 0, True)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione")
            .CreaEAggiungiCampo("Note", PerFieldType.ftString, -1, False, True, "", Nothing, "Note")
            ' The outcome decides whether the card is closed: IsChiusa checks only whether
            ' Id_Esito is non-zero.
            .CreaEAggiungiCampoLinker("Id_Esito", PerFieldType.ftInteger, GetType(CCatalogo), "Esito", 0, True, False, 0, NOME_CATALOGO_ESITI)
            ' The closing date has no default; ChiudiScheda sets it together with the outcome.
            .CreaEAggiungiCampo("Data_Chiusura", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Data chiusura")
            ' Archiviato is a separate flag with default "N". It is not tied to the card being
            ' closed.
            .CreaEAggiungiCampo("Archiviato", PerFieldType.ftStrBool, 1, False, False, "N", Nothing, "Archiviata")
            .CreaEAggiungiCampo("Non_Spedire_Su_Sito", PerFieldType.ftStrBool, 1, False, False, "N", Nothing, "Non pubblicare sul sito")
            ' The two website visibility flags default to "S". They have no typed properties in
            ' this class.
            .CreaEAggiungiCampo("Sito_Visibile_Condomini", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "Visibile ai condomini sul sito")
            .CreaEAggiungiCampo("Sito_Visibile_Fornitori", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "Visibile ai fornitori sul sito")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vCollDettagli = DirectCast(vSender, CPerCollDetails)

        ' Each detail list gets its own new join list. All three lists are matched on
        ' Id_Scheda_Lavoro against this card's Id.
        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Scheda_Lavoro", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CSchedaLavoro_Incarico), vListaJoins, "Incarichi")

        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Scheda_Lavoro", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CSchedaLavoro_UI), vListaJoins, "Unità immobiliari")

        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Scheda_Lavoro", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CSchedaLavoro_Sinistro), vListaJoins, "Sinistri")
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        Dim vProcedure As CPerProcedureList
        Dim vProcedura As CPerProcedura
        ' The base procedures are loaded first, and "Chiudi scheda" is added after them.
        MyBase.DoLoadProcedure(Sender)
        vProcedure = Sender
        ' The procedure is added only when the sender is assigned.
        If Assigned(vProcedure) Then
            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Chiudi scheda"
            ' Running the procedure calls ChiudiSchedaDaEditor with the procedure's sender.
            vProcedura.EventManager.OnEvent = AddressOf ChiudiSchedaDaEditor
            vProcedure.Add(vProcedura)
        End If
    End Sub

    Private Sub ChiudiSchedaDaEditor(ByVal vSender As Object)
        ' If the card is already closed, the user sees an information message and nothing changes.
        If Me.IsChiusa Then
            MSMsgBox("La scheda lavoro è già chiusa.", Me, vbInformation)
            Exit Sub
        End If
        ' Any answer other than Yes cancels the close without changing anything.
        If MSMsgBox("Chiudere la scheda lavoro e i suoi incarichi ancora aperti?", Me, vbQuestion Or vbYesNo) <> vbYes Then Exit Sub
        ' ChiudiScheda only changes values in memory, and Persisti(True, True) saves them. On a
        ' save failure the database's last error message is shown, and the controls are refreshed
        ' in either case.
        If ChiudiScheda(Today) Then
            If Me.Persisti(True, True) <> SqlRisultato.srOk Then
                MSMsgBox("Errore nel salvataggio della scheda lavoro: " & MainDB.UltimoMessaggioErrore, Me, vbCritical)
            End If
            Me.RefreshControls(vSender)
        End If
    End Sub

    ''' <summary>
    ''' Chiude la scheda alla data pData con l'esito "completata": anche gli incarichi senza esito
    ''' lo ricevono, e le loro scadenze in agenda risultano completate. False se era già chiusa.
    ''' </summary>
    Public Function ChiudiScheda(ByVal pData As Date) As Boolean
        ' If the card is already closed, it returns False without touching the outcome, the date
        ' or the assignments.
        If Me.IsChiusa Then Return False
        ' The same catalogue element becomes the outcome of the card and of every assignment
        ' closed here.
        Dim vEsito As CCatalogo = GetEsitoCompletata()
        Me.LinkEsito = vEsito
        Me.DataChiusura = pData
        ' Only the assignments returned by Validi(True) are visited.
        For Each vIncarico As CSchedaLavoro_Incarico In Me.Incarichi.Validi(True)
            ' Assignments that already have an outcome keep it and keep their completion date.
            ' Example: of three assignments with one already resolved, only the other two get
            ' "completata" and pData.
            If Not AssignedAndSet(vIncarico.LinkEsito) Then
                vIncarico.LinkEsito = vEsito
                vIncarico.DataCompletamento = pData
            End If
        Next
        ' It returns True even when the card has no assignments.
        Return True
    End Function

    ''' <summary>L'esito "completata" del catalogo degli esiti (creato se manca).</summary>
    Public Shared Function GetEsitoCompletata() As CCatalogo
        ' The method is shared, so callers can get the "completata" outcome without a work card,
        ' using the code "COMPL" in the outcome catalogue.
        Return CatalogoGlobale_Crea(NOME_CATALOGO_ESITI, "COMPL", "Completata", True, Nothing, True, False, "COMPL")
    End Function

    Public ReadOnly Property IsChiusa As Boolean
        Get
            ' The raw Id is checked instead of the linked element. Any non-zero outcome, not just
            ' "completata", counts as closed, and DataChiusura plays no part.
            Return Me.getCampo("Id_Esito").AsInteger <> 0
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is the formatted report date and the description, joined with " -
        ' ".
        Return Txt_ConcatenaStringa(FormattaData(Me.Data), Me.Descrizione, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vCond As String = ""
        If AssignedAndSet(Me.LinkCondominio) Then vCond = Me.LinkCondominio.Codice
        ' The long description puts the condominium code, when there is one, before the short
        ' description.
        Return Txt_ConcatenaStringa(vCond, Me.CreaDescrizioneBreve(vFromEditor), " - ")
    End Function

    Public ReadOnly Property Incarichi As CPerDetails
        Get
            ' The assignments list is filled on first access; ChiudiScheda reads it through this
            ' getter.
            Me.ElencoDettagli.Carica(fCollIncarichi, GetType(CSchedaLavoro_Incarico))
            Return fCollIncarichi
        End Get
    End Property

    Public ReadOnly Property UnitàImmobiliari As CPerDetails
        Get
            Me.ElencoDettagli.Carica(fCollUI, GetType(CSchedaLavoro_UI))
            Return fCollUI
        End Get
    End Property

    Public ReadOnly Property Sinistri As CPerDetails
        Get
            Me.ElencoDettagli.Carica(fCollSinistri, GetType(CSchedaLavoro_Sinistro))
            Return fCollSinistri
        End Get
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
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

    Public Property LinkSegnalatore As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Segnalatore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Segnalatore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsito As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Esito"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            ' Setting any outcome here makes IsChiusa True, even when DataChiusura stays unset.
            DirectCast(Me.getCampo("Id_Esito"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property DataChiusura As Date
        Get
            Return Me.getCampo("Data_Chiusura").AsDateTime
        End Get
        Set(value As Date)
            ' The closing date is stored as given. IsChiusa ignores it, so it does not affect the
            ' closed state.
            Me.getCampo("Data_Chiusura").AsDateTime = value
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

    Public Property Note As String
        Get
            Return Me.getCampo("Note").AsString
        End Get
        Set(value As String)
            Me.getCampo("Note").AsString = value
        End Set
    End Property

    Public Property Archiviato As Boolean
        Get
            Return Me.getCampo("Archiviato").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Archiviato").AsBoolean = value
        End Set
    End Property

    Public Property NonSpedireSuSito As Boolean
        Get
            Return Me.getCampo("Non_Spedire_Su_Sito").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Non_Spedire_Su_Sito").AsBoolean = value
        End Set
    End Property
End Class
