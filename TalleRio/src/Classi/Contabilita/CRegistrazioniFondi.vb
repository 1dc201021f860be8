''' <summary>The entries charged to the funds of the chosen condominiums and years (of one fund when chosen), in a period.</summary>
Public Class CRegistrazioniFondi
    Inherits CVirtualElement

    ''' <summary>
    ''' Filters filled by the caller through Condomini and Esercizi. They are read on every Ricarica
    ''' and are not cleared by it.
    ''' </summary>
    Private fCondomini As CPerCollection
    Private fEsercizi As CPerCollection
    ''' <summary>
    ''' Stays Nothing until the first read of Registrazioni or a call to Ricarica or Cerca.
    ''' </summary>
    Private fRegistrazioni As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Registrazioni dei fondi"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Fondo_Esercizio", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "Fondo", 0, True)
            ' Both dates default to Date.MinValue, which Ricarica treats as no bound on that side.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
        fCondomini = New CPerCollection(GetType(CCondominio))
        fEsercizi = New CPerCollection(GetType(CEsercizio))
    End Sub

    Public Property LinkFondoEsercizio As CPonteEsercizioConto
        Get
            Return DirectCast(Me.getCampo("Id_Fondo_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            DirectCast(Me.getCampo("Id_Fondo_Esercizio"), CPerLinkField).LinkedElement = value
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

    Public ReadOnly Property Registrazioni As CPerCollection
        Get
            ' Loaded on first read. Later reads return the same collection until Ricarica or Cerca
            ' replaces it.
            If fRegistrazioni Is Nothing Then Ricarica()
            Return fRegistrazioni
        End Get
    End Property

    Public Overloads Sub Ricarica()
        ' The base query keeps only entries charged to a fund: a null fund id counts as 0 through
        ' coalesce and is excluded.
        Dim lSql As String = "Select r.* From registrazionicontabili r Inner Join esercizi On esercizi.id = r.id_esercizio Where coalesce(r.id_fondo_esercizio, 0) <> 0"
        Dim lCondomini As New CPerCollection(GetType(CCondominio))
        Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
        ' Only set elements are copied, so empty items in a filter never reach the IN list. An
        ' empty filter adds no condition at all.
        For Each lEl As CPerElement In fCondomini
            If AssignedAndSet(lEl) Then lCondomini.AggiungiNuovo(lEl, -1, Nothing, True, Nothing, True)
        Next
        For Each lEl As CPerElement In fEsercizi
            If AssignedAndSet(lEl) Then lEsercizi.AggiungiNuovo(lEl, -1, Nothing, True, Nothing, True)
        Next
        ' The base text already contains Where, so each filter is appended with " And ", and every
        ' filter narrows the result.
        If lCondomini.Count > 0 Then lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("esercizi.id_condominio", lCondomini, "id",,, False), " And ")
        If lEsercizi.Count > 0 Then lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("r.id_esercizio", lEsercizi, "id",,, False), " And ")
        ' The fund id is written into the SQL text as an integer, while the dates go through
        ' SqlDate.
        If AssignedAndSet(Me.LinkFondoEsercizio) Then lSql &= " And r.id_fondo_esercizio = " & CInt(Me.LinkFondoEsercizio.Id)
        If Me.DataInizio <> Date.MinValue Then lSql &= " And r.data >= " & MainDB.SqlDate(Me.DataInizio)
        If Me.DataFine <> Date.MinValue Then lSql &= " And r.data <= " & MainDB.SqlDate(Me.DataFine)
        lSql &= " Order By r.data, r.numero"
        ' A new collection replaces the previous one on every call, so callers holding the old one
        ' keep stale results.
        fRegistrazioni = New CPerCollection(True, Me, MainDB)
        fRegistrazioni.CaricaDaQuery(lSql, False, MainDB, GetType(CRegistrazioneContabile))
    End Sub

    ''' <summary>The window's list: the entries found, filled by Cerca.</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        ' The list is not loaded automatically. It stays empty until Cerca fills it under the name
        ' "Registrazioni" given here.
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CRegistrazioneContabile), Nothing, "Registrazioni", False).AutoCaricamento = False
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim lProcedura As New CPerProcedura(Me)
        lProcedura.Nome = "Cerca"
        lProcedura.EventManager.OnEvent = AddressOf Cerca
        CType(Sender, CPerProcedureList).Add(lProcedura)
    End Sub

    ''' <summary>Reads the entries again with the filters written into the window's list.</summary>
    Public Sub Cerca(ByVal vSender As Object)
        Ricarica()
        ' Looks the list up by the name given in DoLoadDetails, then empties it and refills it
        ' with the entries just read.
        Dim lElenco As CPerDetails = ElencoDettagli.TrovaDalNome("Registrazioni")
        lElenco.Clear()
        For Each lReg As CRegistrazioneContabile In fRegistrazioni
            lElenco.AggiungiNuovo(lReg, -1, Nothing, True, Nothing, True)
        Next
    End Sub

    ''' <summary>The total of the entries found.</summary>
    Public Function GetTotale() As Decimal
        Dim lTotale As Decimal = 0
        ' Going through the property loads the entries on first use. For example, entries of 100
        ' and -30 total 70.
        For Each lReg As CRegistrazioneContabile In Me.Registrazioni
            lTotale += lReg.Importo
        Next
        Return lTotale
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.NomeSingolo
    End Function
End Class
