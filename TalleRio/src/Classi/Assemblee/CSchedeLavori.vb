''' <summary>
''' L'elenco delle schede lavori dalla data DataInizio, filtrato per condomini, segnalatore,
''' fornitore degli incarichi e schede ancora aperte.
''' </summary>
Public Class CSchedeLavori
    Inherits CVirtualElement

    ''' <summary>
    ''' Holds the condominiums selected as a filter. It is created on first access by the Condomini
    ''' property.
    ''' </summary>
    Private fCondomini As CPerCollection
    ''' <summary>
    ''' Holds the cached rows of the list. GetDettagli fills it and refills it on request.
    ''' </summary>
    Private fDettagli As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeSingolo = "Elenco schede lavori"
        With Me.ElencoCampi
            ' When empty, this leaves the date filter out of the query in GetDettagli.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Dal")
            .CreaEAggiungiCampoLinker("Id_Segnalatore", PerFieldType.ftInteger, GetType(CAnagrafica), "Segnalatore", 0, True)
            .CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True)
            .CreaEAggiungiCampo("Solo_Aperte", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "Solo schede aperte")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDettagliParent As CPerCollDetails = vSender
        ' The detail is registered with no joins and with automatic loading off, so its rows come
        ' only from the query in GetDettagli.
        lDettagliParent.AggiungiDettagli(0, 0, GetType(CSchedeLavori_Dettaglio), New CPerListaJoins, "Schede lavori", False).AutoCaricamento = False
        ' The list opens already filled with the filters set by the caller.
        GetDettagli(True)
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        Dim vProcedure As CPerProcedureList
        Dim vProcedura As CPerProcedura
        MyBase.DoLoadProcedure(Sender)
        vProcedure = Sender
        If Assigned(vProcedure) Then
            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Aggiorna elenco"
            vProcedura.EventManager.OnEvent = AddressOf AggiornaElenco
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Nuova scheda lavoro"
            vProcedura.EventManager.OnEvent = AddressOf NuovaSchedaLavoro
            vProcedure.Add(vProcedura)
        End If
    End Sub

    ''' <summary>Rilegge l'elenco con i filtri correnti.</summary>
    Private Sub AggiornaElenco(ByVal vSender As Object)
        GetDettagli(True)
    End Sub

    ''' <summary>
    ''' Apre una nuova scheda lavoro, con il segnalatore dell'elenco e il condominio se ce n'è uno
    ''' solo tra quelli filtrati; se salvata, rilegge l'elenco.
    ''' </summary>
    Private Sub NuovaSchedaLavoro(ByVal vSender As Object)
        Dim vScheda As New CSchedaLavoro
        ' The condominium is prefilled only when exactly one is selected. With none or several
        ' selected, the new work order has no condominium.
        If Me.Condomini.Count = 1 Then vScheda.LinkCondominio = Me.Condomini(0)
        If AssignedAndSet(Me.LinkSegnalatore) Then vScheda.LinkSegnalatore = Me.LinkSegnalatore
        ' The list is re-read only when the modal edit returns True; a cancelled edit leaves it
        ' unchanged.
        If vScheda.RichiamaModificaModale(vSender, Nothing) Then GetDettagli(True)
    End Sub

    ''' <summary>Le schede con i filtri correnti (ricaricate con pRicarica).</summary>
    Public Function GetDettagli(Optional ByVal pRicarica As Boolean = False) As CPerDetails
        ' The reload decision is taken before Carica runs. That way a first call, made while
        ' fDettagli is still unassigned, still triggers the query.
        Dim lRicarica As Boolean = Not Assigned(fDettagli) OrElse pRicarica
        ElencoDettagli.Carica(fDettagli, GetType(CSchedeLavori_Dettaglio), True)
        If lRicarica Then
            ' Values are collected in the order their placeholders are issued, so each "@pN" name
            ' matches position N of the array passed to CaricaTabella.
            Dim lValori As New List(Of Object)
            Dim lSql As String = "SELECT SchedeLavori.Id AS Id_Scheda_Lavoro, SchedeLavori.Data AS Data, SchedeLavori.Descrizione AS Descrizione,"
            lSql &= " Condomini.Codice AS Codice_Condominio, Catalogo.Descrizione AS Tipo, SchedeLavori.Data_Chiusura AS Data_Chiusura"
            lSql &= " FROM SchedeLavori"
            lSql &= " LEFT JOIN Condomini ON Condomini.Id = SchedeLavori.Id_Condominio"
            lSql &= " LEFT JOIN Catalogo ON Catalogo.Id = SchedeLavori.Id_Tipo"
            ' Archived work orders are always excluded, and this value always becomes @p0.
            lSql &= " WHERE SchedeLavori.Archiviato = " & Parametro(lValori, "N")
            ' Only the date part is compared, so a start date with a time still includes work
            ' orders from that whole day.
            If Me.DataInizio <> Date.MinValue Then lSql &= " AND SchedeLavori.Data >= " & Parametro(lValori, Me.DataInizio.Date)
            ' A work order counts as open when its outcome is null or 0. This condition uses no
            ' parameter.
            If Me.SoloAperte Then lSql &= " AND COALESCE(SchedeLavori.Id_Esito, 0) = 0"
            ' An empty selection adds no condition and shows every condominium. With a start date
            ' and two condominiums selected, the clause becomes "IN (@p2, @p3)".
            If Me.Condomini.Count > 0 Then
                Dim lIds As New List(Of String)
                For Each lCond As CPerElement In Me.Condomini
                    lIds.Add(Parametro(lValori, lCond.Id))
                Next
                lSql &= " AND SchedeLavori.Id_Condominio IN (" & String.Join(", ", lIds) & ")"
            End If
            If AssignedAndSet(Me.LinkSegnalatore) Then lSql &= " AND SchedeLavori.Id_Segnalatore = " & Parametro(lValori, Me.LinkSegnalatore.Id)
            If AssignedAndSet(Me.LinkFornitore) Then
                ' A work order matches when any of its incarichi has that supplier. Because this
                ' is an IN subquery rather than a join, a work order with several such incarichi
                ' is still listed once.
                lSql &= " AND SchedeLavori.Id IN (SELECT Id_Scheda_Lavoro FROM SchedeLavoriIncarichi WHERE Id_Fornitore = " & Parametro(lValori, Me.LinkFornitore.Id) & ")"
            End If
            ' Rows are ordered newest date first, then by condominium code, with Id breaking the
            ' remaining ties.
            lSql &= " ORDER BY SchedeLavori.Data DESC, Condomini.Codice, SchedeLavori.Id"
            ' The column aliases in the query are the same names as the fields declared in
            ' CSchedeLavori_Dettaglio.
            fDettagli.CaricaDaTabella(MainDB.CaricaTabella(lSql, lValori.ToArray), GetType(CSchedeLavori_Dettaglio))
        End If
        Return fDettagli
    End Function

    Private Shared Function Parametro(ByVal pValori As List(Of Object), ByVal pValore As Object) As String
        pValori.Add(pValore)
        Return "@p" & (pValori.Count - 1)
    End Function

    Public ReadOnly Property Dettagli As CPerDetails
        Get
            ' Reading this property never forces a reload; it only queries when the list has not
            ' been loaded yet.
            Return GetDettagli(False)
        End Get
    End Property

    ''' <summary>I condomini di cui mostrare le schede (vuota: tutti).</summary>
    Public ReadOnly Property Condomini As CPerCollection
        Get
            ' The collection is created on first use, so Condomini never returns Nothing.
            If fCondomini Is Nothing Then fCondomini = New CPerCollection(GetType(CCondominio), Me, MainDB)
            Return fCondomini
        End Get
    End Property

    Public Property LinkSegnalatore As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Segnalatore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Segnalatore"), CPerLinkField).LinkedElement = value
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

    Public Property DataInizio As Date
        Get
            Return Me.getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property SoloAperte As Boolean
        Get
            Return Me.getCampo("Solo_Aperte").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Solo_Aperte").AsBoolean = value
        End Set
    End Property
End Class
