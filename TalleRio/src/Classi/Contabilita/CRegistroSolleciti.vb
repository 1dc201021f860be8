''' <summary>
''' The reminders register: the people in arrears on a date in the chosen years (Morosi) and the
''' reminders already sent to them (Inviati); RegistraInvio records a reminder sent.
''' </summary>
Public Class CRegistroSolleciti
    Inherits CVirtualElement

    ''' <summary>
    ''' fEsercizi is the filter the caller fills. fMorosi and fInviati are lazy caches: Nothing
    ''' until first read, again after Ricalcola, and fInviati also after a reminder is recorded.
    ''' </summary>
    Private fEsercizi As CPerCollection
    Private fMorosi As CPerCollection
    Private fInviati As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Registro solleciti"
        With ElencoCampi
            ' Alla_Data starts at the day the object is built and Soglia at 0. Both feed
            ' CMoroso.GetMorosi.
            .CreaEAggiungiCampo("Alla_Data", PerFieldType.ftDateTime, 0, False, True, Today.Date)
            .CreaEAggiungiCampo("Soglia", PerFieldType.ftCurrency, 0, False, True, 0)
            .CreaEAggiungiCampo("Mostra_Archiviati", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampoLinker("Id_Tipo_Lettera", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo lettera", 0, True, False, 0, "TipiLettereSollecito")
            .CreaEAggiungiCampo("Data_Scadenza", PerFieldType.ftDateTime, 0, False, True, "null")
        End With
        fEsercizi = New CPerCollection(GetType(CEsercizio))
    End Sub

    Public Property AllaData As Date
        Get
            Return Me.getCampo("Alla_Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Alla_Data").AsDateTime = value
        End Set
    End Property

    Public Property Soglia As Decimal
        Get
            Return Me.getCampo("Soglia").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Soglia").AsCurrency = value
        End Set
    End Property

    Public Property MostraArchiviati As Boolean
        Get
            Return Me.getCampo("Mostra_Archiviati").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Mostra_Archiviati").AsBoolean = value
        End Set
    End Property

    ''' <summary>The letter sent and the date by which to pay, recorded by Registra invio.</summary>
    Public Property LinkTipoLettera As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Lettera"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Lettera"), CPerLinkField).LinkedElement = value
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

    Public ReadOnly Property Esercizi As CPerCollection
        Get
            Return fEsercizi
        End Get
    End Property

    Public ReadOnly Property Morosi As CPerCollection
        Get
            ' Built once from the current years, date and threshold. Changing any of them takes
            ' effect only after Ricalcola or Cerca.
            If fMorosi Is Nothing Then fMorosi = CMoroso.GetMorosi(fEsercizi, Me.AllaData, Me.Soglia)
            Return fMorosi
        End Get
    End Property

    Public ReadOnly Property Inviati As CPerCollection
        Get
            If fInviati Is Nothing Then
                fInviati = New CPerCollection(True, Me, MainDB)
                fInviati.CaricaElementi(GetType(CRegistroSolleciti_Inviato))
                ' The default ordering is removed so that newest first is the only order.
                fInviati.ListaOrdinamenti.Clear()
                ' Archived reminders are left out unless MostraArchiviati is set.
                If Not Me.MostraArchiviati Then fInviati.ListaCondizioni.AggiungiFiltro("", "Archiviato", " = ", "'N'")
                Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
                ' Unset entries of Esercizi are skipped. If none remain, no year filter is added,
                ' so the In list is never empty and reminders of every year are read.
                For Each lEs As CPerElement In fEsercizi
                    If AssignedAndSet(lEs) Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
                Next
                ' With years of ids 4 and 9 the condition reads Id_Esercizio In (4, 9).
                If lEsercizi.Count > 0 Then fInviati.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " In ", "(" & lEsercizi.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")")
                fInviati.ListaOrdinamenti.Add("Data Desc")
                fInviati.Carica()
            End If
            Return fInviati
        End Get
    End Property

    ''' <summary>Forgets the lists, so that they are read again.</summary>
    Public Sub Ricalcola()
        fMorosi = Nothing
        fInviati = Nothing
    End Sub

    ''' <summary>Records that a reminder with letter pTipoLettera was sent today to pMoroso for what it owes.</summary>
    Public Function RegistraInvio(ByVal pMoroso As CMoroso, ByVal pTipoLettera As CCatalogo, ByVal pDataScadenza As Date) As CRegistroSolleciti_Inviato
        ' pMoroso must not be Nothing: its person, year, share and current balance are copied onto
        ' the new record.
        Dim lInviato As New CRegistroSolleciti_Inviato
        lInviato.LinkAnagrafica = pMoroso.LinkAnagrafica
        lInviato.LinkEsercizio = pMoroso.LinkEsercizio
        lInviato.LinkQuotaPersona = pMoroso.LinkQuotaPersona
        ' Without a letter type the field keeps its default.
        If Assigned(pTipoLettera) Then lInviato.LinkTipoLettera = pTipoLettera
        ' The sent date is always today, whatever AllaData says. pDataScadenza is stored as given,
        ' MinValue included.
        lInviato.Data = Today.Date
        lInviato.DataScadenza = pDataScadenza
        lInviato.Importo = pMoroso.Saldo
        ' On a failed save the caller gets Nothing and the cached Inviati stay as they are. On
        ' success the cache is dropped, so the next read includes the new record.
        If lInviato.Persisti(False, True) <> SqlRisultato.srOk Then Return Nothing
        fInviati = Nothing
        Return lInviato
    End Function

    ''' <summary>The window's lists: the people in arrears and the reminders sent, filled by Cerca.</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        ' Both lists are filled only by code (Cerca and Registra invio). MostraElenco finds them
        ' by these exact names.
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CMoroso), Nothing, "Morosi", False).AutoCaricamento = False
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CRegistroSolleciti_Inviato), Nothing, "Solleciti inviati", False).AutoCaricamento = False
    End Sub

    ''' <summary>Cerca reads both lists again; Registra invio records a reminder to each person left in the list of arrears.</summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim lCerca As New CPerProcedura(Me)
        lCerca.Nome = "Cerca"
        ' Cerca takes no argument, so a lambda adapts it to the event signature.
        lCerca.EventManager.OnEvent = Sub(vSender As Object) Cerca()
        CType(Sender, CPerProcedureList).Add(lCerca)
        Dim lRegistra As New CPerProcedura(Me)
        lRegistra.Nome = "Registra invio"
        lRegistra.EventManager.OnEvent = Sub(vSender As Object)
                                             ' Walks the rows of the Morosi list as Validi(True)
                                             ' returns them, using this register's letter type and
                                             ' deadline for each. A failed save returns Nothing,
                                             ' is ignored, and the loop goes on.
                                             For Each lMoroso As CMoroso In ElencoDettagli.TrovaDalNome("Morosi").Validi(True)
                                                 RegistraInvio(lMoroso, Me.LinkTipoLettera, Me.DataScadenza)
                                             Next
                                             ' Only the sent list is refreshed; the Morosi list is
                                             ' left as it was.
                                             MostraElenco("Solleciti inviati", Me.Inviati)
                                         End Sub
        CType(Sender, CPerProcedureList).Add(lRegistra)
    End Sub

    Public Sub Cerca()
        ' Both caches are dropped first, so the lists reflect the current years, date, threshold
        ' and MostraArchiviati.
        Ricalcola()
        MostraElenco("Morosi", Me.Morosi)
        MostraElenco("Solleciti inviati", Me.Inviati)
    End Sub

    Private Sub MostraElenco(ByVal pNome As String, ByVal pElementi As CPerCollection)
        Dim lElenco As CPerDetails = ElencoDettagli.TrovaDalNome(pNome)
        ' Cleared and refilled in the order of pElementi.
        lElenco.Clear()
        For Each lEl As CPerElement In pElementi
            lElenco.AggiungiNuovo(lEl, -1, Nothing, True, Nothing, True)
        Next
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Registro solleciti al " & FormattaData(Me.AllaData, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
