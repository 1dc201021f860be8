''' <summary>
''' L'elenco dei flussi telematici da mostrare: scelta per origini (OrigineBarcode), tipi (TipiFlussiMAV),
''' condomini e data di inizio. Dettagli legge i flussi che soddisfano la scelta.
''' </summary>
Public Class CFlussiTelematici
    Inherits CVirtualElement

    Private mOrigini As CPerCollection
    Private mTipi As CPerCollection
    Private mCondomini As CPerCollection
    ''' <summary>
    ''' Date.MinValue means no start date. Dettagli then sends 1 January 1900 as the query parameter
    ''' instead.
    ''' </summary>
    Private mDataInizio As Date = Date.MinValue

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Flussi telematici"
        DescrizioneTabella = "Flussi telematici"
    End Sub

    Public Property DataInizio As Date
        Get
            Return mDataInizio
        End Get
        Set(value As Date)
            mDataInizio = value
        End Set
    End Property

    ''' <summary>
    ''' The three filter collections are created on first access. An empty collection adds no
    ''' condition to the query.
    ''' </summary>
    Public ReadOnly Property Origini As CPerCollection
        Get
            If mOrigini Is Nothing Then mOrigini = New CPerCollection(GetType(CCatalogo))
            Return mOrigini
        End Get
    End Property

    Public ReadOnly Property Tipi As CPerCollection
        Get
            If mTipi Is Nothing Then mTipi = New CPerCollection(GetType(CCatalogo))
            Return mTipi
        End Get
    End Property

    Public ReadOnly Property Condomini As CPerCollection
        Get
            If mCondomini Is Nothing Then mCondomini = New CPerCollection(GetType(CCondominio))
            Return mCondomini
        End Get
    End Property

    ''' <summary>La classe del flusso di un'origine (RH, CSV, Freccia, premarcati, PagoPA).</summary>
    Public Shared Function GetClasseFlusso(pOrigine As CCatalogo) As Type
        ' Any origin not matched by a Case, including a Nothing origin from a NULL column, gets
        ' the base CFlussoTelematico class.
        Select Case MainGestoreFlussiTelematici.GetEnumOrigine(pOrigine)
            Case eOrigineBollettinoTelematico.RendicontazioneRH : Return GetType(CFlussoTelematicoRendicontazioneRH)
            Case eOrigineBollettinoTelematico.ListaIncassiCSV : Return GetType(CFlussoTelematicoIncassiCSV)
            Case eOrigineBollettinoTelematico.Freccia : Return GetType(CFlussoTelematicoFreccia)
            Case eOrigineBollettinoTelematico.BollettinoPostalePremarcato : Return GetType(CFlussoTelematicoBPPremarcato)
            Case eOrigineBollettinoTelematico.PagoPA : Return GetType(CFlussoTelematicoPagoPA)
            Case Else : Return GetType(CFlussoTelematico)
        End Select
    End Function

    ''' <summary>
    ''' I flussi scelti (dal più recente), uno per dettaglio: origine tra Origini, tipo tra Tipi, data dal
    ''' DataInizio, e almeno una disposizione di uno dei Condomini (se indicati). Le liste vuote non filtrano.
    ''' </summary>
    Public Function Dettagli() As CPerCollection
        Dim vRis As New CPerCollection(GetType(CFlussiTelematici_Dettaglio))
        ' @p0 is bound to the start date passed to CaricaTabella.
        Dim vSql As String = "Select Id, Id_Origine from FlussiTelematici where (Data >= @p0)"
        ' The ids of the chosen origins are written straight into an IN list, separated by ", ".
        If Origini.Count > 0 Then vSql &= " and Id_Origine in (" & Origini.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")"
        If Tipi.Count > 0 Then vSql &= " and Id_Tipo in (" & Tipi.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")"
        If Condomini.Count > 0 Then
            ' A flusso qualifies if any of its groups holds a disposizione for one of the listed
            ' condomini. Because this is an IN subquery, a flusso matched many times still appears
            ' once.
            vSql &= " and Id in (Select g.Id_Flusso from FlussiTelematiciGruppi g, FlussiTelematiciDisposizioni d where d.Id_Gruppo = g.Id and d.Id_Condominio in (" &
                    Condomini.ListaValoriSeparati("Id", False, "", "", False, ", ") & "))"
        End If
        ' Newest first. For flussi with the same Data, the higher Id comes first.
        vSql &= " order by Data desc, Id desc"
        Dim vTabella As DataTable
        Try
            ' If loading fails, the still empty result collection is returned and nothing is read.
            vTabella = MainDB.CaricaTabella(vSql, If(mDataInizio = Date.MinValue, New Date(1900, 1, 1), mDataInizio))
        Catch ex As Exception
            Return vRis
        End Try
        For Each vRiga As DataRow In vTabella.Rows
            Dim vOrigine As CCatalogo = Nothing
            ' The origin is looked up by id in the global OrigineBarcode collection and stays
            ' Nothing when the column is NULL.
            If Not IsDBNull(vRiga("Id_Origine")) Then vOrigine = CType(MainDB.TrovaCollezioneGlobale("OrigineBarcode").TrovaConId(CInt(vRiga("Id_Origine"))), CCatalogo)
            ' The class is chosen by origin, so each flusso is loaded as its specific subclass.
            Dim vFlusso As CFlussoTelematico = CType(MainDB.CreaECaricaElemento(GetClasseFlusso(vOrigine), CInt(vRiga("Id"))), CFlussoTelematico)
            ' A flusso that cannot be loaded is skipped without a detail.
            If vFlusso Is Nothing Then Continue For
            Dim vDett As New CFlussiTelematici_Dettaglio
            vDett.LinkFlusso = vFlusso
            vRis.AggiungiNuovo(vDett, -1, Nothing, True, Nothing, True)
        Next
        Return vRis
    End Function

    ''' <summary>Apre l'elenco dei flussi in frmFlussoTelematico.</summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        ' The form mapping is registered before the base call, so the base call opens
        ' frmFlussoTelematico.
        MainController.RegistraForm(GetType(CFlussiTelematici).Name, GetType(frmFlussoTelematico).Name)
        MyBase.RichiamaModifica(vSender, vCallerObject)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' For example, origins "Freccia" and "PagoPA" give "Flussi telematici - Freccia, PagoPA".
        Dim vDescr As String = Origini.ListaValoriSeparati("Descrizione", False, "", "", False, ", ")
        Return Txt_ConcatenaStringa("Flussi telematici", vDescr, " - ")
    End Function

End Class
