''' <summary>
''' The collections (payments received from the owners) of the chosen condominiums, years, person
''' and period: Dettagli lists them one row each; Registrazioni holds the entries themselves.
''' </summary>
Public Class CRegistrazioniIncassi
    Inherits CVirtualElement

    Private fCondomini As CPerCollection
    Private fEsercizi As CPerCollection
    ''' <summary>
    ''' fDettagli and fRegistrazioni stay Nothing until their properties are first read, and go back
    ''' to Nothing in EliminamiDallaMemoria.
    ''' </summary>
    Private fDettagli As CPerDetails
    Private fRegistrazioni As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Incassi"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True)
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
        fCondomini = New CPerCollection(GetType(CCondominio))
        fEsercizi = New CPerCollection(GetType(CEsercizio))
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        ' Each row is joined to this element through its Id_Padre field.
        lJoins.Add(New CPerJoin("Id_Padre", getCampo("Id"), "", "", ""))
        ' Not loaded automatically: the rows come only from CaricaDettagli.
        lDS.AggiungiDettagli(0, 0, GetType(CRegistrazioniIncassi_Dettaglio), lJoins, "Dettagli", False).AutoCaricamento = False
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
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

    Public ReadOnly Property Condomini As CPerCollection
        Get
            Return fCondomini
        End Get
    End Property

    Public ReadOnly Property Esercizi As CPerCollection
        Get
            Return fEsercizi
        End Get
    End Property

    Private Function Condizioni() As String
        ' Starts with Where and keeps only entries whose type item has the text of eTRC_Incasso's
        ' numeric value. Both queries using this must join catalogo as tr and esercizi under those
        ' names.
        Dim lSql As String = " Where tr.valore = " & MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)))
        Dim lCondomini As New CPerCollection(GetType(CCondominio))
        Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
        ' Only set elements are copied, so empty items in a filter never reach the IN list.
        For Each lEl As CPerElement In fCondomini
            If AssignedAndSet(lEl) Then lCondomini.AggiungiNuovo(lEl, -1, Nothing, True, Nothing, True)
        Next
        For Each lEl As CPerElement In fEsercizi
            If AssignedAndSet(lEl) Then lEsercizi.AggiungiNuovo(lEl, -1, Nothing, True, Nothing, True)
        Next
        If lCondomini.Count > 0 Then lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("esercizi.id_condominio", lCondomini, "id",,, False), " And ")
        If lEsercizi.Count > 0 Then lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("r.id_esercizio", lEsercizi, "id",,, False), " And ")
        ' The person's id is written into the SQL text as an integer. A Date.MinValue date adds no
        ' bound.
        If AssignedAndSet(Me.LinkAnagrafica) Then lSql &= " And r.id_anagrafica = " & CInt(Me.LinkAnagrafica.Id)
        If Me.DataInizio <> Date.MinValue Then lSql &= " And r.data >= " & MainDB.SqlDate(Me.DataInizio)
        If Me.DataFine <> Date.MinValue Then lSql &= " And r.data <= " & MainDB.SqlDate(Me.DataFine)
        Return lSql
    End Function

    ''' <summary>The rows of the collections found (loaded on first use; Ricarica reloads).</summary>
    Public ReadOnly Property Dettagli As CPerDetails
        Get
            ' Checked before ElencoDettagli.Carica runs, so the query below runs only on the first
            ' read, when fDettagli was still unassigned.
            Dim lRicalcola As Boolean = Not Assigned(fDettagli)
            ElencoDettagli.Carica(fDettagli, GetType(CRegistrazioniIncassi_Dettaglio), True)
            If lRicalcola Then CaricaDettagli()
            Return fDettagli
        End Get
    End Property

    Public Sub CaricaDettagli()
        Dim lSql As String
        ' The aliases id_registrazione_contabile and nome_esercizio match the field names of
        ' CRegistrazioniIncassi_Dettaglio, so each column loads into its field.
        lSql = "Select r.id as id_registrazione_contabile, r.id_anagrafica, r.id_esercizio, r.numero, r.data, r.descrizione, r.importo,"
        lSql &= " anagrafica.ragione_sociale, esercizi.nome as nome_esercizio"
        lSql &= " From registrazionicontabili r"
        lSql &= " Inner Join catalogo tr On tr.id = r.id_tipo"
        lSql &= " Inner Join esercizi On esercizi.id = r.id_esercizio"
        ' A left join, so entries with no person are still listed, with an empty name.
        lSql &= " Left Join anagrafica On anagrafica.id = r.id_anagrafica"
        lSql &= Condizioni()
        lSql &= " Order By r.data, r.numero"
        ' Needs fDettagli to exist; Dettagli and Cerca make sure it does before this runs.
        fDettagli.CaricaDaQuery(lSql, False, MainDB, GetType(CRegistrazioniIncassi_Dettaglio), "", True)
    End Sub

    ''' <summary>The collection entries of the chosen years (and condominiums, person, period).</summary>
    Public ReadOnly Property Registrazioni As CPerCollection
        Get
            ' Loaded once with the same conditions as the rows. Cerca and StampaRicevuta set it
            ' back to Nothing so the current filters apply.
            If fRegistrazioni Is Nothing Then
                fRegistrazioni = New CPerCollection(True, Me, MainDB)
                fRegistrazioni.CaricaDaQuery("Select r.* From registrazionicontabili r Inner Join catalogo tr On tr.id = r.id_tipo Inner Join esercizi On esercizi.id = r.id_esercizio" & Condizioni() & " Order By r.data, r.numero",
                                             False, MainDB, GetType(CRegistrazioneContabile))
            End If
            Return fRegistrazioni
        End Get
    End Property

    ''' <summary>Drops what was loaded, so that the next use reads it again.</summary>
    Public Sub EliminamiDallaMemoria(ByVal vSender As Object)
        If fRegistrazioni IsNot Nothing Then fRegistrazioni.Clear()
        fRegistrazioni = Nothing
        If fDettagli IsNot Nothing Then fDettagli.Clear()
        fDettagli = Nothing
        ' The filters are emptied too, so the next load has no condominium or year condition.
        fCondomini.Clear()
        fEsercizi.Clear()
    End Sub

    ''' <summary>The window's commands: Cerca lists the collections the filter selects, Stampa ricevuta prints their receipts.</summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim lProcedure As CPerProcedureList = Sender
        ' Without a procedure list, no command is added.
        If Not Assigned(lProcedure) Then Exit Sub
        Dim lProcedura As New CPerProcedura(Me)
        lProcedura.Nome = "Cerca"
        lProcedura.EventManager.OnEvent = AddressOf Cerca
        lProcedure.Add(lProcedura)
        lProcedura = New CPerProcedura(Me)
        lProcedura.Nome = "Stampa ricevuta"
        lProcedura.EventManager.OnEvent = AddressOf StampaRicevuta
        lProcedure.Add(lProcedura)
    End Sub

    ''' <summary>Reads again the collections the filter selects into Dettagli (the window's list).</summary>
    Public Sub Cerca(ByVal vSender As Object)
        fRegistrazioni = Nothing
        ' Reading Dettagli creates the list, and loads it the first time. It is then cleared and
        ' loaded again, so the rows reflect the current filters.
        Dettagli.Clear()
        CaricaDettagli()
    End Sub

    ''' <summary>The receipts (frmOS_RicevutaVersamento) of the payments of the collections the filter selects.</summary>
    Public Sub StampaRicevuta(ByVal vSender As Object)
        ' Forces the entries to be read again with the current filters.
        fRegistrazioni = Nothing
        Dim lPagamenti As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))
        For Each lReg As CRegistrazioneContabile In Me.Registrazioni
            ' For each entry, only the payments returned by Validi(True) are collected.
            For Each lPag As CRegistrazioneContabile_Pagamento In lReg.Pagamenti.Validi(True)
                lPagamenti.AggiungiNuovo(lPag, -1, Nothing, True, Nothing, True)
            Next
        Next
        Dim lCondominio As CCondominio = Nothing
        ' The condominium of the first payment's entry's year is used for the whole print, or
        ' Nothing when there are no payments.
        If lPagamenti.Count > 0 Then lCondominio = CType(lPagamenti(0), CRegistrazioneContabile_Pagamento).LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(New rptRicevutaVersamento, MainInstaller.AnagraficaStudio.Id, lCondominio, Nothing, "RICEVUTA DI VERSAMENTO")
        ' All the collected payments go to one receipt window, including when the collection is
        ' empty.
        Call New frmOS_RicevutaVersamento().Mostra("RICEVUTA DI VERSAMENTO", lOpzioni, lPagamenti, False)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Incassi"
    End Function
End Class
