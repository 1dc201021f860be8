''' <summary>
''' A reminder sent to a person in arrears: when, in which year, with which letter, for how much;
''' it stays in the calendar until archived.
''' </summary>
Public Class CRegistroSolleciti_Inviato
    Inherits CPerElement

    ''' <summary>
    ''' NomeSequence is derived from the table name, giving SeqRegistroSollecitiInviati.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Solleciti inviati"
        NomeTabella = "RegistroSollecitiInviati"
        NomeSingolo = "Sollecito inviato"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona), "Quota", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Lettera", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo lettera", 0, True, False, 0, "", Nothing)
            ' Data defaults to the day the record is built. Data_Scadenza starts null and
            ' Archiviato starts "N", so a new record still gets a calendar entry from
            ' AggiornaInAgenda.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today.Date, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Scadenza", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            ' RegistraInvio fills Importo with the debtor's balance at the time of sending; later
            ' payments do not change it.
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Note", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Archiviato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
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

    Public Property LinkQuotaPersona As CQuotaPersona
        Get
            Return DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement
        End Get
        Set(value As CQuotaPersona)
            DirectCast(Me.getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoLettera As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Lettera"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Lettera"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property DataScadenza As Date
        Get
            Return Me.getCampo("Data_Scadenza").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Scadenza").AsDateTime = value
        End Set
    End Property

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property Note As String
        Get
            Return Me.getCampo("Note").AsString
        End Get
        Set(value As String)
            Me.getCampo("Note").AsString = value
        End Set
    End Property

    Public Property Archiviato As Boolean
        Get
            Return Me.getCampo("Archiviato").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Archiviato").AsBoolean = value
        End Set
    End Property

    ''' <summary>The calendar entry of the reminder, on its deadline (or its date), while it is not archived.</summary>
    Public Overrides Function AggiornaInAgenda(ByVal vSender As Object) As CPerCollection
        ' The collection returned is the reminder's calendar content: empty when archived,
        ' otherwise exactly one entry.
        Dim lColl As New CPerCollection(True, Me, GestoreDb)
        ' Archived: the empty collection, with no entry.
        If Me.Archiviato Then Return lColl
        ' The entry is filed under the calendar type for years (eTA_Esercizi).
        Dim lCatalogo As CCatalogo = FunzioniEStampeBralaTix.MainAgenda().GetCatalogoTipo(CMSGestoreAgenda.eTipoAgenda.eTA_Esercizi)
        lColl.CaricaElementi(GetType(CMSAgenda_Elemento), , False, TipoCaricamentoFigli.Delegato)
        Dim lScad As CMSAgenda_Elemento = GetElementoInAgenda(GetType(CMSAgenda_Elemento), lCatalogo)
        ' The deadline when set, otherwise the sending date, so a reminder with no deadline
        ' appears on the day it was sent.
        Dim lData As Date = If(Me.DataScadenza <> Date.MinValue, Me.DataScadenza, Me.Data)
        Dim lDescrizione As String = "Sollecito " & Me.CreaDescrizioneBreve()
        ' Condominium and year are set only when the year link is set; otherwise the entry carries
        ' neither.
        If AssignedAndSet(Me.LinkEsercizio) Then
            lScad.LinkCondominio = Me.LinkEsercizio.LinkCondominio
            lScad.LinkEsercizio = Me.LinkEsercizio
        End If
        lScad.Descrizione = lDescrizione
        ' Date.MinValue is passed as the end, so the entry has only a start date.
        lScad.Inizializza(Me, lData, Date.MinValue, lDescrizione, lCatalogo)
        lColl.AggiungiNuovo(lScad)
        Return lColl
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The date, then the person's name when linked, then the amount, joined by " - ". This
        ' text also becomes the calendar description.
        Dim lTesto As String = FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano)
        If AssignedAndSet(Me.LinkAnagrafica) Then lTesto = Txt_ConcatenaStringa(lTesto, Me.LinkAnagrafica.RagioneSociale, " - ")
        Return Txt_ConcatenaStringa(lTesto, FormattaValuta(Me.Importo, True), " - ")
    End Function
End Class
