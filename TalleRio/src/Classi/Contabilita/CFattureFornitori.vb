''' <summary>
''' The suppliers' invoices: those of the chosen supplier (its details), or, through GetFatture,
''' filtered by supplier, condominium and date. UltimoPagamento_DataOperazione makes the last
''' payment of an invoice be read by operation date instead of value date.
''' </summary>
Public Class CFattureFornitori
    Inherits CVirtualElement

    Private fCollFatture As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Fatture fornitori"
        NomeSingolo = "Fatture fornitori"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True, False, 0, "", "")
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", "")
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null")
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null")
            .CreaEAggiungiCampo("Ultimo_Pagamento_Data_Operazione", PerFieldType.ftStrBool, 1, False, True, "N")
        End With
        Me.getCampo("Id_Anagrafica").EventManager.OnControlChange = New CFieldEventManager.ControlChangeEvent(AddressOf Cerca)
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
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

    Public Property UltimoPagamento_DataOperazione As Boolean
        Get
            Return Me.getCampo("Ultimo_Pagamento_Data_Operazione").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Ultimo_Pagamento_Data_Operazione").AsBoolean = value
        End Set
    End Property

    ''' <summary>The invoices of the chosen supplier, joined by its Id, by date.</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Anagrafica", getCampo("Id_Anagrafica")))
        DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CFattura), vJoins, "Fatture").ListaOrdinamenti.Add("Data")
    End Sub

    Public ReadOnly Property Fatture As CPerDetails
        Get
            ElencoDettagli.Carica(fCollFatture, GetType(CFattura))
            Return fCollFatture
        End Get
    End Property

    ''' <summary>The invoices filtered by supplier, condominium (through the entry's year) and date, by date.</summary>
    Public Function GetFatture() As CPerCollection
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CFattura))
        lColl.LimitaRecordRisultati = False
        lColl.ListaOrdinamenti.Clear()
        If AssignedAndSet(Me.LinkAnagrafica) Then lColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", Me.LinkAnagrafica.Id)
        If AssignedAndSet(Me.LinkCondominio) Then
            lColl.ListaCondizioni.AggiungiFiltro("registrazionicontabili", "id", " = ", "fatture.id_registrazione_contabile")
            lColl.ListaCondizioni.AggiungiFiltro("esercizi", "id", " = ", "registrazionicontabili.id_esercizio")
            lColl.ListaCondizioni.AggiungiFiltro("esercizi", "id_condominio", " = ", Me.LinkCondominio.Id)
        End If
        If Me.DataInizio <> Date.MinValue Then lColl.ListaCondizioni.AggiungiFiltro("", "Data", " >= ", MainDB.SqlDate(Me.DataInizio))
        If Me.DataFine <> Date.MinValue Then lColl.ListaCondizioni.AggiungiFiltro("", "Data", " <= ", MainDB.SqlDate(Me.DataFine))
        lColl.ListaOrdinamenti.Add("Fatture.Data")
        lColl.Carica()
        Return lColl
    End Function

    ''' <summary>The window's Cerca (and a supplier chosen in it): the invoices GetFatture finds, read into the window's list.</summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim lCerca As New CPerProcedura(Me)
        lCerca.Nome = "Cerca"
        lCerca.EventManager.OnEvent = Sub(vSender As Object) Cerca(vSender)
        CType(Sender, CPerProcedureList).Add(lCerca)
    End Sub

    Public Sub Cerca(ByRef vSender As Object)
        ' Read by the query (not added one by one): an added row would take the supplier of the list's join.
        ElencoDettagli.TrovaDalNome("Fatture").CaricaDaQuery(GetFatture().CostruisciSql(), False, MainDB, GetType(CFattura))
    End Sub

    ''' <summary>
    ''' The date of the last payment of pFattura's entry: of the operation with
    ''' UltimoPagamento_DataOperazione, else of the due date; Date.MinValue when unpaid.
    ''' </summary>
    Public Function GetDataUltimoPagamento(ByVal pFattura As CFattura) As Date
        Dim lData As Date = Date.MinValue
        If Not AssignedAndSet(pFattura) OrElse Not AssignedAndSet(pFattura.LinkRegistrazioneContabile) Then Return lData
        For Each lPag As CRegistrazioneContabile_Pagamento In pFattura.LinkRegistrazioneContabile.Pagamenti.Validi(True)
            Dim lDataPag As Date = If(Me.UltimoPagamento_DataOperazione, lPag.Data, lPag.DataScadenza)
            If lDataPag = Date.MinValue Then lDataPag = lPag.Data
            If lDataPag > lData Then lData = lDataPag
        Next
        Return lData
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(Me.LinkAnagrafica) Then Return "Fatture di " & Me.LinkAnagrafica.CreaDescrizioneBreve()
        Return "Fatture fornitori"
    End Function
End Class
