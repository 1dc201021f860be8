''' <summary>
''' The choice of collection entries (payments received from the owners).
''' The entries of the chosen condominiums and years are listed in Registrazioni; the user
''' picks one (or several with SelezioneMultipla) and reads Registrazioni.Selezionato/Selezionati.
''' </summary>
Public Class CSceltaIncassi
    Inherits CVirtualElement

    ''' <summary>
    ''' Filters filled by the caller. Empty collections mean no filter on condominium or year.
    ''' </summary>
    Private fCondomini As CPerCollection
    Private fEsercizi As CPerCollection
    ''' <summary>
    ''' Stays Nothing until the Registrazioni getter or RicaricaRegistrazioni runs.
    ''' </summary>
    Private fRegistrazioni As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Scelta registrazioni"
        With ElencoCampi
            .CreaEAggiungiCampo("Titolo", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Tipo", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Selezione_Multipla", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampo("Disabilita_Ricarica_Dati", PerFieldType.ftStrBool, 1, False, True, "N")
            ' A list of entry ids to leave out, separated by commas or semicolons. Pieces that are
            ' not numeric are ignored, e.g. "12; 7,x" leaves out 12 and 7.
            .CreaEAggiungiCampo("Stringa_Id_Da_Scartare", PerFieldType.ftString, -1, False, True, "")
            ' Date.MinValue means no lower bound on r.data. The bound is inclusive.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            ' Date.MinValue means no upper bound on r.data. The bound is inclusive.
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        End With
        fCondomini = New CPerCollection(GetType(CCondominio))
        fEsercizi = New CPerCollection(GetType(CEsercizio))
    End Sub

    Public Property Titolo As String
        Get
            Return Me.getCampo("Titolo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Titolo").AsString = value
        End Set
    End Property

    Public Property SelezioneMultipla As Boolean
        Get
            Return Me.getCampo("Selezione_Multipla").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Selezione_Multipla").AsBoolean = value
        End Set
    End Property

    Public Property DisabilitaRicaricaDati As Boolean
        Get
            Return Me.getCampo("Disabilita_Ricarica_Dati").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Disabilita_Ricarica_Dati").AsBoolean = value
        End Set
    End Property

    Public Property StringaIdRegistrazioniDaScartare As String
        Get
            Return Me.getCampo("Stringa_Id_Da_Scartare").AsString
        End Get
        Set(value As String)
            Me.getCampo("Stringa_Id_Da_Scartare").AsString = value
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

    Public Property Tipo As eTipoSceltaIncassi
        Get
            Return CType(Me.getCampo("Tipo").AsInteger, eTipoSceltaIncassi)
        End Get
        Set(value As eTipoSceltaIncassi)
            Me.getCampo("Tipo").AsInteger = value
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

    ''' <summary>The entries to choose from, loaded on first use (RicaricaRegistrazioni reloads them).</summary>
    Public ReadOnly Property Registrazioni As CPerCollection
        Get
            ' Loads only once. Later changes to the filters or dates take effect only after an
            ' explicit call to RicaricaRegistrazioni.
            If fRegistrazioni Is Nothing Then RicaricaRegistrazioni()
            Return fRegistrazioni
        End Get
    End Property

    ''' <summary>The WHERE conditions of this kind of choice, on the entry alias r (and catalogo alias tr for its type).</summary>
    Private Function CondizioniTipo() As String
        ' Starts with " And " because it is appended directly after "Where (1 = 1)".
        Return " And tr.valore = " & MainDB.SqlString("1")
    End Function

    Public Sub RicaricaRegistrazioni()
        Dim lSql As String
        ' Working copies that keep only the assigned elements of the filters, so empty entries
        ' never reach the IN lists.
        Dim lCondomini As New CPerCollection(GetType(CCondominio))
        Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
        For Each lEl As CPerElement In fCondomini
            If AssignedAndSet(lEl) Then lCondomini.AggiungiNuovo(lEl, -1, Nothing, True, Nothing, True)
        Next
        For Each lEl As CPerElement In fEsercizi
            If AssignedAndSet(lEl) Then lEsercizi.AggiungiNuovo(lEl, -1, Nothing, True, Nothing, True)
        Next
        lSql = "Select r.* From registrazionicontabili r"
        lSql &= " Inner Join catalogo tr On tr.id = r.id_tipo"
        lSql &= " Inner Join esercizi On esercizi.id = r.id_esercizio"
        ' The always-true condition lets every filter below be appended with a leading " And ",
        ' whichever of them are present.
        lSql &= " Where (1 = 1)"
        lSql &= CondizioniTipo()
        ' The IN lists are added only when there is at least one condominium or year. Condominiums
        ' are matched through the joined esercizi row.
        If lCondomini.Count > 0 Then lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("esercizi.id_condominio", lCondomini, "id",,, False), " And ")
        If lEsercizi.Count > 0 Then lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("r.id_esercizio", lEsercizi, "id",,, False), " And ")
        If Me.DataInizio <> Date.MinValue Then lSql &= " And r.data >= " & MainDB.SqlDate(Me.DataInizio)
        If Me.DataFine <> Date.MinValue Then lSql &= " And r.data <= " & MainDB.SqlDate(Me.DataFine)
        Dim lScarta As New List(Of String)
        For Each lId As String In Me.StringaIdRegistrazioniDaScartare.Split(","c, ";"c)
            ' Each id is rebuilt with CInt and CStr, so the Not In list holds only converted
            ' integers and never the raw text, e.g. " 007" becomes "7".
            If IsNumeric(lId.Trim) Then lScarta.Add(CStr(CInt(lId.Trim)))
        Next
        ' When no usable id is given, the clause is left out, since an empty "Not In ()" list
        ' would be invalid SQL.
        If lScarta.Count > 0 Then lSql &= " And r.id Not In (" & String.Join(", ", lScarta) & ")"
        ' Entries are listed by date, then by number within the same date.
        lSql &= " Order By r.data, r.numero"
        ' A new collection replaces the previous one on each reload.
        fRegistrazioni = New CPerCollection(True, Me, MainDB)
        fRegistrazioni.CaricaDaQuery(lSql, False, MainDB, GetType(CRegistrazioneContabile))
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The title wins when set; otherwise the fixed name given in the constructor is used.
        If Me.Titolo <> "" Then Return Me.Titolo
        Return Me.NomeSingolo
    End Function
End Class
