''' <summary>
''' The attachments search: those of the chosen types, dated in the period, whose description or
''' code (Barcode, exact or contained with UsaLikeInBarcode) matches; with Attivi only those of
''' condominiums still managed (objects without a condominium always count).
''' </summary>
Public Class CAllegati
    Inherits CVirtualElement

    ''' <summary>
    ''' Stays Nothing until Dettagli or Ricerca first fills it through ElencoDettagli.Carica.
    ''' </summary>
    Private fDettagli As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Ricerca allegati"
        With ElencoCampi
            ' Data_Inizio and Data_Fine default to Date.MinValue, which Ricerca reads as no bound
            ' on that side.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Barcode", PerFieldType.ftString, -1, False, True, "")
            ' By default the Barcode match is exact ("N") and only active condominiums are
            ' searched ("S").
            .CreaEAggiungiCampo("Usa_Like_In_Barcode", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampo("Attivi", PerFieldType.ftStrBool, 1, False, True, "S")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Padre", getCampo("Id"), "", "", ""))
        ' Rows are joined to this search on Id_Padre. AutoCaricamento is off, so the rows come
        ' only from the query that Ricerca runs.
        lDS.AggiungiDettagli(0, 0, GetType(CAllegati_Dettaglio), lJoins, "Dettagli", False).AutoCaricamento = False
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

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Barcode As String
        Get
            Return Me.getCampo("Barcode").AsString
        End Get
        Set(value As String)
            Me.getCampo("Barcode").AsString = value
        End Set
    End Property

    Public Property UsaLikeInBarcode As Boolean
        Get
            Return Me.getCampo("Usa_Like_In_Barcode").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Usa_Like_In_Barcode").AsBoolean = value
        End Set
    End Property

    Public Property Attivi As Boolean
        Get
            Return Me.getCampo("Attivi").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Attivi").AsBoolean = value
        End Set
    End Property

    ''' <summary>The attachment types searched (none: all).</summary>
    Public ReadOnly Property Tipi As New List(Of CCatalogo)

    ''' <summary>The attachments found (searched on first use; Ricerca, the window's Cerca, searches again).</summary>
    Public ReadOnly Property Dettagli As CPerDetails
        Get
            ' Read before Carica assigns fDettagli, so the search runs automatically on the first
            ' access only.
            Dim lRicalcola As Boolean = Not Assigned(fDettagli)
            ElencoDettagli.Carica(fDettagli, GetType(CAllegati_Dettaglio), True)
            If lRicalcola Then Ricerca()
            Return fDettagli
        End Get
    End Property

    ''' <summary>The window's commands: Cerca lists the attachments the filter selects, Postalizza posts those ticked among them.</summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        ' Sender is converted to the procedure list; when it is not assigned no command is added.
        Dim lProcedure As CPerProcedureList = Sender
        If Not Assigned(lProcedure) Then Exit Sub
        Dim lProcedura As New CPerProcedura(Me)
        lProcedura.Nome = "Cerca"
        ' The lambda drops the sender because Ricerca takes no arguments, while Postalizza
        ' receives it to find the owning form.
        lProcedura.EventManager.OnEvent = Sub(s) Ricerca()
        lProcedure.Add(lProcedura)
        lProcedura = New CPerProcedura(Me)
        lProcedura.Nome = "Postalizza"
        lProcedura.EventManager.OnEvent = AddressOf Postalizza
        lProcedure.Add(lProcedura)
    End Sub

    ''' <summary>Puts the attachments ticked among those listed into an open or new postal flow (ALLEGATI_Postalizza).</summary>
    Public Sub Postalizza(ByVal vSender As Object)
        ' The form owns the messages and the selection window; it is Nothing when the sender is
        ' not a control.
        Dim lForm As Form = If(TypeOf vSender Is Control, CType(vSender, Control).FindForm, Nothing)
        Dim lAllegati As New CPerCollection(GetType(CAllegato), Nothing, MainDB)
        ' Reading Dettagli runs the search on its first use. Rows without a linked attachment are
        ' skipped.
        For Each lDettaglio As CAllegati_Dettaglio In Dettagli
            If AssignedAndSet(lDettaglio.LinkAllegato) Then lAllegati.AggiungiNuovo(lDettaglio.LinkAllegato, -1, Nothing, True, Nothing, True)
        Next
        If lAllegati.Count = 0 Then
            MSMsgBox("Nessun allegato trovato da postalizzare: cambiare i criteri di ricerca", lForm, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' The user picks among the attachments found; nothing is posted when the choice comes back
        ' empty.
        Dim lScelti As CPerCollection = SelezionaGenericoDaCollection(lForm, lAllegati, Nothing, eTipoSceltaCollection.NonDefinito, "", "", GetType(CAllegato))
        If COLL_IsNotEmpty(lScelti) Then ALLEGATI_Postalizza(lScelti, Nothing)
    End Sub

    Public Sub Ricerca()
        ' The collection is created directly rather than through Dettagli, whose getter would call
        ' Ricerca again on first use.
        If fDettagli Is Nothing Then ElencoDettagli.Carica(fDettagli, GetType(CAllegati_Dettaglio), True)
        ' "(1 = 1)" lets every optional filter below be appended uniformly with " And".
        Dim lSql As String = "Select a.id as id_allegato, a.descrizione, a.data From allegati a Where (1 = 1)"
        If Tipi.Count > 0 Then
            Dim lIds As New List(Of String)
            For Each lTipo As CCatalogo In Tipi
                ' Ids pass through CInt and CStr, so only integers enter the list. Types 3 and 8
                ' give "a.id_tipo In (3, 8)". If no type is assigned, no type filter is added at
                ' all.
                If AssignedAndSet(lTipo) Then lIds.Add(CStr(CInt(lTipo.Id)))
            Next
            If lIds.Count > 0 Then lSql &= " And a.id_tipo In (" & String.Join(", ", lIds) & ")"
        End If
        ' Both bounds are inclusive, and either one is omitted when left at Date.MinValue.
        If Me.DataInizio <> Date.MinValue Then lSql &= " And a.data >= " & MainDB.SqlDate(Me.DataInizio)
        If Me.DataFine <> Date.MinValue Then lSql &= " And a.data <= " & MainDB.SqlDate(Me.DataFine)
        ' Both sides are lowercased, so the description matches as a case-insensitive substring.
        ' The text is quoted through SqlString.
        If Me.Descrizione <> "" Then lSql &= " And Lower(a.descrizione) Like " & MainDB.SqlString("%" & Me.Descrizione.ToLower & "%")
        If Me.Barcode <> "" Then
            If Me.UsaLikeInBarcode Then
                lSql &= " And Lower(a.barcode) Like " & MainDB.SqlString("%" & Me.Barcode.ToLower & "%")
            Else
                ' Without UsaLikeInBarcode the code must equal the text exactly, and neither side
                ' is lowercased.
                lSql &= " And a.barcode = " & MainDB.SqlString(Me.Barcode)
            End If
        End If
        If Me.Attivi Then
            ' Excludes attachments of an inactive condominium, or of a year of one. Attachments of
            ' any other class pass this filter whatever their condominium.
            lSql &= " And Not Exists (Select 1 From condomini c Where a.classe_elemento = 'CCondominio' And c.id = a.id_oggetto And c.attivo = 'N')"
            lSql &= " And Not Exists (Select 1 From esercizi e, condomini c Where a.classe_elemento = 'CEsercizio' And e.id = a.id_oggetto And c.id = e.id_condominio And c.attivo = 'N')"
        End If
        ' Newest first; attachments with the same date keep whatever order the database returns.
        lSql &= " Order By a.data Desc"
        ' The columns are aliased to the row fields Id_Allegato, Descrizione and Data, so each
        ' result fills one CAllegati_Dettaglio.
        fDettagli.CaricaDaQuery(lSql, False, MainDB, GetType(CAllegati_Dettaglio), "", True)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.NomeSingolo
    End Function
End Class
