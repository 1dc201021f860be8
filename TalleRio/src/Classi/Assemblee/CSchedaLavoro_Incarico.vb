''' <summary>
''' Un incarico di una scheda lavoro a un fornitore, con la data prevista di completamento (che va
''' in agenda finché l'incarico non ha un esito) e gli interventi svolti.
''' </summary>
Public Class CSchedaLavoro_Incarico
    Inherits CPerElement

    Private fCollInterventi As CPerDetails

    Public Sub New()
        MyBase.New()
        ' The table name set here also feeds the sequence name below, so for this class the
        ' sequence is "SeqSchedeLavoriIncarichi".
        Me.NomeTabella = "SchedeLavoriIncarichi"
        Me.DescrizioneTabella = "Incarichi delle schede lavori"
        Me.NomeSingolo = "Incarico"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        ' Turns on agenda handling for the incarico; the entry itself is built in AggiornaInAgenda
        ' below.
        Me.GestisciAgenda = True
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Scheda_Lavoro", PerFieldType.ftInteger, GetType(CSchedaLavoro))
            .CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True)
            ' Unlike the two completion dates, the assignment date is created with Today as its
            ' default value.
            .CreaEAggiungiCampo("Data_Incarico", PerFieldType.ftDateTime, 0, False, False, Today, Nothing, "Data incarico")
            ' This is the date that AggiornaInAgenda puts in the agenda. While it is empty, no
            ' agenda entry is built for the incarico.
            .CreaEAggiungiCampo("Data_Completamento_Previsto", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Completamento previsto")
            ' The actual completion date plays no part in the agenda entry, which counts as
            ' completed only through Id_Esito.
            .CreaEAggiungiCampo("Data_Completamento", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Completato il")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione")
            .CreaEAggiungiCampo("Note", PerFieldType.ftString, -1, False, True, "", Nothing, "Note")
            ' The outcome can be chosen only from the catalog named by
            ' CSchedaLavoro.NOME_CATALOGO_ESITI. Once an outcome is set, AggiornaInAgenda marks
            ' the agenda entry as completed.
            .CreaEAggiungiCampoLinker("Id_Esito", PerFieldType.ftInteger, GetType(CCatalogo), "Esito", 0, True, False, 0, CSchedaLavoro.NOME_CATALOGO_ESITI)
        End With
    End Sub

    ''' <summary>
    ''' Registers the "Interventi" detail list. The Interventi property later loads this list into
    ''' fCollInterventi.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vCollDettagli = DirectCast(vSender, CPerCollDetails)
        vListaJoins = New CPerListaJoins
        ' Child rows are matched on their Id_Scheda_Lavoro_Incarico column against this incarico's
        ' Id field. That column is the parent link declared in CSchedaLavoro_Intervento.
        vListaJoins.Add(New CPerJoin("Id_Scheda_Lavoro_Incarico", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CSchedaLavoro_Intervento), vListaJoins, "Interventi")
    End Sub

    ''' <summary>
    ''' La scadenza in agenda dell'incarico, alla data prevista di completamento; completata quando
    ''' l'incarico ha un esito.
    ''' </summary>
    Public Overrides Function AggiornaInAgenda(ByVal vSender As Object) As CPerCollection
        ' The agenda elements of this incarico are loaded into vColl first. vColl is returned even
        ' when the early exit below builds no new entry.
        Dim vColl As New CPerCollection(True, Me, GestoreDb)
        vColl.CaricaElementi(GetType(CMSAgenda_Elemento), , False, TipoCaricamentoFigli.Delegato)
        ' An empty expected date reads as Date.MinValue. In that case the method returns the
        ' loaded collection without adding an entry.
        If Me.DataCompletamentoPrevisto = Date.MinValue Then Return vColl

        Dim vCatalogo As CCatalogo = MainAgenda().GetCatalogoTipo(CMSGestoreAgenda.eTipoAgenda.eTA_SchedaLavoro_Incarico)
        ' The entry is fetched for this incarico's catalog type and refilled on every call, so
        ' edits to the incarico are carried into the agenda.
        Dim vScad As CMSAgenda_Elemento = GetElementoInAgenda(GetType(CMSAgenda_Elemento), vCatalogo)
        Dim vDescrizione As String = "Incarico"
        ' For a supplier with RagioneSociale "ABC" and Descrizione "Tetto" the text becomes
        ' "Incarico a ABC: Tetto". With neither set, it stays "Incarico".
        If AssignedAndSet(Me.LinkFornitore) Then vDescrizione &= " a " & Me.LinkFornitore.RagioneSociale
        If Me.Descrizione <> "" Then vDescrizione &= ": " & Me.Descrizione
        ' Condominium and priority are copied from the work order only when one is linked;
        ' otherwise the entry keeps what it already held.
        If AssignedAndSet(Me.LinkSchedaLavoro) Then
            vScad.LinkCondominio = Me.LinkSchedaLavoro.LinkCondominio
            vScad.LinkPriorita = Me.LinkSchedaLavoro.LinkPriorita
        End If
        vScad.Annotazioni = Me.Note
        vScad.Inizializza(Me, Me.DataCompletamentoPrevisto, Date.MinValue, vDescrizione, vCatalogo)
        ' Completion follows the outcome, not Data_Completamento. Filling in only the completion
        ' date leaves the agenda entry open.
        vScad.Completato = AssignedAndSet(Me.LinkEsito)
        vColl.AggiungiNuovo(vScad)
        Return vColl
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vFornitore As String = ""
        If AssignedAndSet(Me.LinkFornitore) Then vFornitore = Me.LinkFornitore.RagioneSociale
        ' Joins the formatted assignment date and the supplier's name with " - ". With no supplier
        ' linked, an empty name is passed.
        Return Txt_ConcatenaStringa(FormattaData(Me.DataIncarico), vFornitore, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long description is the short one followed by the free-text description, joined the
        ' same way.
        Return Txt_ConcatenaStringa(Me.CreaDescrizioneBreve(vFromEditor), Me.Descrizione, " - ")
    End Function

    Public ReadOnly Property Interventi As CPerDetails
        Get
            ' Every read goes through ElencoDettagli.Carica with the cached field, using the
            ' "Interventi" detail registered in DoLoadDetails.
            Me.ElencoDettagli.Carica(fCollInterventi, GetType(CSchedaLavoro_Intervento))
            Return fCollInterventi
        End Get
    End Property

    Public Property LinkSchedaLavoro As CSchedaLavoro
        Get
            ' The field name must match the one used in the constructor, because the cast to
            ' CPerLinkField depends on it.
            Return DirectCast(Me.getCampo("Id_Scheda_Lavoro"), CPerLinkField).LinkedElement
        End Get
        Set(value As CSchedaLavoro)
            DirectCast(Me.getCampo("Id_Scheda_Lavoro"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFornitore As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Fornitore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Fornitore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsito As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Esito"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Esito"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property DataIncarico As Date
        Get
            Return Me.getCampo("Data_Incarico").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Incarico").AsDateTime = value
        End Set
    End Property

    Public Property DataCompletamentoPrevisto As Date
        Get
            ' An empty value reads as Date.MinValue, which is what AggiornaInAgenda tests before
            ' building an entry.
            Return Me.getCampo("Data_Completamento_Previsto").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Completamento_Previsto").AsDateTime = value
        End Set
    End Property

    Public Property DataCompletamento As Date
        Get
            Return Me.getCampo("Data_Completamento").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Completamento").AsDateTime = value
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
End Class
