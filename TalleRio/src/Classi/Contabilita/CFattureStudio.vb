''' <summary>
''' The studio's own invoices (CFatturaStudio) issued by the chosen administrator (its details), or,
''' through GetFatture, filtered by issuer, customer and date; with the totals of the period.
''' </summary>
Public Class CFattureStudio
    Inherits CVirtualElement

    Private fCollFatture As CPerDetails

    Public Sub New()
        MyBase.New()
        ' No table name is set; the four fields below are criteria that DoLoadDetails and
        ' GetFatture read to select invoices, not columns of an invoice.
        NomeTabella = ""
        DescrizioneTabella = "Fatture di studio"
        NomeSingolo = "Fatture di studio"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "Emesse da", 0, True, False, 0, "", "")
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Cliente", 0, True, False, 0, "", "")
            ' GetFatture drops a date bound whose value equals Date.MinValue, so leaving a date
            ' unset widens the period on that side.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null")
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null")
        End With
    End Sub

    Public Property LinkEmesseDa As CAmministratore
        Get
            Return DirectCast(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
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

    ''' <summary>The invoices issued by the chosen administrator, joined by its Id, by date.</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        ' The base details are added first, then the invoice list is appended to the same detail
        ' set.
        MyBase.DoLoadDetails(vSender)
        ' The join takes the value of this element's Id_Amministratore field, so the "Fatture"
        ' list depends on the issuer alone and ignores the customer and the dates that GetFatture
        ' applies.
        vJoins.Add(New CPerJoin("Id_Amministratore", getCampo("Id_Amministratore")))
        ' DirectCast throws if vSender is not a CPerCollDetails; the detail is named "Fatture" and
        ' sorted by its Data column.
        DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CFatturaStudio), vJoins, "Fatture").ListaOrdinamenti.Add("Data")
    End Sub

    Public ReadOnly Property Fatture As CPerDetails
        Get
            ' ElencoDettagli.Carica is called with the backing field on every read of the
            ' property, before the field is returned.
            ElencoDettagli.Carica(fCollFatture, GetType(CFatturaStudio))
            Return fCollFatture
        End Get
    End Property

    ''' <summary>The invoices filtered by issuer, customer and date, by date.</summary>
    Public Function GetFatture() As CPerCollection
        ' A new collection is built and queried on each call and nothing is cached, so repeated
        ' calls, including those made through GetTotale, read the database again.
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CFatturaStudio))
        lColl.LimitaRecordRisultati = False
        ' The default orderings are cleared so that the list is sorted only by the Data then
        ' Numero keys added below.
        lColl.ListaOrdinamenti.Clear()
        ' Each filter is added only when its criterion is set; with no issuer, customer or dates
        ' set, every studio invoice is loaded.
        If AssignedAndSet(Me.LinkEmesseDa) Then lColl.ListaCondizioni.AggiungiFiltro("", "Id_Amministratore", " = ", Me.LinkEmesseDa.Id)
        If AssignedAndSet(Me.LinkAnagrafica) Then lColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", Me.LinkAnagrafica.Id)
        ' Both bounds are inclusive: DataInizio 1 March and DataFine 31 March keep invoices dated
        ' on either of those days; dates go through MainDB.SqlDate before being put in the
        ' condition.
        If Me.DataInizio <> Date.MinValue Then lColl.ListaCondizioni.AggiungiFiltro("", "Data", " >= ", MainDB.SqlDate(Me.DataInizio))
        If Me.DataFine <> Date.MinValue Then lColl.ListaCondizioni.AggiungiFiltro("", "Data", " <= ", MainDB.SqlDate(Me.DataFine))
        ' Invoices sharing a date are ordered by their number.
        lColl.ListaOrdinamenti.Add("Data")
        lColl.ListaOrdinamenti.Add("Numero")
        ' The query runs here, after every condition and ordering has been set.
        lColl.Carica()
        Return lColl
    End Function

    ''' <summary>Total of the invoices of GetFatture (pNetto: what is collected after withholdings).</summary>
    Public Function GetTotale(ByVal pNetto As Boolean) As Decimal
        ' With no matching invoice the loop does not run and the total is 0.
        Dim lTotale As Decimal = 0
        ' The invoices are loaded afresh, so GetTotale(True) and GetTotale(False) each run their
        ' own query.
        For Each lFattura As CFatturaStudio In GetFatture()
            ' Only the chosen property is read: an invoice with Totale 1000 and Netto 800 adds 800
            ' when pNetto is True and 1000 otherwise.
            lTotale += If(pNetto, lFattura.Netto, lFattura.Totale)
        Next
        Return lTotale
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Without an issuer the description is the fixed text alone.
        If AssignedAndSet(Me.LinkEmesseDa) Then Return "Fatture di studio - " & Me.LinkEmesseDa.CreaDescrizioneBreve()
        Return "Fatture di studio"
    End Function
End Class
