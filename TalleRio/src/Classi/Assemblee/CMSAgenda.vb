''' <summary>
''' L'agenda come la mostra frmAgenda: le scadenze non completate dalla data DataInizio (fino a
''' DataFine, se data), filtrate per condominio, esercizio, priorità, amministratore (il
''' rappresentante fiscale del condominio), fornitore degli incarichi e tipo di scheda lavoro; con
''' SoloPromemoriaScaduti le sole scadenze il cui promemoria è scaduto oggi.
''' </summary>
Public Class CMSAgenda
    Inherits CVirtualElement

    ''' <summary>
    ''' Caches the scheduled items. It stays Nothing until GetDettagli first runs.
    ''' </summary>
    Private fDettagli As CPerDetails

    ''' <summary>
    ''' This element is virtual: its fields only hold the filters that GetDettagli turns into SQL
    ''' conditions.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.NomeSingolo = "Agenda"
        With Me.ElencoCampi
            ' A date left at Date.MinValue means no limit on that side.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Dal")
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Al")
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "Amministratore", 0, True)
            .CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True)
            ' Both catalogue links are limited to the work-order catalogues named by the
            ' CSchedaLavoro constants.
            .CreaEAggiungiCampoLinker("Id_Tipo_Scheda_Lavoro", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo scheda lavoro", 0, True, False, 0, CSchedaLavoro.NOME_CATALOGO_TIPI)
            .CreaEAggiungiCampoLinker("Id_Priorita", PerFieldType.ftInteger, GetType(CCatalogo), "Priorità", 0, True, False, 0, CSchedaLavoro.NOME_CATALOGO_PRIORITA)
            .CreaEAggiungiCampo("Solo_Promemoria_Scaduti", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "Solo promemoria scaduti")
        End With
    End Sub

    ''' <summary>Apre l'agenda in frmAgenda.</summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        ' Maps this class's name to frmAgenda before the base call opens the editor.
        MainController.RegistraForm(GetType(CMSAgenda).Name, "frmAgenda")
        MyBase.RichiamaModifica(vSender, vCallerObject)
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDettagliParent As CPerCollDetails = vSender
        ' The list has no join, and automatic loading is turned off. Its rows come only from the
        ' query in GetDettagli.
        lDettagliParent.AggiungiDettagli(0, 0, GetType(CMSAgenda_VirtualDettaglio), New CPerListaJoins, "Scadenze", False).AutoCaricamento = False
    End Sub

    ''' <summary>Le scadenze dell'agenda con i filtri correnti (ricaricate con pRicarica).</summary>
    Public Function GetDettagli(Optional ByVal pRicarica As Boolean = False) As CPerDetails
        ' This is checked before Carica, because afterwards fDettagli may already be set and a
        ' first load would then be missed.
        Dim lRicarica As Boolean = Not Assigned(fDettagli) OrElse pRicarica
        ElencoDettagli.Carica(fDettagli, GetType(CMSAgenda_VirtualDettaglio), True)
        If lRicarica Then
            Dim lValori As New List(Of Object)
            Dim lSql As String = "SELECT AgendaElementi.Id AS Id_Elemento_Agenda, AgendaElementi.Id_Tipo AS Id_Tipo,"
            lSql &= " AgendaElementi.Data_Inizio AS Data, AgendaElementi.Descrizione AS Descrizione,"
            lSql &= " Catalogo.Descrizione AS Tipo, Condomini.Codice AS Codice_Condominio, Condomini.Nome AS Nome_Condominio,"
            lSql &= " AgendaElementi.Id_Priorita AS Id_Priorita, AgendaElementi.Data_Promemoria AS Data_Promemoria"
            lSql &= " FROM AgendaElementi"
            lSql &= " LEFT JOIN Catalogo ON Catalogo.Id = AgendaElementi.Id_Tipo"
            lSql &= " LEFT JOIN Condomini ON Condomini.Id = AgendaElementi.Id_Condominio"
            ' Every value goes through Parametro, so the placeholders @p0, @p1... follow the order
            ' of lValori.
            lSql &= " WHERE AgendaElementi.Completato = " & Parametro(lValori, "N")
            If Me.SoloPromemoriaScaduti Then
                ' Keeps only items whose reminder date is today or earlier; items with no reminder
                ' date are excluded.
                lSql &= " AND AgendaElementi.Data_Promemoria IS NOT NULL AND AgendaElementi.Data_Promemoria <= " & Parametro(lValori, Today)
            End If
            ' Only the date part is used, so a start time of day is ignored.
            If Me.DataInizio <> Date.MinValue Then lSql &= " AND AgendaElementi.Data_Inizio >= " & Parametro(lValori, Me.DataInizio.Date)
            ' The end date is inclusive: for example, a DataFine of 10 March 15:30 gives "< 11
            ' March 00:00", which takes in all of 10 March.
            If Me.DataFine <> Date.MinValue Then lSql &= " AND AgendaElementi.Data_Inizio < " & Parametro(lValori, Me.DataFine.Date.AddDays(1))
            If AssignedAndSet(Me.GetCondominio) Then lSql &= " AND AgendaElementi.Id_Condominio = " & Parametro(lValori, Me.GetCondominio.Id)
            If AssignedAndSet(Me.LinkEsercizio) Then lSql &= " AND AgendaElementi.Id_Esercizio = " & Parametro(lValori, Me.LinkEsercizio.Id)
            If AssignedAndSet(Me.LinkPriorita) Then lSql &= " AND AgendaElementi.Id_Priorita = " & Parametro(lValori, Me.LinkPriorita.Id)
            ' The administrator filter works through the condominium's fiscal representative.
            ' Items with no condominium get NULL from the LEFT JOIN and are therefore excluded.
            If AssignedAndSet(Me.LinkAmministratore) Then lSql &= " AND Condomini.Id_Rappresentante_Fiscale = " & Parametro(lValori, Me.LinkAmministratore.Id)
            If AssignedAndSet(Me.LinkFornitore) OrElse AssignedAndSet(Me.LinkTipoSchedaLavoro) Then
                ' Supplier and job type only concern the work-order assignments.
                lSql &= " AND AgendaElementi.Nome_Classe = " & Parametro(lValori, GetType(CSchedaLavoro_Incarico).Name)
                ' The subquery keeps the assignments whose work order matches the supplier filter,
                ' the type filter, or both.
                lSql &= " AND AgendaElementi.Id_Oggetto IN (SELECT SchedeLavoriIncarichi.Id FROM SchedeLavoriIncarichi, SchedeLavori"
                lSql &= " WHERE SchedeLavori.Id = SchedeLavoriIncarichi.Id_Scheda_Lavoro"
                If AssignedAndSet(Me.LinkFornitore) Then lSql &= " AND SchedeLavoriIncarichi.Id_Fornitore = " & Parametro(lValori, Me.LinkFornitore.Id)
                If AssignedAndSet(Me.LinkTipoSchedaLavoro) Then lSql &= " AND SchedeLavori.Id_Tipo = " & Parametro(lValori, Me.LinkTipoSchedaLavoro.Id)
                lSql &= ")"
            End If
            lSql &= " ORDER BY AgendaElementi.Data_Inizio, Condomini.Codice, AgendaElementi.Id"
            ' The parameter array is passed in the same order as the placeholders were added.
            fDettagli.CaricaDaTabella(MainDB.CaricaTabella(lSql, lValori.ToArray), GetType(CMSAgenda_VirtualDettaglio))
        End If
        Return fDettagli
    End Function

    Private Shared Function Parametro(ByVal pValori As List(Of Object), ByVal pValore As Object) As String
        pValori.Add(pValore)
        Return "@p" & (pValori.Count - 1)
    End Function

    Public ReadOnly Property Dettagli As CPerDetails
        Get
            ' Returns the cached list, which is reloaded only on its first use.
            Return GetDettagli(False)
        End Get
    End Property

    Public Function GetCondominio() As CCondominio
        ' Simply returns LinkCondominio, which is the condominium used as the agenda filter.
        Return Me.LinkCondominio
    End Function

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

    Public Property LinkAmministratore As CAmministratore
        Get
            Return DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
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

    Public Property LinkTipoSchedaLavoro As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Scheda_Lavoro"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Scheda_Lavoro"), CPerLinkField).LinkedElement = value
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

    ''' <summary>La priorità da mostrare (Nothing: tutte).</summary>
    Public Property LinkPriorita As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Priorita"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Priorita"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property SoloPromemoriaScaduti As Boolean
        Get
            ' When this is true, the reminder condition is added on top of the other filters.
            Return Me.getCampo("Solo_Promemoria_Scaduti").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Solo_Promemoria_Scaduti").AsBoolean = value
        End Set
    End Property
End Class
