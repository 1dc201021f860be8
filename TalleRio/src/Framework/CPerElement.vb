Imports System.Data.Common
Imports System.Globalization

''' <summary>
''' Elemento persistente: una riga della tabella NomeTabella. Le classi derivate dichiarano tabella
''' e campi nel costruttore; i campi 0-7 di ElencoCampi sono quelli di sistema (Id, Posizione,
''' Sys_Short_Desc, Sys_Long_Desc, SysUtils, Master_Guid, Data_Agg, Time_Agg). I campi calcolati
''' (DoCreaCampiNonPersistenti) e i loro eventi (DoAssegnaEventiACampi) sono creati al primo uso,
''' dopo il costruttore; i dettagli (DoLoadDetails) e le procedure (DoLoadProcedure) al primo
''' accesso.
''' </summary>
Public Class CPerElement

    Protected fElencoIndici As CPerListaIndici

    Private ReadOnly fElencoCampi As CPerListaCampi
    Private ReadOnly fElencoCampiNonPersistenti As CPerListaCampi
    Private ReadOnly fElencoChiediCampi As New List(Of CField)
    Private fElencoDettagli As CPerCollDetails
    Private fElencoOperazioni As CPerProcedureList
    Private fGestoreDb As CGestoreDB
    Private fEventManager As CPerEventManager
    Private fState As PerState = PerState.psNuovo
    Private fCampiInizializzati As Boolean
    Private fNomeSequence As String = ""

    Public Sub New()
        fElencoCampi = New CPerListaCampi(Me, True)
        fElencoCampiNonPersistenti = New CPerListaCampi(Me, False)
        With fElencoCampi
            .CreaEAggiungiCampo("Id", PerFieldType.ftInteger, 0, False, False, 0)
            .CreaEAggiungiCampo("Posizione", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Sys_Short_Desc", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Sys_Long_Desc", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("SysUtils", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Master_Guid", PerFieldType.ftString, 50, False, True, "")
            .CreaEAggiungiCampo("Data_Agg", PerFieldType.ftDateTime, 0, False, True, Nothing)
            .CreaEAggiungiCampo("Time_Agg", PerFieldType.ftDateTime, 0, False, True, Nothing)
        End With
    End Sub

#Region "Dichiarazione"

    ''' <summary>La tabella; una semplice proprietà (qualche chiamante vi mette una sotto-query).</summary>
    Public Property NomeTabella As String = ""
    Public Property DescrizioneTabella As String = ""
    Public Property NomeSingolo As String = ""
    Public Property VersioneUltimaModificaStruttura As Version
    Public Property VirtualDB As Boolean

    ''' <summary>
    ''' Per una classe senza tabella che è la riga di una query: il SELECT con cui un elenco aperto con
    ''' CaricaElementi (senza altre indicazioni) carica le sue righe; "" se la classe non ne ha.
    ''' </summary>
    Public Overridable Function SqlDiCaricamento() As String
        Return ""
    End Function

    Public Property GestisciAgenda As Boolean
    Public Property TagVirtuale As Object
    Public Property ForzaPersistenza As Boolean
    Public Property Valido As Boolean = True

    Private fAnnullata As Boolean

    ''' <summary>
    ''' L'elemento è annullato: il valore del campo Annullata, se la classe lo dichiara, altrimenti
    ''' un indicatore in memoria.
    ''' </summary>
    Public Overridable Property Annullata As Boolean
        Get
            Dim vCampo As CField = fElencoCampi.getCampo("Annullata")
            If vCampo IsNot Nothing Then Return vCampo.AsBoolean
            Return fAnnullata
        End Get
        Set(value As Boolean)
            Dim vCampo As CField = fElencoCampi.getCampo("Annullata")
            If vCampo IsNot Nothing Then
                vCampo.AsBoolean = value
            Else
                fAnnullata = value
            End If
        End Set
    End Property

    ''' <summary>La tabella dei contatori degli id ("Seq" &amp; NomeTabella).</summary>
    Public Property NomeSequence As String
        Get
            Return fNomeSequence
        End Get
        Set(value As String)
            fNomeSequence = value
        End Set
    End Property

    Friend ReadOnly Property NomeSequenceEffettivo As String
        Get
            If fNomeSequence <> "" Then Return fNomeSequence
            Return "Seq" & NomeTabella
        End Get
    End Property

    Public ReadOnly Property ElencoCampi As CPerListaCampi
        Get
            Return fElencoCampi
        End Get
    End Property

    Public ReadOnly Property ElencoCampiNonPersistenti As CPerListaCampi
        Get
            Return fElencoCampiNonPersistenti
        End Get
    End Property

    ''' <summary>I campi da chiedere prima di aprire l'editor.</summary>
    Public ReadOnly Property ElencoChiediCampi As List(Of CField)
        Get
            Return fElencoChiediCampi
        End Get
    End Property

    ''' <summary>I dettagli dell'elemento, dichiarati da DoLoadDetails al primo accesso.</summary>
    Public ReadOnly Property ElencoDettagli As CPerCollDetails
        Get
            If fElencoDettagli Is Nothing Then
                AssicuraInizializzazioneCampi()
                fElencoDettagli = New CPerCollDetails(Me)
                DoLoadDetails(fElencoDettagli)
            End If
            Return fElencoDettagli
        End Get
    End Property

    ''' <summary>Le procedure dell'elemento, dichiarate da DoLoadProcedure al primo accesso.</summary>
    Public ReadOnly Property ElencoOperazioni As CPerProcedureList
        Get
            If fElencoOperazioni Is Nothing Then
                fElencoOperazioni = New CPerProcedureList
                DoLoadProcedure(fElencoOperazioni)
            End If
            Return fElencoOperazioni
        End Get
    End Property

    ''' <summary>Gli indici della tabella; impostarlo a Nothing lo fa ricostruire da GetElencoIndici.</summary>
    Public Property ElencoIndici As CPerListaIndici
        Get
            If fElencoIndici Is Nothing Then GetElencoIndici()
            Return fElencoIndici
        End Get
        Set(value As CPerListaIndici)
            fElencoIndici = value
        End Set
    End Property

    ''' <summary>Gli indici della tabella: la chiave primaria su Id; le classi derivate aggiungono gli altri.</summary>
    Public Overridable Function GetElencoIndici() As CPerListaIndici
        fElencoIndici = New CPerListaIndici(Me)
        fElencoIndici.Aggiungi(New CPerIndice(NomeTabella, "Id", OpzioneIndice.ChiavePrimaria))
        Return fElencoIndici
    End Function

    Public Property GestoreDb As CGestoreDB
        Get
            If fGestoreDb Is Nothing Then Return FunzioniEStampeBralaTix.MainDB
            Return fGestoreDb
        End Get
        Set(value As CGestoreDB)
            fGestoreDb = value
        End Set
    End Property

    Public ReadOnly Property EventManager As CPerEventManager
        Get
            If fEventManager Is Nothing Then fEventManager = New CPerEventManager
            Return fEventManager
        End Get
    End Property

#End Region

#Region "Campi di sistema"

    Public ReadOnly Property Id As Integer
        Get
            Return fElencoCampi.getCampo("Id").AsInteger
        End Get
    End Property

    Public Sub SetId(vId As Integer)
        fElencoCampi.getCampo("Id").ImpostaValore(vId, False)
    End Sub

    Public Property MasterGuid As String
        Get
            Return fElencoCampi.getCampo("Master_Guid").AsString
        End Get
        Set(value As String)
            fElencoCampi.getCampo("Master_Guid").AsString = value
        End Set
    End Property

    Public Property SysUtils As String
        Get
            Return fElencoCampi.getCampo("SysUtils").AsString
        End Get
        Set(value As String)
            fElencoCampi.getCampo("SysUtils").AsString = value
        End Set
    End Property

    Public Property SysDescrizioneBreve As String
        Get
            Return fElencoCampi.getCampo("Sys_Short_Desc").AsString
        End Get
        Set(value As String)
            fElencoCampi.getCampo("Sys_Short_Desc").AsString = value
        End Set
    End Property

    Public Property SysDescrizioneLunga As String
        Get
            Return fElencoCampi.getCampo("Sys_Long_Desc").AsString
        End Get
        Set(value As String)
            fElencoCampi.getCampo("Sys_Long_Desc").AsString = value
        End Set
    End Property

    Public Property DataAggiornamento As Date
        Get
            Return fElencoCampi.getCampo("Data_Agg").AsDateTime
        End Get
        Set(value As Date)
            fElencoCampi.getCampo("Data_Agg").AsDateTime = value
        End Set
    End Property

    Public Property OraAggiornamento As Date
        Get
            Return fElencoCampi.getCampo("Time_Agg").AsDateTime
        End Get
        Set(value As Date)
            fElencoCampi.getCampo("Time_Agg").AsDateTime = value
        End Set
    End Property

#End Region

#Region "Stato"

    Public Property State As PerState
        Get
            Return fState
        End Get
        Set(value As PerState)
            SetState(value)
        End Set
    End Property

    Friend Overridable Sub SetState(vValue As PerState)
        fState = vValue
    End Sub

    ''' <summary>Imposta lo stato senza effetti collaterali.</summary>
    Public Sub ForzaStato(vStato As PerState)
        fState = vStato
    End Sub

    ''' <summary>Chiamato quando un campo persistente cambia valore.</summary>
    Friend Sub SegnaModificato()
        Select Case fState
            Case PerState.psNoModificato, PerState.psPersistente, PerState.psDettagliModificati
                SetState(PerState.psModifica)
        End Select
    End Sub

    ''' <summary>Chiamato quando cambia un dettaglio caricato.</summary>
    Friend Sub SegnaDettagliModificati()
        If fState = PerState.psNoModificato OrElse fState = PerState.psPersistente Then SetState(PerState.psDettagliModificati)
    End Sub

#End Region

#Region "Campi"

    Friend ReadOnly Property CampiInizializzati As Boolean
        Get
            Return fCampiInizializzati
        End Get
    End Property

    ''' <summary>Crea i campi calcolati e ne assegna gli eventi, una volta sola.</summary>
    Friend Sub AssicuraInizializzazioneCampi()
        If fCampiInizializzati Then Return
        fCampiInizializzati = True
        DoCreaCampiNonPersistenti(Me)
        DoAssegnaEventiACampi(Me)
    End Sub

    ''' <summary>Il campo (persistente, di sistema o calcolato) col nome dato, senza distinguere maiuscole; Nothing se non c'è.</summary>
    Public Function getCampo(vNomeCampo As String) As CField
        Dim vCampo As CField = fElencoCampi.getCampo(vNomeCampo)
        If vCampo IsNot Nothing Then Return vCampo
        vCampo = fElencoCampiNonPersistenti.getCampo(vNomeCampo)
        If vCampo Is Nothing AndAlso Not fCampiInizializzati Then
            AssicuraInizializzazioneCampi()
            vCampo = fElencoCampiNonPersistenti.getCampo(vNomeCampo)
        End If
        Return vCampo
    End Function

    ''' <summary>Il valore del controllo dell'editor del campo.</summary>
    Public Function GetControlValue(vNomeCampo As String, Optional vElementoCollegato As Boolean = False) As Object
        Dim vCampo As CField = getCampo(vNomeCampo)
        If vCampo Is Nothing Then Return Nothing
        If vElementoCollegato OrElse vCampo.Linker Then
            If vCampo.Linker Then
                Dim vId As Object = vCampo.GetControlValueValido()
                If vId IsNot Nothing AndAlso IsNumeric(vId) AndAlso CInt(vId) <> vCampo.AsInteger Then vCampo.AsInteger = CInt(vId)
                Return vCampo.LinkedElement
            End If
            ' A yes/no text field (S/N) asked for its value, as CFlussoF24.CreaTesto does: its Boolean.
            If vCampo.FieldType = PerFieldType.ftStrBool Then Return vCampo.GetControlValueBooleanoValido()
        End If
        Return vCampo.GetControlValueValido()
    End Function

    Public Overridable Sub DoCreaCampiNonPersistenti(vSender As Object)
    End Sub

    Public Overridable Sub DoAssegnaEventiACampi(vSender As Object)
    End Sub

    ''' <summary>Dichiara i dettagli: vSender è l'ElencoDettagli (CPerCollDetails).</summary>
    Public Overridable Sub DoLoadDetails(vSender As Object)
    End Sub

    ''' <summary>Dichiara le procedure: Sender è una CPerProcedureList.</summary>
    Friend Overridable Sub DoLoadProcedure(Sender As Object)
    End Sub

#End Region

#Region "Caricamento"

    ''' <summary>
    ''' Carica l'elemento da un record (vDataReader: IDataRecord o DataRow) o, senza record, dal
    ''' database per Id. Con Immediato carica subito anche i dettagli.
    ''' </summary>
    Friend Overloads Overridable Function Carica(vAncheFigli As TipoCaricamentoFigli, Optional vDataReader As Object = Nothing, Optional vGestoreDb As CGestoreDB = Nothing,
                                       Optional vForzaCaricamento As Boolean = False) As SqlRisultato
        If vGestoreDb IsNot Nothing Then GestoreDb = vGestoreDb
        Try
            If vDataReader IsNot Nothing Then
                CaricaDaRecord(vDataReader)
            Else
                If VirtualDB OrElse Id = 0 Then Return SqlRisultato.srNonEseguito
                Dim vTab As DataTable = GestoreDb.CaricaTabella("SELECT * FROM " & NomeTabella & " WHERE id = @p0", Id)
                If vTab.Rows.Count = 0 Then Return SqlRisultato.srNonEseguito
                CaricaDaRecord(vTab.Rows(0))
            End If
            Select Case vAncheFigli
                Case TipoCaricamentoFigli.Immediato
                    CaricaDettagliCaricati(True)
                Case TipoCaricamentoFigli.Delegato
                    If fElencoDettagli IsNot Nothing Then fElencoDettagli.SegnaDaRicaricare()
            End Select
            Return SqlRisultato.srOk
        Catch ex As Exception
            GestoreDb.UltimoMessaggioErrore = ex.Message
            Return SqlRisultato.srErroreGenerico
        End Try
    End Function

    ''' <summary>Carica per chiamate che omettono vAncheFigli (Delegato) o altri argomenti.</summary>
    Public Overloads Function Carica(Optional vAncheFigli As Object = Nothing, Optional vDataReader As Object = Nothing, Optional vGestoreDb As Object = Nothing,
                                     Optional vForzaCaricamento As Object = False) As SqlRisultato
        Dim vFigli As TipoCaricamentoFigli = TipoCaricamentoFigli.Delegato
        If vAncheFigli IsNot Nothing Then vFigli = CType(vAncheFigli, TipoCaricamentoFigli)
        Return Carica(vFigli, vDataReader, TryCast(vGestoreDb, CGestoreDB), CBool(If(vForzaCaricamento, False)))
    End Function

    Private Sub CaricaDaRecord(vRecord As Object)
        If TypeOf vRecord Is DataRow Then
            CaricaDaRiga(CType(vRecord, DataRow))
        ElseIf TypeOf vRecord Is IDataRecord Then
            Dim vDr As IDataRecord = CType(vRecord, IDataRecord)
            Dim vNomi As New List(Of String)
            Dim vValori As New List(Of Object)
            For i As Integer = 0 To vDr.FieldCount - 1
                vNomi.Add(vDr.GetName(i))
                vValori.Add(vDr.GetValue(i))
            Next
            CaricaDaValori(vNomi, vValori)
        End If
    End Sub

    ''' <summary>Riempie i campi dalle colonne della riga con lo stesso nome; lo stato diventa psNoModificato.</summary>
    Friend Sub CaricaDaRiga(vRiga As DataRow)
        Dim vNomi As New List(Of String)
        Dim vValori As New List(Of Object)
        For Each vCol As DataColumn In vRiga.Table.Columns
            vNomi.Add(vCol.ColumnName)
            vValori.Add(vRiga(vCol))
        Next
        CaricaDaValori(vNomi, vValori)
    End Sub

    Private Sub CaricaDaValori(vNomi As List(Of String), vValori As List(Of Object))
        For i As Integer = 0 To vNomi.Count - 1
            Dim vCampo As CField = fElencoCampi.getCampo(vNomi(i))
            If vCampo Is Nothing Then vCampo = fElencoCampiNonPersistenti.getCampo(vNomi(i))
            If vCampo Is Nothing Then Continue For
            vCampo.ImpostaValore(CGestoreDB.ValoreDaDb(vCampo, vValori(i)), False)
        Next
        Valido = True
        fState = PerState.psNoModificato
    End Sub

    ''' <summary>Carica i dettagli già dichiarati (tutti con vTutti).</summary>
    Friend Sub CaricaDettagliCaricati(Optional vTutti As Boolean = True)
        For Each vDett As CPerDetails In ElencoDettagli
            If vTutti OrElse vDett.IsCaricato Then vDett.Ricarica()
        Next
    End Sub

    ''' <summary>Rilegge l'elemento dal database.</summary>
    Public Overridable Sub Ricarica(Optional vAncheFigli As TipoCaricamentoFigli = TipoCaricamentoFigli.Immediato)
        If Id = 0 OrElse VirtualDB Then Return
        Carica(vAncheFigli, Nothing, Nothing, True)
    End Sub

    ''' <summary>Rilegge i dati dal database; True se riuscito.</summary>
    Public Overridable Function RefreshDati(Optional vSender As Object = Nothing) As Boolean
        If Id = 0 OrElse VirtualDB Then Return True
        Return Carica(TipoCaricamentoFigli.Delegato, Nothing, Nothing, True) = SqlRisultato.srOk
    End Function

    ''' <summary>Aggiorna i controlli che mostrano l'elemento.</summary>
    Public Sub RefreshControls(Optional vSender As Object = Nothing)
        FunzioniEStampeBralaTix.MainController.RefreshControls(Me, vSender)
        If fEventManager IsNot Nothing AndAlso fEventManager.OnRefreshEvent IsNot Nothing Then fEventManager.OnRefreshEvent.Invoke()
    End Sub

    ''' <summary>
    ''' Se la riga sul database è cambiata dopo il caricamento (Data_Agg/Time_Agg diversi) la rilegge.
    ''' True se i dati in memoria sono allineati.
    ''' </summary>
    Public Function CheckAndRefreshDatas(Optional vRicaricaFigli As Boolean = False) As Boolean
        If Id = 0 OrElse VirtualDB Then Return True
        Try
            Dim vTab As DataTable = GestoreDb.CaricaTabella("SELECT Data_Agg, Time_Agg FROM " & NomeTabella & " WHERE id = @p0", Id)
            If vTab.Rows.Count = 0 Then Return False
            Dim vData As Object = CGestoreDB.ValoreDaDb(getCampo("Data_Agg"), vTab.Rows(0)(0))
            Dim vOra As Object = CGestoreDB.ValoreDaDb(getCampo("Time_Agg"), vTab.Rows(0)(1))
            If Not Object.Equals(vData, getCampo("Data_Agg").ValoreMemorizzato) OrElse Not Object.Equals(vOra, getCampo("Time_Agg").ValoreMemorizzato) Then
                Return Carica(If(vRicaricaFigli, TipoCaricamentoFigli.Immediato, TipoCaricamentoFigli.Delegato), Nothing, Nothing, True) = SqlRisultato.srOk
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Overridable Function Cache_CaricaDatiCorrelati() As Boolean
        Return True
    End Function

#End Region

#Region "Salvataggio ed eliminazione"

    ''' <summary>
    ''' Salva l'elemento: verifica (CheckDati), INSERT o UPDATE della riga con i campi di sistema,
    ''' poi (vAncheFigli) i dettagli caricati, in una transazione propria se non vNoTrans. Un
    ''' elemento in stato di eliminazione viene eliminato. srOk (0) se riuscito.
    ''' </summary>
    Public Overloads Overridable Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing,
                                         Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True,
                                         Optional pCaricaCache As Boolean = True) As SqlRisultato
        If VirtualDB Then Return SqlRisultato.srOk
        Dim vDb As CGestoreDB = GestoreDb
        If vDb.StatiDiEliminazione.IndexOf(State) <> -1 Then
            If State = PerState.psCancellato Then Return SqlRisultato.srOk
            Return Elimina(vAncheFigli, True, vSender)
        End If
        Dim vDaScrivere As Boolean = ForzaPersistenza OrElse Id = 0 OrElse State = PerState.psNuovo OrElse
                                     State = PerState.psModifica OrElse State = PerState.psInserimento OrElse State = PerState.psEditing
        Dim vFigliDaScrivere As Boolean = vAncheFigli AndAlso fElencoDettagli IsNot Nothing AndAlso fElencoDettagli.CiSonoModifiche()
        If Not vDaScrivere AndAlso Not vFigliDaScrivere Then Return SqlRisultato.srOk
        If vDaScrivere AndAlso Not fDatiVerificati AndAlso Not CheckDati(False, vSender) Then Return SqlRisultato.srValidazioneFallita

        Dim vTrans As Integer = 0
        Dim vNuovo As Boolean = False
        Try
            If Not vNoTrans Then vTrans = vDb.IniziaTransazione(Me)
            If vDaScrivere Then
                If vOptimisticLock AndAlso Id <> 0 AndAlso State <> PerState.psNuovo AndAlso Not VerificaNonModificatoDaAltri() Then
                    Throw New InvalidOperationException("L'elemento è stato modificato da un altro utente")
                End If
                vNuovo = (State = PerState.psNuovo OrElse Id = 0)
                ScriviRiga(vNuovo)
            End If
            If vAncheFigli AndAlso fElencoDettagli IsNot Nothing Then
                If fElencoDettagli.Persisti(vLog, vSender) <> SqlRisultato.srOk Then Throw New InvalidOperationException("Salvataggio dei dettagli fallito: " & vDb.UltimoMessaggioErrore)
            End If
            If vLog AndAlso vDaScrivere Then ScriviLogOperazione(If(vNuovo, "Inserimento", "Modifica"))
            If Not vNoTrans Then
                If vDb.ConfermaTransazione(vTrans) <> SqlRisultato.srOk Then
                    If vNuovo Then SetId(0)
                    Return SqlRisultato.srErroreGenerico
                End If
            End If
        Catch ex As Exception
            vDb.UltimoMessaggioErrore = ex.Message
            If vTrans <> 0 Then vDb.AnnullaTransazione()
            If vNuovo Then SetId(0)
            Return SqlRisultato.srErroreGenerico
        End Try
        ForzaPersistenza = False
        SetState(PerState.psNoModificato)
        If GestisciAgenda AndAlso vDaScrivere Then FunzioniEStampeBralaTix.MainAgenda.AggiornaAgendaDi(Me, vSender)
        If fEventManager IsNot Nothing AndAlso fEventManager.OnAfterPersist IsNot Nothing Then fEventManager.OnAfterPersist.Invoke(Me)
        Return SqlRisultato.srOk
    End Function

    ''' <summary>Salvataggio con argomenti omessi: quelli non dati valgono come nella forma completa (vAncheFigli e vLog True).</summary>
    Public Overloads Function Persisti(Optional vAncheFigli As Object = True, Optional vLog As Object = True, Optional vNoTrans As Object = False,
                                       Optional vSender As Object = Nothing, Optional vOptimisticLock As Object = False, Optional vRefreshControls As Object = True,
                                       Optional pCaricaCache As Object = True) As SqlRisultato
        Return Persisti(CBool(If(vAncheFigli, True)), CBool(If(vLog, True)), CBool(If(vNoTrans, False)), vSender, CBool(If(vOptimisticLock, False)),
                        CBool(If(vRefreshControls, True)), CBool(If(pCaricaCache, True)))
    End Function

    Private Function VerificaNonModificatoDaAltri() As Boolean
        Dim vTab As DataTable = GestoreDb.CaricaTabella("SELECT Data_Agg, Time_Agg FROM " & NomeTabella & " WHERE id = @p0", Id)
        If vTab.Rows.Count = 0 Then Return False
        Return Object.Equals(CGestoreDB.ValoreDaDb(getCampo("Data_Agg"), vTab.Rows(0)(0)), getCampo("Data_Agg").ValoreMemorizzato) AndAlso
               Object.Equals(CGestoreDB.ValoreDaDb(getCampo("Time_Agg"), vTab.Rows(0)(1)), getCampo("Time_Agg").ValoreMemorizzato)
    End Function

    ''' <summary>INSERT (con un nuovo id dalla tabella Seq) o UPDATE della riga.</summary>
    Private Sub ScriviRiga(vNuovo As Boolean)
        Dim vDb As CGestoreDB = GestoreDb
        For Each vCampo As CPerField In fElencoCampi
            Dim vLink As CPerLinkField = TryCast(vCampo, CPerLinkField)
            If vLink IsNot Nothing Then vLink.AllineaIdCollegato()
        Next
        If MasterGuid = "" Then getCampo("Master_Guid").ImpostaValore(Guid.NewGuid.ToString, False)
        ' An empty SysUtils is stored as null: the program selects the rows without one by "SysUtils is null".
        If SysUtils = "" Then getCampo("SysUtils").ImpostaValore(Nothing, False)
        Dim vOra As Date = Now
        vOra = vOra.AddTicks(-(vOra.Ticks Mod TimeSpan.TicksPerMillisecond))
        getCampo("Data_Agg").ImpostaValore(vOra.Date, False)
        getCampo("Time_Agg").ImpostaValore(vOra, False)
        getCampo("Sys_Short_Desc").ImpostaValore(DescrizioneSicura(True), False)
        getCampo("Sys_Long_Desc").ImpostaValore(DescrizioneSicura(False), False)

        Dim vNomi As New List(Of String)
        Dim vValori As New List(Of Object)
        For Each vCampo As CPerField In fElencoCampi
            If String.Equals(vCampo.FieldName, "Id", StringComparison.OrdinalIgnoreCase) Then Continue For
            vNomi.Add(vCampo.FieldName)
            vValori.Add(vDb.ValorePerDb(vCampo))
        Next
        If vNuovo Then
            If Id = 0 Then SetId(vDb.ProssimoId(Me))
            Dim vPar As New List(Of String)
            For i As Integer = 0 To vNomi.Count - 1
                vPar.Add("@p" & (i + 1))
            Next
            vValori.Insert(0, Id)
            vDb.EseguiNonQuery("INSERT INTO " & NomeTabella & " (Id, " & String.Join(", ", vNomi) & ") VALUES (@p0, " & String.Join(", ", vPar) & ")", vValori.ToArray())
        Else
            Dim vSet As New List(Of String)
            For i As Integer = 0 To vNomi.Count - 1
                vSet.Add(vNomi(i) & " = @p" & (i + 1))
            Next
            vValori.Insert(0, Id)
            Dim n As Integer = vDb.EseguiNonQuery("UPDATE " & NomeTabella & " SET " & String.Join(", ", vSet) & " WHERE id = @p0", vValori.ToArray())
            If n = 0 Then vDb.EseguiNonQuery("INSERT INTO " & NomeTabella & " (Id, " & String.Join(", ", vNomi) & ") VALUES (@p0, " &
                                             String.Join(", ", Enumerable.Range(1, vNomi.Count).Select(Function(i) "@p" & i)) & ")", vValori.ToArray())
        End If
    End Sub

    Private Function DescrizioneSicura(vBreve As Boolean) As String
        Try
            Dim s As String = If(vBreve, CreaDescrizioneBreve(False), CreaDescrizioneLunga(False))
            Return If(s, "")
        Catch ex As Exception
            Return If(vBreve, SysDescrizioneBreve, SysDescrizioneLunga)
        End Try
    End Function

    ''' <summary>Scrive l'operazione nel registro RegistroLog, se la tabella esiste.</summary>
    Private Sub ScriviLogOperazione(vOperazione As String)
        Dim vDb As CGestoreDB = GestoreDb
        If vOperazione = "Eliminazione" AndAlso vDb.SospendiLogDelete Then Return
        Try
            If Not vDb.EsisteTabella("registrolog") Then Return
            Dim vRegistro As CPerElement = TryCast(vDb.TrovaClasseDalNomeTabella("RegistroLog"), CPerElement)
            If vRegistro IsNot Nothing Then
                vRegistro.GestoreDb = vDb
                vRegistro.getCampo("Tabella").AsString = NomeTabella
                vRegistro.getCampo("Operazione").AsString = vOperazione & " di " & Me.GetType.Name & " id " & Id
                vRegistro.Persisti(False, False, True)
            Else
                vDb.EseguiNonQuery("INSERT INTO RegistroLog (Tabella, Operazione) VALUES (@p0, @p1)", NomeTabella, vOperazione & " di " & Me.GetType.Name & " id " & Id)
            End If
        Catch ex As Exception
            vDb.UltimoMessaggioErrore = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Elimina la riga (e, con vChildren, i dettagli dichiarati salvo quelli NonEliminare). Lo stato
    ''' passa da psCancellazione a psCancellato. srOk (0) se riuscito.
    ''' </summary>
    Public Overridable Function Elimina(Optional vChildren As Boolean = True, Optional vEliminazioneDiretta As Boolean = False,
                                        Optional vCaller As Object = Nothing) As SqlRisultato
        If VirtualDB Then
            SetState(PerState.psCancellato)
            Valido = False
            Return SqlRisultato.srOk
        End If
        If Id = 0 Then
            SetState(PerState.psCancellato)
            Valido = False
            Return SqlRisultato.srOk
        End If
        Dim vDb As CGestoreDB = GestoreDb
        SetState(PerState.psCancellazione)
        Dim vTrans As Integer = 0
        Try
            vTrans = vDb.IniziaTransazione(Me)
            If vChildren Then
                For Each vDett As CPerDetails In ElencoDettagli
                    If vDett.NonEliminare Then Continue For
                    If Not vDett.IsCaricato Then vDett.Ricarica()
                    For Each vFiglio As CPerElement In vDett.ToList()
                        If vFiglio.Elimina(True, vEliminazioneDiretta, Me) <> SqlRisultato.srOk Then Throw New InvalidOperationException(vDb.UltimoMessaggioErrore)
                    Next
                    vDett.Clear()
                Next
            End If
            vDb.EseguiNonQuery("DELETE FROM " & NomeTabella & " WHERE id = @p0", Id)
            ScriviLogOperazione("Eliminazione")
            If vDb.ConfermaTransazione(vTrans) <> SqlRisultato.srOk Then
                SetState(PerState.psCancellazione)
                Return SqlRisultato.srErroreGenerico
            End If
        Catch ex As Exception
            vDb.UltimoMessaggioErrore = ex.Message
            If vTrans <> 0 Then vDb.AnnullaTransazione()
            Return SqlRisultato.srErroreGenerico
        End Try
        SetState(PerState.psCancellato)
        Valido = False
        Return SqlRisultato.srOk
    End Function

    ''' <summary>Eliminazione da interfaccia: chiede conferma (vAskConfirm) e chiama Elimina. True se eliminato.</summary>
    Public Overloads Overridable Function Cancella(vSender As Object, vCallerControl As Object, Optional vAskConfirm As Boolean = True) As Boolean
        If vAskConfirm Then
            Dim vTesto As String = "Eliminare " & If(NomeSingolo <> "", NomeSingolo.ToLower, "l'elemento") & " " & SysDescrizioneBreve & "?"
            If MessageBox.Show(vTesto, "Conferma eliminazione", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False
        End If
        Return Elimina(True, False, vSender) = SqlRisultato.srOk
    End Function

    Public Overloads Function Cancella() As Boolean
        Return Cancella(Nothing, Nothing, True)
    End Function

#End Region

#Region "Verifica"

    ''' <summary>
    ''' Verifica i valori dei controlli dei campi (tipo e lunghezza) e poi VerificaElemento. I valori
    ''' sono già nei campi (gli editor li scrivono a ogni modifica): qui non si copiano, così un valore
    ''' dato dal codice (un numero assegnato, l'esercizio chiuso) non torna quello del controllo. Solo
    ''' un campo di testo vuoto prende il testo che il codice ha messo nel suo controllo durante la
    ''' verifica (CAnagraficaBase: la ragione sociale "Cognome Nome"). Una classe che scrive il proprio
    ''' CheckDati vi chiama VerificaElemento da sé, come fanno tutte quelle del programma: qui no, così
    ''' le sue domande si fanno una volta sola.
    ''' </summary>
    Friend Overridable Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        For Each vCampo As CPerField In fElencoCampi
            If vCampo.Editor IsNot Nothing AndAlso Not vCampo.CheckDato(vCampo.IsStringField AndAlso Not vCampo.Linker AndAlso vCampo.AsString = "", vFermaSuErrore) Then Return False
        Next
        If Me.GetType.GetMethod("CheckDati", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing,
                                {GetType(Boolean), GetType(Object)}, Nothing).DeclaringType IsNot GetType(CPerElement) Then Return True
        Return VerificaElemento(vSender)
    End Function

    Public Overridable Function VerificaElemento(vSender As Object) As Boolean
        Return True
    End Function

    Public Overridable Function VerificaPreRequisiti(vSender As Object) As Boolean
        Return True
    End Function

#End Region

#Region "Descrizioni"

    ''' <summary>La descrizione breve: i campi marcati CampoDescrittivo, o il nome singolo e l'id.</summary>
    Public Overridable Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vParti As New List(Of String)
        For Each vCampo As CPerField In fElencoCampi
            If vCampo.CampoDescrittivo AndAlso vCampo.AsString <> "" Then vParti.Add(vCampo.AsString)
        Next
        If vParti.Count > 0 Then Return String.Join(" ", vParti)
        Return SysDescrizioneBreve
    End Function

    Public Overridable Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return CreaDescrizioneBreve(vFromEditor)
    End Function

    Public Overrides Function ToString() As String
        Dim s As String = SysDescrizioneLunga
        If s = "" Then s = SysDescrizioneBreve
        If s = "" Then s = NomeSingolo & " " & Id
        Return s
    End Function

#End Region

#Region "Copia e importazione"

    ''' <summary>
    ''' Copia i campi (salvo Id e, senza vCloneMasterGuid, Master_Guid) in vClonedEl, che diventa
    ''' nuovo; con vAncheFigli copia anche i dettagli. vJoinFieldName, se dato, non viene copiato.
    ''' </summary>
    Public Overloads Overridable Function Clona(vInEditor As Boolean, vClonedEl As CPerElement, Optional vJoinFieldName As String = "", Optional vAncheFigli As Boolean = True,
                                      Optional vCheckForClone As Boolean = False, Optional vCloneMasterGuid As Boolean = False,
                                      Optional ByRef pLog As List(Of CMessaggio) = Nothing) As Boolean
        If vClonedEl Is Nothing Then Return False
        For Each vCampo As CPerField In fElencoCampi
            Select Case vCampo.FieldName.ToLowerInvariant
                Case "id", "data_agg", "time_agg" : Continue For
                Case "master_guid" : If Not vCloneMasterGuid Then Continue For
            End Select
            If vJoinFieldName <> "" AndAlso String.Equals(vCampo.FieldName, vJoinFieldName, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim vDest As CField = vClonedEl.ElencoCampi.getCampo(vCampo.FieldName)
            If vDest IsNot Nothing Then vDest.ImpostaValore(vCampo.ValoreMemorizzato, False)
        Next
        vClonedEl.SetId(0)
        vClonedEl.ForzaStato(PerState.psNuovo)
        If vAncheFigli Then
            For Each vDett As CPerDetails In ElencoDettagli
                Dim vDestDett As CPerDetails = vClonedEl.ElencoDettagli.TrovaDalNome(vDett.NomeDescrittivo)
                If vDestDett Is Nothing Then Continue For
                vDestDett.ClonaElementi(vDett)
            Next
        End If
        Return True
    End Function

    ''' <summary>Copia con il primo argomento omesso (vInEditor False).</summary>
    Public Overloads Function Clona(Optional vInEditor As Object = False, Optional vClonedEl As CPerElement = Nothing, Optional vJoinFieldName As String = "",
                                    Optional vAncheFigli As Boolean = True) As Boolean
        Return Clona(CBool(If(vInEditor, False)), vClonedEl, vJoinFieldName, vAncheFigli, False, False, Nothing)
    End Function

    ''' <summary>Gli elementi già presenti equivalenti a questo (per l'importazione); la base ne restituisce nessuno.</summary>
    Public Overridable Function GetElementiEquivalenti(pPassaggioConsegneInCorso As Boolean) As CPerCollection
        Return New CPerCollection(Me.GetType(), Nothing, GestoreDb)
    End Function

    ''' <summary>Filtri comuni nella ricerca di equivalenti: escludono l'elemento stesso.</summary>
    Protected Sub AggiungiFiltriStandardElementiEquivalenti(vColl As CPerCollection)
        If Id <> 0 Then vColl.ListaCondizioni.AggiungiFiltro("", "Id", " <> ", Id)
    End Sub

    ''' <summary>L'elemento su cui l'importazione deve scrivere: la base restituisce l'elemento stesso.</summary>
    Public Overridable Function BeforeImporting() As CPerElement
        Return Me
    End Function

    ''' <summary>L'istruzione INSERT della riga, con valori letterali, per il backup.</summary>
    Public Function ScriviSqlInsertPerBackUp(p1 As Object, p2 As Object, p3 As Object, p4 As Object, p5 As Boolean) As String
        Dim vDb As CGestoreDB = GestoreDb
        Dim vNomi As New List(Of String)
        Dim vValori As New List(Of String)
        For Each vCampo As CPerField In fElencoCampi
            vNomi.Add(vCampo.FieldName)
            Dim v As Object = vDb.ValorePerDb(vCampo)
            If v Is Nothing Then
                vValori.Add("null")
            ElseIf TypeOf v Is String Then
                vValori.Add(vDb.SqlString(v))
            ElseIf TypeOf v Is Date Then
                vValori.Add(vDb.SqlTimeStamp(CDate(v)))
            ElseIf TypeOf v Is TimeSpan Then
                vValori.Add("'" & CType(v, TimeSpan).ToString() & "'")
            ElseIf TypeOf v Is Boolean Then
                vValori.Add(If(CBool(v), "true", "false"))
            Else
                vValori.Add(CGestoreDB.NumeroSql(v))
            End If
        Next
        Return "INSERT INTO " & NomeTabella & " (" & String.Join(", ", vNomi) & ") VALUES (" & String.Join(", ", vValori) & ");"
    End Function

#End Region

#Region "Predefinito e agenda"

    ''' <summary>True se l'elemento è il predefinito (campo Predefinito, se c'è).</summary>
    Public Function GetPredefinito(Optional vSender As Object = Nothing) As Boolean
        Dim vCampo As CField = getCampo("Predefinito")
        Return vCampo IsNot Nothing AndAlso vCampo.AsBoolean
    End Function

    Public Sub SetPredefinito(vValore As Boolean)
        Dim vCampo As CField = getCampo("Predefinito")
        If vCampo IsNot Nothing Then vCampo.AsBoolean = vValore
    End Sub

    ''' <summary>Le voci di agenda da aggiornare per l'elemento; la base non ne ha.</summary>
    Public Overridable Function AggiornaInAgenda(vSender As Object) As CPerCollection
        Return Nothing
    End Function

    ''' <summary>
    ''' La voce di agenda (classe vTipo) legata all'elemento: quella già salvata con Id_Oggetto e
    ''' Nome_Classe dell'elemento, se la classe ha questi campi, altrimenti una nuova.
    ''' </summary>
    Public Function GetElementoInAgenda(vTipo As Type, vCatalogo As Object) As CPerElement
        Dim vNuovo As CPerElement = CGestoreDB.CreaIstanza(vTipo)
        vNuovo.GestoreDb = GestoreDb
        If Id <> 0 AndAlso vNuovo.ElencoCampi.getCampo("Id_Oggetto") IsNot Nothing AndAlso vNuovo.ElencoCampi.getCampo("Nome_Classe") IsNot Nothing Then
            Dim vEsistente As CPerElement = GestoreDb.CreaECaricaElementoSQL(vTipo, "Id_Oggetto = " & Id & " AND Nome_Classe = " & GestoreDb.SqlString(Me.GetType.Name))
            If vEsistente IsNot Nothing Then Return vEsistente
            vNuovo.getCampo("Id_Oggetto").AsInteger = Id
            vNuovo.getCampo("Nome_Classe").AsString = Me.GetType.Name
        End If
        Return vNuovo
    End Function

#End Region

#Region "Interfaccia"

    Public Overridable Function GetParserGeCoOnline() As eGecoonline_TipoDatoParser
        Return Nothing
    End Function

    Public Overridable Function GetIcona16() As Image
        Return Nothing
    End Function

    Public Overridable Function GetIcona32() As Image
        Return Nothing
    End Function

    Public Overridable Function GetIcona48() As Image
        Return Nothing
    End Function

    Public Overridable Function CreaFlussoMultidialogo(pDatiComunicazione As STRUCT_DatiComunicazione, ByRef pFLussiGiàCreati As CPerCollection,
                                                       ByRef pLog As List(Of CMessaggio)) As CMultidialogo_Flusso
        Return Nothing
    End Function

    Private fApriModale As Boolean
    Private fConfermatoModale As Boolean

    ''' <summary>Apre l'editor dell'elemento, senza bloccare (in modo modale se chiesto da RichiamaModificaModale).</summary>
    Public Overloads Overridable Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        Dim vController = FunzioniEStampeBralaTix.MainController
        If fApriModale Then
            fApriModale = False
            vController.CreaForm(Me, vSender, Nothing, Nothing, Nothing, TryCast(vCallerObject, Form), vCallerObject, False, True)
            fConfermatoModale = (vController.LastModalResult = DialogResult.OK)
            Exit Sub
        End If
        vController.CreaForm(Me, vSender, Nothing, vController.MainForm, Nothing, Nothing, vCallerObject, False, False)
    End Sub

    ''' <summary>RichiamaModifica per chiamate che omettono uno o entrambi gli argomenti.</summary>
    Public Overloads Sub RichiamaModifica(Optional vSender As Object = Nothing, Optional vCallerObject As Control = Nothing)
        RichiamaModifica(vSender, CObj(vCallerObject))
    End Sub

    ''' <summary>
    ''' Apre l'editor in modo modale; True se l'utente ha confermato. Passa da RichiamaModifica, così una classe che
    ''' vi prepara l'editor (CContatore_Lettura chiede l'esercizio, CRegolaDiRipartizione_Dettaglio i campi) lo prepara
    ''' anche qui; se RichiamaModifica non apre l'editor il risultato è False.
    ''' </summary>
    Public Overloads Overridable Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        fApriModale = True
        fConfermatoModale = False
        Try
            RichiamaModifica(vSender, vCallerObject)
        Finally
            fApriModale = False
        End Try
        Return fConfermatoModale
    End Function

    Public Overloads Function RichiamaModificaModale(Optional vSender As Object = Nothing, Optional vCallerObject As Control = Nothing) As Boolean
        Return RichiamaModificaModale(vSender, CObj(vCallerObject))
    End Function

    ''' <summary>True mentre salva scrive l'elemento appena verificato: Persisti non lo verifica di nuovo.</summary>
    Private fDatiVerificati As Boolean

    ''' <summary>Il salvataggio dall'editor: verifica l'elemento (una volta, con sé stesso come mittente) e salva; True se riuscito.</summary>
    Public Overridable Function salva(vControlloChiamante As Object, vCaller As Object, vMascheraInChiusura As Form, vParent As Object, vFormChiamante As Form,
                                      e As FormClosingEventArgs) As Boolean
        If Not CheckDati(True, Me) Then Return False
        Dim vRis As SqlRisultato
        fDatiVerificati = True
        Try
            vRis = Persisti(True, True, False, vCaller)
        Finally
            fDatiVerificati = False
        End Try
        If vRis <> SqlRisultato.srOk Then
            If vRis = SqlRisultato.srErroreGenerico Then
                MessageBox.Show("Salvataggio non riuscito: " & GestoreDb.UltimoMessaggioErrore, If(NomeSingolo, ""), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If
        Return True
    End Function

    Public Overridable Sub DoSalva(vSender As Object)
        salva(vSender, vSender, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>L'annullamento dall'editor: rilegge l'elemento salvato, scartando le modifiche.</summary>
    Public Overloads Overridable Sub Annulla(vSender As Object)
        If Id <> 0 AndAlso Not VirtualDB AndAlso State <> PerState.psNoModificato Then Ricarica(TipoCaricamentoFigli.Delegato)
        If fElencoDettagli IsNot Nothing Then fElencoDettagli.AnnullaModifiche()
    End Sub

    Public Overloads Sub Annulla()
        Annulla(Nothing)
    End Sub

    ''' <summary>Torna alla posizione iniziale nei dettagli (scartando le modifiche non salvate).</summary>
    Public Sub AnnullaPosizione(vAncheDettagli As Boolean)
        If vAncheDettagli AndAlso fElencoDettagli IsNot Nothing Then fElencoDettagli.AnnullaModifiche()
    End Sub

    Public Overridable Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)
    End Sub

#End Region

End Class
