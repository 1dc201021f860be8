''' <summary>
''' Un'assemblea dei condomini di un esercizio: convocazioni, luogo, ordine del giorno e verbali.
''' La data dell'assemblea va in agenda.
''' </summary>
Public Class CAssemblea
    Inherits CPerElement

    ''' <summary>
    ''' Filled lazily by ElencoDettagli.Carica each time the OrdineDelGiorno property is read;
    ''' fCollVerbali works the same way for Verbali.
    ''' </summary>
    Private fCollOrdineDelGiorno As CPerDetails
    Private fCollVerbali As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "Assemblee"
        Me.DescrizioneTabella = "Assemblee condominiali"
        Me.NomeSingolo = "Assemblea"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        ' Marks the assembly as having agenda entries, which AggiornaInAgenda builds.
        Me.GestisciAgenda = True
        With Me.ElencoCampi
            ' The financial-year field is also added to ElencoChiediCampi.
            Dim vCampo As CPerField = .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False)
            Me.ElencoChiediCampi.Add(vCampo)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "Descrizione")
            ' The assembly type, taken from the TipiAssemblea catalogue.
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo assemblea", 0, True, False, 0, "TipiAssemblea")
            .CreaEAggiungiCampo("Data_Prima_Convocazione", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Prima convocazione")
            ' Despite its name, Data holds the second-convocation date, defaulting to today;
            ' descriptions and the agenda entry use it.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today, Nothing, "Seconda convocazione")
            .CreaEAggiungiCampo("Ora", PerFieldType.ftTime, 0, False, True, Nothing, Nothing, "Ora")
            .CreaEAggiungiCampo("Luogo", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "Luogo")
            .CreaEAggiungiCampo("Note", PerFieldType.ftString, -1, False, True, "", Nothing, "Note")
        End With
    End Sub

    ''' <summary>
    ''' Registers two detail lists, the agenda items and the minutes, each joined on Id_Assemblea to
    ''' this assembly's Id.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vCollDettagli = DirectCast(vSender, CPerCollDetails)

        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Assemblea", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(COrdineDelGiorno), vListaJoins, "Ordine del giorno")

        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Assemblea", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CVerbale), vListaJoins, "Verbali")
    End Sub

    ''' <summary>
    ''' Adds a "Stampa convocazione" procedure that runs StampaConvocazioneDaEditor.
    ''' </summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        Dim vProcedure As CPerProcedureList
        Dim vProcedura As CPerProcedura
        MyBase.DoLoadProcedure(Sender)
        vProcedure = Sender
        If Assigned(vProcedure) Then
            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Stampa convocazione"
            vProcedura.EventManager.OnEvent = AddressOf StampaConvocazioneDaEditor
            vProcedure.Add(vProcedura)
        End If
    End Sub

    Private Sub StampaConvocazioneDaEditor(ByVal vSender As Object)
        ' A new assembly (Id 0) or one with changes is saved first; if saving fails, the last
        ' database error is shown and nothing is printed.
        If Me.State <> PerState.psNoModificato OrElse Me.Id = 0 Then
            If Me.Persisti(True, True) <> SqlRisultato.srOk Then
                MSMsgBox("Salvare l'assemblea prima di stampare la convocazione: " & MainDB.UltimoMessaggioErrore, Me, vbExclamation)
                Exit Sub
            End If
        End If
        ' Stops before building the report when the financial year gives nobody to invite;
        ' StampaConvocazione computes the list again.
        If Me.GetConvocati().Count = 0 Then
            MSMsgBox("Nessun condomino da convocare nell'esercizio dell'assemblea.", Me, vbExclamation)
            Exit Sub
        End If
        StampaConvocazione()
    End Sub

    ''' <summary>L'ordine del giorno come testo, un punto per riga nell'ordine dei numeri.</summary>
    Public Function GetTestoOrdineDelGiorno() As String
        ' Only the valid points are used, sorted by Numero, with one point per line: its short
        ' description, then ": " and its Descrizione.
        Dim vPunti As List(Of COrdineDelGiorno) = Me.OrdineDelGiorno.Validi(True).Cast(Of COrdineDelGiorno).OrderBy(Function(x) x.Numero).ToList
        Dim vRet As String = ""
        For Each vPunto As COrdineDelGiorno In vPunti
            vRet = Txt_ConcatenaStringa(vRet, Txt_ConcatenaStringa(vPunto.CreaDescrizioneBreve(False), vPunto.Descrizione, ": "), vbCrLf)
        Next
        Return vRet
    End Function

    ''' <summary>
    ''' Stampa (o esporta in PDF nel file pFile) la lettera di convocazione per ciascun convocato:
    ''' date, ora, luogo e ordine del giorno.
    ''' </summary>
    Public Function StampaConvocazione(Optional ByVal pFile As String = "") As Boolean
        Dim vReport As New rptLetteraConvocazioneAssemblea
        Dim vTitolo As String = "CONVOCAZIONE ASSEMBLEA"
        Dim vOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(vReport, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, vTitolo,,,, False)
        Dim vCondominio As CCondominio = Nothing
        ' Without a financial year the condominium stays Nothing, and the letters have no
        ' condominium heading or title code.
        If AssignedAndSet(Me.LinkEsercizio) Then vCondominio = Me.LinkEsercizio.LinkCondominio
        Dim vOdg As String = GetTestoOrdineDelGiorno()
        Dim vLettere As New List(Of CCR_Item1)
        Dim vIntestazioni As New List(Of CCR_Item1)
        ' A single heading row feeds the heading subreport shared by all the letters.
        vIntestazioni.Add(CR_InizializzaIntestazione(vOpzioni, vCondominio, Nothing, Nothing, False, Nothing))
        ' Builds one letter row per person returned by GetConvocati.
        For Each vAnag As CAnagrafica In Me.GetConvocati()
            Dim vItem As New CCR_Item1
            vItem.Testo1 = vAnag.RagioneSociale
            ' Uses the residence address; a person without one gets a letter with no address line.
            Dim vInd As CIndirizzoBase = vAnag.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
            If vInd IsNot Nothing Then vItem.Testo2 = vInd.StringaIndirizzo(True, False, False)
            vItem.Testo3 = "Prima convocazione: " & FormattaData(Me.DataPrimaConvocazione) & " - seconda convocazione: " & FormattaData(Me.Data) & " " & FormattaOra(Me.Ora, "HH:mm")
            vItem.Testo4 = Me.Luogo
            vItem.Testo5 = vOdg
            vItem.PosizioneC1 = vAnag.RagioneSociale
            vLettere.Add(vItem)
        Next
        ' The data sets are bound by the table names "lettere" and "intestazioni", which the
        ' report and its subreport must define.
        vReport.Database.Tables("lettere").SetDataSource(vLettere)
        vReport.OpenSubreport("rptIntestazione.rpt").Database.Tables("intestazioni").SetDataSource(vIntestazioni)
        ' With a condominium whose code is C01, the export title becomes "C01 - CONVOCAZIONE
        ' ASSEMBLEA".
        If AssignedAndSet(vCondominio) Then vTitolo = vCondominio.Codice & " - " & vTitolo
        vOpzioni.SetTitoloEsportazione(vTitolo)
        vOpzioni.ApplicaAlReport(vReport, eLingua.Italiano)
        ' A file name exports the letters to PDF without showing them; otherwise they open in the
        ' viewer. True is returned either way.
        If pFile <> "" Then
            vReport.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, pFile)
        Else
            Dim vViewer As New frmCRViewer
            vViewer.MostraReport(vReport, vOpzioni)
        End If
        Return True
    End Function

    ''' <summary>La convocazione dell'assemblea in agenda, alla data della seconda convocazione.</summary>
    Public Overrides Function AggiornaInAgenda(ByVal vSender As Object) As CPerCollection
        Dim vColl As New CPerCollection(True, Me, GestoreDb)
        ' Loads the agenda elements already held by this assembly.
        vColl.CaricaElementi(GetType(CMSAgenda_Elemento), , False, TipoCaricamentoFigli.Delegato)
        ' With no second-convocation date, no new entry is added.
        If Me.Data = Date.MinValue Then Return vColl

        Dim vCatalogo As CCatalogo = MainAgenda().GetCatalogoTipo(CMSGestoreAgenda.eTipoAgenda.eTA_Assemblea)
        Dim vScad As CMSAgenda_Elemento = GetElementoInAgenda(GetType(CMSAgenda_Elemento), vCatalogo)
        If AssignedAndSet(Me.LinkEsercizio) Then
            vScad.LinkEsercizio = Me.LinkEsercizio
            vScad.LinkCondominio = Me.LinkEsercizio.LinkCondominio
        End If
        vScad.Annotazioni = Me.Luogo
        ' Starts at the second-convocation date with no end date; the place of the meeting goes
        ' into the notes.
        vScad.Inizializza(Me, Me.Data, Date.MinValue, "Assemblea " & Me.CreaDescrizioneBreve(False), vCatalogo)
        vColl.AggiungiNuovo(vScad)
        Return vColl
    End Function

    ''' <summary>Le anagrafiche da convocare: quelle delle quote persona dell'esercizio, una volta ciascuna.</summary>
    Public Function GetConvocati() As CPerCollection
        ' A person with quotas on several units appears once, because TrovaConId skips ids already
        ' added, so they get a single letter.
        Dim vRet As New CPerCollection(GetType(CAnagrafica))
        If Not AssignedAndSet(Me.LinkEsercizio) Then Return vRet
        For Each vQuota As CQuotaPersona In Me.LinkEsercizio.QuotePersona
            If AssignedAndSet(vQuota.LinkAnagrafica) AndAlso vRet.TrovaConId(vQuota.LinkAnagrafica.Id) Is Nothing Then
                vRet.AggiungiNuovo(vQuota.LinkAnagrafica)
            End If
        Next
        Return vRet
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vTipo As String = ""
        If AssignedAndSet(Me.LinkTipo) Then vTipo = Me.LinkTipo.Descrizione
        ' The date comes first, followed by the type and the description joined with " - ".
        Return Txt_ConcatenaStringa(FormattaData(Me.Data), Txt_ConcatenaStringa(vTipo, Me.Descrizione, " - "), " ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vEse As String = ""
        If AssignedAndSet(Me.LinkEsercizio) Then vEse = Me.LinkEsercizio.NomeEsteso
        Return Txt_ConcatenaStringa(vEse, Me.CreaDescrizioneBreve(vFromEditor), " - ")
    End Function

    ''' <summary>
    ''' Each read goes through ElencoDettagli.Carica with the cached field before returning it.
    ''' </summary>
    Public ReadOnly Property OrdineDelGiorno As CPerDetails
        Get
            Me.ElencoDettagli.Carica(fCollOrdineDelGiorno, GetType(COrdineDelGiorno))
            Return fCollOrdineDelGiorno
        End Get
    End Property

    Public ReadOnly Property Verbali As CPerDetails
        Get
            Me.ElencoDettagli.Carica(fCollVerbali, GetType(CVerbale))
            Return fCollVerbali
        End Get
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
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

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property DataPrimaConvocazione As Date
        Get
            Return Me.getCampo("Data_Prima_Convocazione").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Prima_Convocazione").AsDateTime = value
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

    Public Property Ora As Date
        Get
            Return Me.getCampo("Ora").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Ora").AsDateTime = value
        End Set
    End Property

    Public Property Luogo As String
        Get
            Return Me.getCampo("Luogo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Luogo").AsString = value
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
End Class
