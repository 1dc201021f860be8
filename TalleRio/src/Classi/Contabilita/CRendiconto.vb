''' <summary>
''' A statement request: the condominiums and the period whose expense entries are listed, and the
''' expense lines found (Dettagli). A chapter fills it with its own lines (CCapitolo.Rendiconto).
''' </summary>
Public Class CRendiconto
    Inherits CVirtualElement

    ''' <summary>
    ''' fCondomini filters only Cerca. fDettagli starts as an empty collection, so GetTotale gives 0
    ''' before any load; CaricaDettagliCapitolo replaces it rather than adding to it.
    ''' </summary>
    Private fCondomini As CPerCollection
    Private fDettagli As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Rendiconto"
        With ElencoCampi
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
        fCondomini = New CPerCollection(GetType(CCondominio))
        fDettagli = New CPerCollection(GetType(CRegistrazioneContabile_Dettaglio))
    End Sub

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

    Public ReadOnly Property Dettagli As CPerCollection
        Get
            Return fDettagli
        End Get
    End Property

    ''' <summary>Loads the expense lines of the chapter's sub-accounts dated within the period.</summary>
    Public Sub CaricaDettagliCapitolo(ByVal pCapitolo As CCapitolo, ByVal pSoloConsuntivo As Boolean)
        ' Condominiums are not applied here. Only the chapter, the dates and, with
        ' pSoloConsuntivo, the entry type select the lines.
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CRegistrazioneContabile_Dettaglio))
        lColl.ListaOrdinamenti.Clear()
        ' Filters whose value is a column link the tables: here the sub-account to the line, and
        ' below the entry to the line. The next filter keeps only sub-accounts of pCapitolo, which
        ' must not be Nothing.
        lColl.ListaCondizioni.AggiungiFiltro("sottocapitoli", "id", " = ", "registrazionicontabilidettagli.id_sottocapitolo")
        lColl.ListaCondizioni.AggiungiFiltro("sottocapitoli", "id_capitolo", " = ", pCapitolo.Id)
        lColl.ListaCondizioni.AggiungiFiltro("registrazionicontabili", "id", " = ", "registrazionicontabilidettagli.id_registrazione_contabile")
        ' The dates compared are the entry's, not the line's, and both bounds are included. Unset
        ' dates add no bound.
        If Me.DataInizio <> Date.MinValue Then lColl.ListaCondizioni.AggiungiFiltro("registrazionicontabili", "data", " >= ", MainDB.SqlDate(Me.DataInizio))
        If Me.DataFine <> Date.MinValue Then lColl.ListaCondizioni.AggiungiFiltro("registrazionicontabili", "data", " <= ", MainDB.SqlDate(Me.DataFine))
        ' Restricts to entries whose type, reached through the catalog row linked by id_tipo, has
        ' the eTRC_Consuntivo value as text.
        If pSoloConsuntivo Then
            lColl.ListaCondizioni.AggiungiFiltro("catalogo", "id", " = ", "registrazionicontabili.id_tipo")
            lColl.ListaCondizioni.AggiungiFiltro("catalogo", "valore", " = ", MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo))))
        End If
        lColl.Carica()
        ' The new collection replaces the old one even when empty, so GetTotale then gives 0.
        fDettagli = lColl
    End Sub

    ''' <summary>The total of the lines loaded.</summary>
    Public Function GetTotale() As Decimal
        Dim lTotale As Decimal = 0
        ' Adds each line's Importo as stored, sign included. For example, lines of 120 and -20
        ' give 100.
        For Each lDettaglio As CRegistrazioneContabile_Dettaglio In fDettagli
            lTotale += lDettaglio.Importo
        Next
        Return lTotale
    End Function

    ''' <summary>The window's list: the expense entries of the condominiums and period, filled by Cerca.</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        ' Filled only by Cerca, which finds the list by the name "Registrazioni".
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CRegistrazioneContabile), Nothing, "Registrazioni", False).AutoCaricamento = False
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim lProcedure As CPerProcedureList = Sender
        If Not Assigned(lProcedure) Then Exit Sub
        Dim lProcedura As New CPerProcedura(Me)
        lProcedura.Nome = "Cerca"
        lProcedura.EventManager.OnEvent = AddressOf Cerca
        lProcedure.Add(lProcedura)
    End Sub

    ''' <summary>Reads into the window's list the expense entries of the chosen condominiums (all when none) dated within the period.</summary>
    Public Sub Cerca(ByVal vSender As Object)
        ' The results go straight into the window's list and are not kept in fDettagli, so
        ' GetTotale never counts them.
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CRegistrazioneContabile))
        lColl.ListaOrdinamenti.Clear()
        ' Only entries whose type has the eTRC_Consuntivo value pass.
        lColl.ListaCondizioni.AggiungiFiltro("catalogo", "id", " = ", "registrazionicontabili.id_tipo")
        lColl.ListaCondizioni.AggiungiFiltro("catalogo", "valore", " = ", MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo))))
        ' Joins the ids of the set condominiums with commas: ids 3 and 7 give "3, 7" and the
        ' filter In (3, 7). With none set the string is empty, the year join and filter are
        ' skipped, and every condominium passes.
        Dim lIdCondomini As String = String.Join(", ", fCondomini.Cast(Of CPerElement).Where(Function(c) AssignedAndSet(c)).Select(Function(c) CStr(CInt(c.Id))))
        If lIdCondomini <> "" Then
            lColl.ListaCondizioni.AggiungiFiltro("esercizi", "id", " = ", "registrazionicontabili.id_esercizio")
            lColl.ListaCondizioni.AggiungiFiltro("esercizi", "id_condominio", " In ", "(" & lIdCondomini & ")")
        End If
        ' An empty table name puts the filter on the main table. Both dates are included.
        If Me.DataInizio <> Date.MinValue Then lColl.ListaCondizioni.AggiungiFiltro("", "Data", " >= ", MainDB.SqlDate(Me.DataInizio))
        If Me.DataFine <> Date.MinValue Then lColl.ListaCondizioni.AggiungiFiltro("", "Data", " <= ", MainDB.SqlDate(Me.DataFine))
        ' The default ordering was cleared above, so entries come by date alone.
        lColl.ListaOrdinamenti.Add("Data")
        lColl.Carica()
        Dim lElenco As CPerDetails = ElencoDettagli.TrovaDalNome("Registrazioni")
        lElenco.Clear()
        For Each lReg As CRegistrazioneContabile In lColl
            lElenco.AggiungiNuovo(lReg, -1, Nothing, True, Nothing, True)
        Next
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Rendiconto dal " & FormattaData(Me.DataInizio, eTipoFormatoData.eTFD_Italiano) & " al " & FormattaData(Me.DataFine, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
