Imports System.Globalization

''' <summary>
''' Collezione di elementi persistenti di una classe (ClasseElementi), caricata da una query
''' costruita dai filtri (ListaCondizioni) e dagli ordinamenti, o da un SQL dato. Una collezione
''' preparata con CaricaElementi senza caricamento immediato si carica al primo accesso, se nel
''' frattempo non vi sono stati aggiunti elementi a mano.
''' </summary>
Public Class CPerCollection
    Implements IEnumerable(Of CPerElement)

    Protected fElementi As New List(Of CPerElement)
    Protected fDaCaricare As Boolean
    Private fGestoreDb As CGestoreDB
    Private fEventManager As CPerEventManager
    Private fState As PerState = PerState.psNuovo
    Private fSelezionati As List(Of CPerElement)
    Private fUltimoSql As String
    Private fLimite As Integer
    Private fAncheFigli As TipoCaricamentoFigli = TipoCaricamentoFigli.Delegato
    Private fCaricamentoInCorso As Boolean
    Private fListaProcedure As CPerProcedureList
    ''' <summary>Le condizioni che la collezione aveva quando una maschera l'ha mostrata, e quelle della sua ultima lettura.</summary>
    Private fCondizioniDellaMaschera As List(Of CPerFiltro)
    Private fCondizioniLette As List(Of CPerFiltro)

    Public Property ClasseElementi As Type
    Public Property NomeDescrittivo As String = ""
    Public Property Caller As Object
    Public Property OwnsObjects As Boolean = True
    Public Property Parametri As Object
    Public Property LimitaRecordRisultati As Boolean = True
    Public Property StatoDiRicerca As Boolean
    Public Property MultiSelezione As Boolean
    Public Property TipoScelta As eTipoSceltaCollection
    Public ReadOnly Property ListaCondizioni As New CPerListaFiltriSql
    Public ReadOnly Property ListaOrdinamenti As New List(Of String)

#Region "Costruttori"

    Public Sub New(Optional vOwnsObjects As Boolean = True, Optional vCaller As Object = Nothing, Optional vGestore As CGestoreDB = Nothing)
        OwnsObjects = vOwnsObjects
        Caller = vCaller
        fGestoreDb = vGestore
    End Sub

    Public Sub New(vClasse As Type, Optional vCaller As Object = Nothing, Optional vGestore As CGestoreDB = Nothing)
        ClasseElementi = vClasse
        Caller = vCaller
        fGestoreDb = vGestore
    End Sub

#End Region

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

    Public Property State As PerState
        Get
            Return fState
        End Get
        Set(value As PerState)
            fState = value
        End Set
    End Property

    ''' <summary>Le procedure (comandi) offerte dalle maschere che mostrano la collezione.</summary>
    Public ReadOnly Property ListaProcedure As CPerProcedureList
        Get
            If fListaProcedure Is Nothing Then fListaProcedure = New CPerProcedureList
            Return fListaProcedure
        End Get
    End Property

    Public Sub SetState(vStato As PerState)
        fState = vStato
    End Sub

    ''' <summary>Imposta lo stato della collezione (e, con vAncheElementi, dei suoi elementi).</summary>
    Public Sub ForzaStato(vStato As PerState, Optional vAncheElementi As Boolean = True)
        fState = vStato
        If vAncheElementi Then
            For Each vEl As CPerElement In fElementi
                vEl.ForzaStato(vStato)
            Next
        End If
    End Sub

    ''' <summary>Segna come caricati gli elementi aggiunti a mano.</summary>
    Public Sub ForzaStatoDopoCaricamentoManuale()
        fDaCaricare = False
        ForzaStato(PerState.psNoModificato, True)
    End Sub

    Private fDescrizioneBreve As String

    Public Property DescrizioneBreve As String
        Get
            If fDescrizioneBreve Is Nothing Then Return NomeDescrittivo
            Return fDescrizioneBreve
        End Get
        Set(value As String)
            fDescrizioneBreve = value
        End Set
    End Property

    ''' <summary>Gli elementi della collezione come lista.</summary>
    Public Shared Widening Operator CType(vColl As CPerCollection) As List(Of CPerElement)
        If vColl Is Nothing Then Return Nothing
        Return vColl.ToList()
    End Operator

#Region "Elenco"

    ''' <summary>
    ''' Carica la collezione se era stata preparata per il caricamento al primo accesso. Non quella che un elemento
    ''' prepara per sé (Caller l'elemento) senza filtri né ordinamenti: è un elenco di lavoro che riempie a mano
    ''' (AggiungiNuovo), e si carica solo con Carica o quando una maschera la mostra (CaricaSePreparata).
    ''' </summary>
    Protected Sub AssicuraCaricamento()
        If fCaricamentoInCorso Then Return
        If fDaCaricare AndAlso TypeOf Caller Is CPerElement AndAlso Not TypeOf Me Is CPerDetails AndAlso
           ListaCondizioni.Count = 0 AndAlso ListaOrdinamenti.Count = 0 Then Return
        If fDaCaricare OrElse DeveAutoCaricarsi() Then
            fDaCaricare = False
            Carica(True, fAncheFigli)
        End If
    End Sub

    ''' <summary>Carica la collezione preparata e non ancora caricata (una maschera sta per mostrarla).</summary>
    Friend Sub CaricaSePreparata()
        If fCondizioniDellaMaschera Is Nothing Then fCondizioniDellaMaschera = ListaCondizioni.ToList()
        If fDaCaricare AndAlso Not fCaricamentoInCorso Then
            fDaCaricare = False
            Carica(True, fAncheFigli)
        End If
    End Sub

    Protected Overridable Function DeveAutoCaricarsi() As Boolean
        Return False
    End Function

    Public ReadOnly Property Count As Integer
        Get
            AssicuraCaricamento()
            Return fElementi.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(i As Integer) As CPerElement
        Get
            AssicuraCaricamento()
            Return fElementi(i)
        End Get
    End Property

    Public Function Element(i As Integer) As CPerElement
        Return Item(i)
    End Function

    Public Function Contains(vEl As CPerElement) As Boolean
        AssicuraCaricamento()
        Return fElementi.Contains(vEl)
    End Function

    Public Function IndexOf(vEl As CPerElement) As Integer
        AssicuraCaricamento()
        Return fElementi.IndexOf(vEl)
    End Function

    Public Sub Add(vEl As CPerElement)
        AggiungiNuovo(vEl)
    End Sub

    Public Sub Remove(vEl As CPerElement)
        fElementi.Remove(vEl)
    End Sub

    Public Sub RemoveAt(i As Integer)
        fElementi.RemoveAt(i)
    End Sub

    Public Sub Clear()
        fElementi.Clear()
        fDaCaricare = False
        If fSelezionati IsNot Nothing Then fSelezionati.Clear()
    End Sub

    Public Sub Sort(vComparer As IComparer(Of CPerElement))
        AssicuraCaricamento()
        fElementi.Sort(vComparer)
    End Sub

    Public Function ToList() As List(Of CPerElement)
        AssicuraCaricamento()
        Return New List(Of CPerElement)(fElementi)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of CPerElement) Implements IEnumerable(Of CPerElement).GetEnumerator
        AssicuraCaricamento()
        Return New List(Of CPerElement)(fElementi).GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Aggiunge l'elemento dato, o (con Nothing) ne crea uno nuovo della classe della collezione
    ''' con i valori fissati dai filtri "=" della collezione. vPosizione 0 inserisce in testa, -1
    ''' in coda. Restituisce l'elemento.
    ''' </summary>
    Public Function AggiungiNuovo(Optional vElemento As CPerElement = Nothing, Optional vPosizione As Integer = -1, Optional p3 As Object = Nothing,
                                  Optional p4 As Boolean = True, Optional p5 As Object = Nothing, Optional p6 As Boolean = True) As CPerElement
        Dim vNuovo As Boolean = vElemento Is Nothing
        PrimaDiAggiungere()
        If vNuovo Then
            If ClasseElementi Is Nothing Then Return Nothing
            vElemento = CGestoreDB.CreaIstanza(ClasseElementi)
            vElemento.GestoreDb = GestoreDb
            ApplicaValoriDaiFiltri(vElemento)
        End If
        fDaCaricare = False
        If vPosizione >= 0 AndAlso vPosizione <= fElementi.Count Then
            fElementi.Insert(vPosizione, vElemento)
        Else
            fElementi.Add(vElemento)
        End If
        ElementoAggiunto(vElemento, vNuovo)
        Return vElemento
    End Function

    ''' <summary>Chiamato prima di aggiungere a mano un elemento (i dettagli si caricano prima).</summary>
    Protected Overridable Sub PrimaDiAggiungere()
    End Sub

    ''' <summary>Chiamato dopo un caricamento dal database.</summary>
    Protected Overridable Sub DopoCaricamento()
    End Sub

    ''' <summary>Chiamato dopo l'aggiunta di un elemento (i dettagli vi impostano i campi di legame).</summary>
    Protected Overridable Sub ElementoAggiunto(vElemento As CPerElement, vNuovo As Boolean)
    End Sub

    Private Sub ApplicaValoriDaiFiltri(vElemento As CPerElement)
        Dim vTabella As String = vElemento.NomeTabella
        For Each vFiltro As CPerFiltro In ListaCondizioni
            If vFiltro.Operatore.Trim <> "=" OrElse Not CPerFiltro.IsNomeSemplice(vFiltro.Campo) Then Continue For
            Dim vCampo As CField = Nothing
            If vFiltro.Tabella = "" OrElse String.Equals(vFiltro.Tabella, vTabella, StringComparison.OrdinalIgnoreCase) Then vCampo = vElemento.ElencoCampi.getCampo(vFiltro.Campo)
            ' A condition on a joined table, valued from a field, fills the new element's non-persistent field of that
            ' name (a unit's Id_Condominio, which its staircase picker reads).
            If vCampo Is Nothing AndAlso vFiltro.CampoValore IsNot Nothing Then vCampo = vElemento.ElencoCampiNonPersistenti.getCampo(vFiltro.Campo)
            If vCampo Is Nothing OrElse String.Equals(vCampo.FieldName, "Id", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim v As Object
            If vFiltro.CampoValore IsNot Nothing Then
                v = vFiltro.CampoValore.FieldValue
            Else
                v = vFiltro.Valore
                If TypeOf v Is String Then
                    Dim s As String = CStr(v).Trim
                    If s.Length >= 2 AndAlso s.StartsWith("'") AndAlso s.EndsWith("'") Then
                        v = s.Substring(1, s.Length - 2).Replace("''", "'")
                    ElseIf IsNumeric(s) Then
                        v = Double.Parse(s, CultureInfo.InvariantCulture)
                    Else
                        Continue For
                    End If
                End If
            End If
            vCampo.ImpostaValore(CGestoreDB.ValoreDaDb(vCampo, v), False)
        Next
    End Sub

    Public Sub AggiungiSottoCollezione(vColl As CPerCollection, Optional p2 As Boolean = False, Optional p3 As Boolean = False, Optional p4 As Boolean = False,
                                       Optional p5 As Boolean = False)
        If vColl Is Nothing Then Return
        AssicuraCaricamento()
        For Each vEl As CPerElement In vColl
            If Not fElementi.Contains(vEl) Then AggiungiNuovo(vEl)
        Next
    End Sub

    Public Sub AggiungiCollezione(vColl As CPerCollection)
        AggiungiSottoCollezione(vColl)
    End Sub

    ''' <summary>Segna l'elemento (o quello all'indice dato) da eliminare al prossimo Persisti.</summary>
    Public Sub Invalida(vIndiceOElemento As Object)
        Dim vEl As CPerElement
        If TypeOf vIndiceOElemento Is CPerElement Then
            vEl = CType(vIndiceOElemento, CPerElement)
        Else
            vEl = Item(CInt(vIndiceOElemento))
        End If
        If vEl Is Nothing Then Return
        vEl.Valido = False
        ElementoInvalidato(vEl)
    End Sub

    Protected Overridable Sub ElementoInvalidato(vEl As CPerElement)
    End Sub

    ''' <summary>Toglie dalla collezione gli elementi mai salvati (Id = 0).</summary>
    Public Sub RimuoviNonSalvati()
        AssicuraCaricamento()
        fElementi.RemoveAll(Function(x) x.Id = 0)
        If fSelezionati IsNot Nothing Then fSelezionati.RemoveAll(Function(x) x.Id = 0)
    End Sub

    Public Sub InvalidaTutti(Optional vRiferimento As String = "")
        For Each vEl As CPerElement In ToList()
            Invalida(vEl)
        Next
    End Sub

    ''' <summary>L'elemento valido all'indice dato.</summary>
    Public Function Validi(i As Integer) As CPerElement
        Return Validi(False).Item(i)
    End Function

    ''' <summary>Gli elementi non invalidati.</summary>
    Public Function Validi(Optional p As Boolean = False) As CPerCollection
        Dim vColl As New CPerCollection(ClasseElementi, Caller, fGestoreDb)
        vColl.NomeDescrittivo = NomeDescrittivo
        For Each vEl As CPerElement In Me
            If vEl.Valido AndAlso vEl.State <> PerState.psCancellato Then vColl.fElementi.Add(vEl)
        Next
        vColl.fState = fState
        Return vColl
    End Function

#End Region

#Region "Caricamento"

    ''' <summary>
    ''' Prepara la collezione per la classe data; con vCaricaSubito la carica subito, altrimenti al
    ''' primo accesso (dopo che il chiamante ha aggiunto filtri e ordinamenti). True se la
    ''' collezione è pronta (con vCaricaSubito: se il caricamento è riuscito).
    ''' </summary>
    Public Function CaricaElementi(vClasse As Type, Optional vNomeDescrittivo As String = "", Optional vCaricaSubito As Boolean = False,
                              Optional vAncheFigli As TipoCaricamentoFigli = TipoCaricamentoFigli.Delegato, Optional vGestoreDb As CGestoreDB = Nothing,
                              Optional vLimite As Integer = 0, Optional p7 As Boolean = True, Optional p8 As Boolean = True) As Boolean
        ClasseElementi = vClasse
        If vNomeDescrittivo <> "" Then NomeDescrittivo = vNomeDescrittivo
        If vGestoreDb IsNot Nothing Then fGestoreDb = vGestoreDb
        fLimite = vLimite
        fAncheFigli = vAncheFigli
        If vCaricaSubito Then
            fDaCaricare = False
            Return Carica(True, vAncheFigli) = SqlRisultato.srOk
        End If
        fDaCaricare = True
        Return vClasse IsNot Nothing
    End Function

    ''' <summary>La tabella principale della query.</summary>
    Public Function NomeTabellaElementi() As String
        If ClasseElementi Is Nothing Then Return ""
        Return CGestoreDB.CreaIstanza(ClasseElementi).NomeTabella
    End Function

    ''' <summary>Condizioni aggiuntive della query (i legami dei dettagli).</summary>
    Protected Overridable Function CondizioniAggiuntive(vTabella As String) As String
        Return ""
    End Function

    ''' <summary>La query della collezione: SELECT tabella.* FROM tabella [, tabelle dei filtri] WHERE ... ORDER BY ...</summary>
    Public Function CostruisciSql(Optional vSoloConteggio As Boolean = False) As String
        Dim vTabella As String = NomeTabellaElementi()
        Dim vFrom As New List(Of String) From {vTabella}
        vFrom.AddRange(ListaCondizioni.TabelleAggiuntive(vTabella))
        Dim vWhere As String = ListaCondizioni.ToSql(vTabella)
        Dim vAgg As String = CondizioniAggiuntive(vTabella)
        If vAgg <> "" Then vWhere = If(vWhere = "", vAgg, vAgg & " AND (" & vWhere & ")")
        Dim vSql As String
        If vSoloConteggio Then
            vSql = "SELECT count(*) FROM " & String.Join(", ", vFrom)
        Else
            vSql = "SELECT " & vTabella & ".* FROM " & String.Join(", ", vFrom)
        End If
        If vWhere <> "" Then vSql &= " WHERE " & vWhere
        If Not vSoloConteggio Then
            If ListaOrdinamenti.Count > 0 Then
                vSql &= " ORDER BY " & String.Join(", ", ListaOrdinamenti)
            Else
                vSql &= " ORDER BY " & vTabella & ".Posizione, " & vTabella & ".Id"
            End If
            If fLimite > 0 AndAlso LimitaRecordRisultati Then vSql &= " LIMIT " & fLimite
        End If
        Return vSql
    End Function

    ''' <summary>
    ''' Carica gli elementi dal database con i filtri e gli ordinamenti correnti. srOk (0) se riuscito. Con vDaCapo una
    ''' collezione che una maschera mostra si rilegge da capo: le condizioni aggiunte per la lettura precedente (una ricerca
    ''' precedente della maschera, come in frmSceltaAnagrafica) si tolgono; restano quelle che aveva quando la maschera l'ha
    ''' mostrata e quelle aggiunte per questa lettura.
    ''' </summary>
    Public Function Carica(Optional vDaCapo As Boolean = True, Optional vAncheFigli As TipoCaricamentoFigli = TipoCaricamentoFigli.Delegato,
                           Optional vGestoreDb As CGestoreDB = Nothing, Optional vGrant As UserGrant = UserGrant.UNKNOWN, Optional p5 As Boolean = False,
                           Optional p6 As Boolean = True) As SqlRisultato
        If vDaCapo AndAlso fCondizioniDellaMaschera IsNot Nothing AndAlso fCondizioniLette IsNot Nothing Then
            For Each vFiltro As CPerFiltro In fCondizioniLette.Except(fCondizioniDellaMaschera)
                ListaCondizioni.Remove(vFiltro)
            Next
        End If
        If fCondizioniDellaMaschera IsNot Nothing Then fCondizioniLette = ListaCondizioni.ToList()
        If vGestoreDb IsNot Nothing Then fGestoreDb = vGestoreDb
        fDaCaricare = False
        If ClasseElementi Is Nothing Then Return SqlRisultato.srNonEseguito
        fAncheFigli = vAncheFigli
        ' Una classe senza tabella che è la riga di una query si carica con il suo SELECT.
        Dim vProto As CPerElement = CGestoreDB.CreaIstanza(ClasseElementi)
        Dim vSqlQuery As String = If(vProto.VirtualDB, vProto.SqlDiCaricamento(), "")
        If vSqlQuery <> "" Then Return CaricaDaQuery(vSqlQuery)
        Dim vSql As String = CostruisciSql()
        fUltimoSql = Nothing
        Return CaricaDaSql(vSql, ClasseElementi, vAncheFigli)
    End Function

    Private Function CaricaDaSql(vSql As String, vClasse As Type, vAncheFigli As TipoCaricamentoFigli) As SqlRisultato
        fCaricamentoInCorso = True
        Try
            CaricaDaTabella(GestoreDb.CaricaTabella(vSql), vClasse)
            If vAncheFigli = TipoCaricamentoFigli.Immediato Then
                For Each vEl As CPerElement In fElementi
                    vEl.CaricaDettagliCaricati(True)
                Next
            End If
            Return SqlRisultato.srOk
        Catch ex As Exception
            GestoreDb.UltimoMessaggioErrore = ex.Message
            Return SqlRisultato.srErroreGenerico
        Finally
            fCaricamentoInCorso = False
        End Try
    End Function

    ''' <summary>Sostituisce il contenuto con un elemento per riga (colonne e campi abbinati per nome).</summary>
    Friend Sub CaricaDaTabella(vTabella As DataTable, Optional vClasse As Type = Nothing)
        If vClasse Is Nothing Then vClasse = ClasseElementi
        fElementi.Clear()
        If fSelezionati IsNot Nothing Then fSelezionati.Clear()
        For Each vRiga As DataRow In vTabella.Rows
            Dim vEl As CPerElement = CGestoreDB.CreaIstanza(vClasse)
            vEl.GestoreDb = GestoreDb
            vEl.CaricaDaRiga(vRiga)
            fElementi.Add(vEl)
        Next
        fDaCaricare = False
        fState = PerState.psNoModificato
        DopoCaricamento()
    End Sub

    ''' <summary>Sostituisce il contenuto con le righe di un SELECT qualunque, abbinando colonne (o alias) e campi per nome.</summary>
    Public Function CaricaDaQuery(vSql As String, Optional p2 As Boolean = False, Optional vGestoreDb As CGestoreDB = Nothing, Optional vClasse As Type = Nothing,
                                  Optional p5 As String = "", Optional p6 As Boolean = False) As SqlRisultato
        If vGestoreDb IsNot Nothing Then fGestoreDb = vGestoreDb
        If vClasse IsNot Nothing Then ClasseElementi = vClasse
        fUltimoSql = vSql
        fDaCaricare = False
        Return CaricaDaSql(vSql, ClasseElementi, TipoCaricamentoFigli.Delegato)
    End Function

    ''' <summary>Ricarica con l'ultima query (le stesse condizioni, non da capo).</summary>
    Public Overridable Sub Ricarica(Optional vSender As Object = Nothing, Optional p2 As Boolean = False)
        If fUltimoSql IsNot Nothing Then
            CaricaDaSql(fUltimoSql, ClasseElementi, TipoCaricamentoFigli.Delegato)
        Else
            Carica(False, fAncheFigli)
        End If
    End Sub

    Public Sub RefreshDati(Optional p As Boolean = False)
        Ricarica()
    End Sub

    ''' <summary>Il numero di righe sul database con i filtri correnti.</summary>
    Public ReadOnly Property GetDBCount As Integer
        Get
            Return CInt(Val(GestoreDb.LeggiDaSqlConParametri(CostruisciSql(True))))
        End Get
    End Property

#End Region

#Region "Salvataggio"

    ''' <summary>Salva gli elementi modificati ed elimina quelli invalidati, in una transazione. srOk (0) se riuscito.</summary>
    Public Function Persisti(Optional p1 As Boolean = True, Optional vLog As Boolean = True, Optional p3 As Boolean = False, Optional p4 As Boolean = False,
                             Optional vNomeDescrittivo As String = "") As SqlRisultato
        Dim vDb As CGestoreDB = GestoreDb
        Dim vTrans As Integer
        Try
            vTrans = vDb.IniziaTransazione(Me)
        Catch ex As Exception
            vDb.UltimoMessaggioErrore = ex.Message
            Return SqlRisultato.srErroreGenerico
        End Try
        Dim vRis As SqlRisultato = PersistiElementi(vLog, Nothing)
        If vRis <> SqlRisultato.srOk Then
            vDb.AnnullaTransazione()
            Return vRis
        End If
        Return vDb.ConfermaTransazione(vTrans)
    End Function

    ''' <summary>Salva ed elimina gli elementi nella transazione corrente.</summary>
    Friend Function PersistiElementi(vLog As Boolean, vSender As Object) As SqlRisultato
        For Each vEl As CPerElement In New List(Of CPerElement)(fElementi)
            If Not vEl.Valido Then
                If vEl.Id <> 0 AndAlso vEl.State <> PerState.psCancellato Then
                    If vEl.Elimina(True, True, vSender) <> SqlRisultato.srOk Then Return SqlRisultato.srErroreGenerico
                End If
                fElementi.Remove(vEl)
                Continue For
            End If
            PreparaPersistenzaElemento(vEl)
            Dim vRis As SqlRisultato = vEl.Persisti(True, vLog, True, vSender)
            If vRis <> SqlRisultato.srOk Then Return vRis
        Next
        fState = PerState.psNoModificato
        Return SqlRisultato.srOk
    End Function

    Protected Overridable Sub PreparaPersistenzaElemento(vEl As CPerElement)
    End Sub

    ''' <summary>Elimina tutti gli elementi dal database e svuota la collezione.</summary>
    Public Function CancellaTutti(vEliminazioneDiretta As Boolean, vChildren As Boolean, Optional p3 As Boolean = False, Optional vCaller As Object = Nothing) As SqlRisultato
        Dim vDb As CGestoreDB = GestoreDb
        Dim vTrans As Integer
        Try
            vTrans = vDb.IniziaTransazione(Me)
        Catch ex As Exception
            vDb.UltimoMessaggioErrore = ex.Message
            Return SqlRisultato.srErroreGenerico
        End Try
        For Each vEl As CPerElement In ToList()
            If vEl.Elimina(vChildren, vEliminazioneDiretta, vCaller) <> SqlRisultato.srOk Then
                vDb.AnnullaTransazione()
                Return SqlRisultato.srErroreGenerico
            End If
        Next
        fElementi.Clear()
        Return vDb.ConfermaTransazione(vTrans)
    End Function

#End Region

#Region "Ricerca in memoria"

    Private Shared Function ValoreCorrisponde(vCampo As CField, vValore As Object, vContiene As Boolean, vOperatore As String) As Boolean
        If vCampo Is Nothing Then Return False
        Dim vOp As String = If(vOperatore, "").Trim.ToLowerInvariant
        If TypeOf vValore Is CPerElement Then vValore = CType(vValore, CPerElement).Id
        If TypeOf vValore Is [Enum] Then vValore = CInt(vValore)
        If vOp = "and" Then Return (vCampo.AsInteger And CInt(vValore)) <> 0
        Dim vConfronto As Integer
        If vValore Is Nothing OrElse TypeOf vValore Is DBNull Then
            vConfronto = If(vCampo.AsString = "" OrElse (vCampo.IsNumericField AndAlso vCampo.AsDouble = 0), 0, 1)
        ElseIf TypeOf vValore Is Boolean Then
            vConfronto = If(vCampo.AsBoolean = CBool(vValore), 0, 1)
        ElseIf TypeOf vValore Is Date Then
            vConfronto = vCampo.AsDateTime.CompareTo(CDate(vValore))
        ElseIf vCampo.IsNumericField AndAlso IsNumeric(vValore) Then
            vConfronto = vCampo.AsDouble.CompareTo(CDbl(vValore))
        Else
            Dim a As String = vCampo.AsString
            Dim b As String = CStr(vValore)
            If vContiene OrElse vOp = "like" Then Return a.IndexOf(b.Replace("%", ""), StringComparison.OrdinalIgnoreCase) >= 0
            vConfronto = String.Compare(a.Trim, b.Trim, StringComparison.OrdinalIgnoreCase)
        End If
        Select Case vOp
            Case "<>", "!=" : Return vConfronto <> 0
            Case ">" : Return vConfronto > 0
            Case ">=" : Return vConfronto >= 0
            Case "<" : Return vConfronto < 0
            Case "<=" : Return vConfronto <= 0
            Case Else : Return vConfronto = 0
        End Select
    End Function

    ''' <summary>Il primo elemento il cui campo vale (o, con vContiene, contiene) il valore; Nothing se nessuno.</summary>
    Public Function TrovaIlPrimoDalValoreDelCampo(vCampo As String, vValore As Object, Optional vContiene As Boolean = False, Optional vOperatore As String = "",
                                                  Optional p5 As Boolean = False, Optional p6 As String = "") As CPerElement
        For Each vEl As CPerElement In Me
            If ValoreCorrisponde(vEl.getCampo(vCampo), vValore, vContiene, vOperatore) Then Return vEl
        Next
        Return Nothing
    End Function

    Public Function TrovaIlPrimoDalValoreDelCampo(Of T)(vCampo As String, vValore As T, Optional vContiene As Boolean = False, Optional vOperatore As String = "",
                                                        Optional p5 As Boolean = False, Optional p6 As String = "") As CPerElement
        Return TrovaIlPrimoDalValoreDelCampo(vCampo, CObj(vValore), vContiene, vOperatore, p5, p6)
    End Function

    ''' <summary>L'elemento predefinito (campo Predefinito), o Nothing.</summary>
    Public Function TrovaPredefinito() As CPerElement
        For Each vEl As CPerElement In Me
            If vEl.GetPredefinito() Then Return vEl
        Next
        Return Nothing
    End Function

    Public Function TrovaDalValoreDelCampo(vCampo As String, vValore As Object, Optional vOperatore As String = "", Optional p4 As Boolean = False) As CPerCollection
        Dim vColl As New CPerCollection(ClasseElementi, Caller, fGestoreDb)
        For Each vEl As CPerElement In Me
            If ValoreCorrisponde(vEl.getCampo(vCampo), vValore, False, vOperatore) Then vColl.fElementi.Add(vEl)
        Next
        vColl.fState = PerState.psNoModificato
        Return vColl
    End Function

    ''' <summary>Gli elementi che soddisfano tutte le condizioni "campo op valore" separate da ";".</summary>
    Public Function TrovaDalValoreDeiCampi(vFiltro As String, Optional p2 As Boolean = False, Optional p3 As Boolean = False, Optional p4 As Boolean = False) As CPerCollection
        Dim vCondizioni As New List(Of Tuple(Of String, String, String))
        For Each vParte As String In If(vFiltro, "").Split(";"c)
            If vParte.Trim = "" Then Continue For
            Dim vOp As String = Nothing
            Dim vPos As Integer = -1
            For Each vCand As String In {">=", "<=", "<>", "=", ">", "<"}
                vPos = vParte.IndexOf(vCand)
                If vPos > 0 Then
                    vOp = vCand
                    Exit For
                End If
            Next
            If vOp Is Nothing Then Continue For
            Dim vValore As String = vParte.Substring(vPos + vOp.Length).Trim
            If vValore.Length >= 2 AndAlso vValore.StartsWith("'") AndAlso vValore.EndsWith("'") Then vValore = vValore.Substring(1, vValore.Length - 2).Replace("''", "'")
            vCondizioni.Add(Tuple.Create(vParte.Substring(0, vPos).Trim, vOp, vValore))
        Next
        Dim vColl As New CPerCollection(ClasseElementi, Caller, fGestoreDb)
        For Each vEl As CPerElement In Me
            Dim vOk As Boolean = True
            For Each c In vCondizioni
                Dim vCampo As CField = vEl.getCampo(c.Item1)
                Dim vValore As Object = c.Item3
                If vCampo IsNot Nothing AndAlso vCampo.IsNumericField AndAlso IsNumeric(c.Item3) Then vValore = Double.Parse(c.Item3, CultureInfo.InvariantCulture)
                If Not ValoreCorrisponde(vCampo, vValore, False, c.Item2) Then
                    vOk = False
                    Exit For
                End If
            Next
            If vOk Then vColl.fElementi.Add(vEl)
        Next
        vColl.fState = PerState.psNoModificato
        Return vColl
    End Function

    ''' <summary>La ricerca standard per condizioni "campo op valore" separate da ";" (come TrovaDalValoreDeiCampi).</summary>
    Public Function TrovaDalValoreDeiCampi_RicercaStandard(vFiltro As String) As CPerCollection
        Return TrovaDalValoreDeiCampi(vFiltro)
    End Function

    Public Function TrovaConId(vId As Integer) As CPerElement
        For Each vEl As CPerElement In Me
            If vEl.Id = vId Then Return vEl
        Next
        Return Nothing
    End Function

    Public Function TrovaIdDalValoreCampo(vCampo As String, vValore As Object) As Integer
        Dim vEl As CPerElement = TrovaIlPrimoDalValoreDelCampo(vCampo, vValore)
        Return If(vEl Is Nothing, 0, vEl.Id)
    End Function

    ''' <summary>Come TrovaIlPrimoDalValoreDelCampo, confrontando i testi senza spazi.</summary>
    Public Function TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi(vCampo As String, vValore As Object, Optional p3 As Boolean = False) As CPerElement
        Dim vCercato As String = CStr(If(vValore, "")).Replace(" ", "")
        For Each vEl As CPerElement In Me
            Dim c As CField = vEl.getCampo(vCampo)
            If c IsNot Nothing AndAlso String.Equals(c.AsString.Replace(" ", ""), vCercato, StringComparison.OrdinalIgnoreCase) Then Return vEl
        Next
        Return Nothing
    End Function

    ''' <summary>La somma del campo sugli elementi (con vSoloValidi, solo quelli non invalidati).</summary>
    Public Function SommaDiCampo(vCampo As String, Optional vSoloValidi As Boolean = False) As Double
        Dim vSomma As Double = 0
        For Each vEl As CPerElement In Me
            If vSoloValidi AndAlso Not vEl.Valido Then Continue For
            Dim c As CField = vEl.getCampo(vCampo)
            If c IsNot Nothing Then vSomma += c.AsDouble
        Next
        Return vSomma
    End Function

    ''' <summary>I valori del campo uniti dal separatore (per liste SQL IN), ciascuno fra vPrefisso e vSuffisso.</summary>
    Public Function ListaValoriSeparati(vCampo As String, Optional vSoloValidi As Boolean = False, Optional vPrefisso As String = "", Optional vSuffisso As String = "",
                                        Optional vDistinti As Boolean = False, Optional vSeparatore As String = ",") As String
        Dim vValori As New List(Of String)
        For Each vEl As CPerElement In Me
            If vSoloValidi AndAlso Not vEl.Valido Then Continue For
            Dim c As CField = vEl.getCampo(vCampo)
            If c Is Nothing Then Continue For
            Dim s As String = If(c.IsNumericField, CGestoreDB.NumeroSql(c.FieldValue), c.AsString)
            s = vPrefisso & s & vSuffisso
            If vDistinti AndAlso vValori.Contains(s) Then Continue For
            vValori.Add(s)
        Next
        Return String.Join(vSeparatore, vValori)
    End Function

#End Region

#Region "Selezione"

    Private ReadOnly Property ListaSelezionati As List(Of CPerElement)
        Get
            If fSelezionati Is Nothing Then fSelezionati = New List(Of CPerElement)
            Return fSelezionati
        End Get
    End Property

    ''' <summary>Gli elementi selezionati (nelle maschere di scelta).</summary>
    Public ReadOnly Property Selezionati As CPerCollection
        Get
            Dim vColl As New CPerCollection(ClasseElementi, Caller, fGestoreDb)
            vColl.fElementi.AddRange(ListaSelezionati.Where(Function(x) fElementi.Contains(x)))
            vColl.fState = PerState.psNoModificato
            Return vColl
        End Get
    End Property

    ''' <summary>Il (primo) elemento selezionato; impostarlo lo rende l'unico selezionato (Nothing: nessuno).</summary>
    Public Property Selezionato As CPerElement
        Get
            Dim vSel As CPerCollection = Selezionati
            Return If(vSel.Count > 0, vSel(0), Nothing)
        End Get
        Set(value As CPerElement)
            ListaSelezionati.Clear()
            If value IsNot Nothing Then ListaSelezionati.Add(value)
        End Set
    End Property

    Public Function IsSelezionato(vEl As CPerElement) As Boolean
        Return ListaSelezionati.Contains(vEl)
    End Function

    ''' <summary>Il numero degli elementi selezionati.</summary>
    Public Function ContaISelezionati() As Integer
        Return ListaSelezionati.Where(Function(x) fElementi.Contains(x)).Count()
    End Function

    Public Sub SettaInSelezionati(vEl As CPerElement, Optional vSelezionato As Boolean = True)
        If vEl Is Nothing Then Return
        If vSelezionato Then
            If Not ListaSelezionati.Contains(vEl) Then ListaSelezionati.Add(vEl)
        Else
            ListaSelezionati.Remove(vEl)
        End If
    End Sub

    Public Sub SetTuttiSelezionati(vSelezionati As Boolean, Optional vSender As Object = Nothing)
        ListaSelezionati.Clear()
        If vSelezionati Then ListaSelezionati.AddRange(ToList())
    End Sub

    ''' <summary>Apre la maschera di scelta multipla; gli elementi scelti, o Nothing se annullata.</summary>
    Public Function SceglineMolti(Optional vCaller As Object = Nothing, Optional vControlloChiamante As Object = Nothing, Optional vMdiParent As Object = Nothing,
                                  Optional p4 As Object = Nothing, Optional vFormChiamante As Object = Nothing, Optional vCallerObject As Object = Nothing) As CPerCollection
        MultiSelezione = True
        StatoDiRicerca = True
        Dim vRis As Object = FunzioniEStampeBralaTix.MainController.CreaForm(Me, vCaller, vControlloChiamante, vMdiParent, p4, vFormChiamante, vCallerObject, True)
        If TypeOf vRis Is Boolean AndAlso CBool(vRis) Then Return Selezionati
        Return Nothing
    End Function

    ''' <summary>Apre la maschera di scelta; l'elemento scelto, o Nothing se annullata.</summary>
    Public Function SceglineUno(Optional vCaller As Object = Nothing, Optional vControlloChiamante As Object = Nothing, Optional vMdiParent As Object = Nothing,
                                Optional p4 As Object = Nothing, Optional vFormChiamante As Object = Nothing, Optional vCallerObject As Object = Nothing) As CPerElement
        MultiSelezione = False
        StatoDiRicerca = True
        Return TryCast(FunzioniEStampeBralaTix.MainController.CreaForm(Me, vCaller, vControlloChiamante, vMdiParent, p4, vFormChiamante, vCallerObject, True), CPerElement)
    End Function

    ''' <summary>Rilascia la selezione e la maschera che mostra la collezione.</summary>
    Public Sub Free(Optional vForm As Object = Nothing)
        If fSelezionati IsNot Nothing Then fSelezionati.Clear()
        StatoDiRicerca = False
        MultiSelezione = False
    End Sub

#End Region

End Class
