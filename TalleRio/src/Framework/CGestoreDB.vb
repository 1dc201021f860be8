Imports System.Data.Common
Imports System.Globalization
Imports System.Reflection
Imports Npgsql

''' <summary>
''' Accesso al database PostgreSQL (Npgsql): impostazioni di connessione, esecuzione di SQL,
''' transazioni annidate, frammenti SQL, caricamento degli elementi, collezioni globali, prototipi
''' delle classi persistenti e creazione/aggiornamento dello schema dai loro elenchi di campi.
''' </summary>
Public Class CGestoreDB

    ''' <summary>
    ''' A single connection per gestore. The Connection property creates it, and reopens it whenever
    ''' it is not open.
    ''' </summary>
    Private fConnessione As DbConnection
    Private fTransazione As DbTransaction
    ''' <summary>
    ''' Counts the nested IniziaTransazione calls; only the outermost one begins a database
    ''' transaction, and only the last ConfermaTransazione commits.
    ''' </summary>
    Private fLivelloTransazione As Integer
    ''' <summary>
    ''' Records that AnnullaTransazione rolled back while inner levels were still open, so their
    ''' later confirmations report an error.
    ''' </summary>
    Private fTransazioneAnnullata As Boolean
    ''' <summary>
    ''' A cache of the lowercase table names; Nothing means it must be reloaded. DDL run through
    ''' EseguiSql, CREATE TABLE and CreaSequence clear it.
    ''' </summary>
    Private fTabelleEsistenti As List(Of String)
    ''' <summary>
    ''' Shared, so it is built once for the whole process and reused by every gestore.
    ''' </summary>
    Private Shared fListaPrototipi As List(Of CPerElement)
    ''' <summary>
    ''' Names are compared without regard to case.
    ''' </summary>
    Private ReadOnly fCollezioniGlobali As New Dictionary(Of String, CPerCollection)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
    End Sub

#Region "Impostazioni di connessione"

    Public Property DBType As PerDbType = PerDbType.Postgres
    ''' <summary>Il server (host).</summary>
    Public Property DbPath As String = "localhost"
    Public Property DBPort As String = "5432"
    Public Property DBName As String = ""
    Public Property DBNomeUtenteDB As String = ""
    Public Property DBPasswordUtente As String = ""
    Public Property DBNomeServizio As String = ""
    Public Property PasswordServizio As String = ""
    Public Property DBAccountServizio As String = ""
    Public Property ProvaACorreggereErrori As Boolean
    Public Property UltimoMessaggioErrore As String = ""
    ''' <summary>
    ''' Traccia calls this with the text of every command built by CreaComando, without the
    ''' parameter values.
    ''' </summary>
    Public Property OnTraceSql As TraceSqlEvent
    Public Property SospendiLogDelete As Boolean
    ''' <summary>Il passaggio di consegne in corso (oggetto del programma), appeso al gestore.</summary>
    Public Property PassaggioConsegne As Object
    ''' <summary>Il lettore dell'ultima CaricaDataReader.</summary>
    Public Property DataReader As DbDataReader

    ''' <summary>Gli stati "a riposo" dei dati.</summary>
    Public ReadOnly Property StatiDiStasiDeiDati As New List(Of PerState) From {PerState.psNoModificato, PerState.psPersistente}
    ''' <summary>Gli stati di un elemento da eliminare o eliminato.</summary>
    Public ReadOnly Property StatiDiEliminazione As New List(Of PerState) From {PerState.psCancellazione, PerState.psCancellato}

    ''' <summary>Lunghezza predefinita dei campi di testo.</summary>
    Public ReadOnly Property MaxStringLength As Integer
        Get
            ' A fixed 255.
            Return 255
        End Get
    End Property

    ''' <summary>La stringa di connessione: per PostgreSQL dalle impostazioni, per OLE DB un file (DbPath) Access.</summary>
    Public Function StringaConnessione() As String
        ' For OLE DB only DbPath is used, as the data file of the Jet provider; the other settings
        ' are ignored.
        If DBType = PerDbType.OleDb Then Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DbPath
        Dim vSb As New NpgsqlConnectionStringBuilder
        vSb.Host = DbPath
        Dim vPorta As Integer = 5432
        ' A DBPort that is not an integer leaves the builder's default port: "5433" gives 5433,
        ' while "" keeps the default.
        If Integer.TryParse(DBPort, vPorta) Then vSb.Port = vPorta
        vSb.Database = DBName
        vSb.Username = DBNomeUtenteDB
        vSb.Password = DBPasswordUtente
        vSb.Pooling = True
        vSb.Timeout = 15
        ' Timeout is the number of seconds allowed to connect. A CommandTimeout of 0 puts no time
        ' limit on commands, so long statements such as schema changes are not cut off.
        vSb.CommandTimeout = 0
        vSb.Encoding = "UTF8"
        vSb.ClientEncoding = "UTF8"
        Return vSb.ConnectionString
    End Function

    ''' <summary>La connessione, aperta al primo uso.</summary>
    Public ReadOnly Property Connection As DbConnection
        Get
            If fConnessione Is Nothing Then
                If DBType = PerDbType.OleDb Then
                    fConnessione = New System.Data.OleDb.OleDbConnection(StringaConnessione())
                Else
                    fConnessione = New NpgsqlConnection(StringaConnessione())
                End If
            End If
            ' Any state other than Open, such as Closed or Broken, causes a reopen. The connection
            ' string is rebuilt first so changed settings take effect, which requires a closed
            ' connection.
            If fConnessione.State <> ConnectionState.Open Then
                If fConnessione.State <> ConnectionState.Closed Then fConnessione.Close()
                fConnessione.ConnectionString = StringaConnessione()
                fConnessione.Open()
            End If
            Return fConnessione
        End Get
    End Property

    ''' <summary>True se la connessione è (o può essere) aperta.</summary>
    Public ReadOnly Property ConnectionIsOpen As Boolean
        Get
            ' Reading this property tries to open the connection; a failure leaves its message in
            ' UltimoMessaggioErrore and gives False.
            Try
                Return Connection.State = ConnectionState.Open
            Catch ex As Exception
                UltimoMessaggioErrore = ex.Message
                Return False
            End Try
        End Get
    End Property

    Public Sub Close()
        ' A pending transaction is rolled back, and the level count is reset, before the
        ' connection is closed.
        If fTransazione IsNot Nothing Then
            Try
                fTransazione.Rollback()
            Catch
            End Try
            fTransazione = Nothing
            fLivelloTransazione = 0
        End If
        If fConnessione IsNot Nothing Then
            fConnessione.Close()
            fConnessione.Dispose()
            fConnessione = Nothing
        End If
    End Sub

    Public Function GetVersionePostgres() As String
        Try
            ' LeggiDaSql raises errors by default, so they are caught here and give "".
            Return LeggiDaSql("SHOW server_version")
        Catch ex As Exception
            UltimoMessaggioErrore = ex.Message
            Return ""
        End Try
    End Function

    Public Function EsisteDatabase(vNome As String) As Boolean
        ' The name is lowercased because PostgreSQL folds unquoted names to lowercase, and
        ' CreaDatabase creates the database unquoted.
        Return Val(LeggiDaSqlConParametri("SELECT count(*) FROM pg_database WHERE datname = @p0", vNome.ToLowerInvariant)) > 0
    End Function

    ''' <summary>Crea il database vNome (da eseguire sul database modello, PostgresModelDB).</summary>
    Public Function CreaDatabase(vNome As String) As SqlRisultato
        ' The name is placed into the statement as it is, so only names accepted by
        ' CPerFiltro.IsNomeSemplice get through.
        If Not CPerFiltro.IsNomeSemplice(vNome) Then Return SqlRisultato.srNonEseguito
        ' PostgreSQL requires template0 to choose an encoding different from the default
        ' template's. CREATE DATABASE cannot run inside a transaction block.
        Return EseguiSql("CREATE DATABASE " & vNome & " ENCODING 'UTF8' TEMPLATE template0")
    End Function

#End Region

#Region "Transazioni"

    ''' <summary>Apre una transazione, o un livello dentro quella in corso. Restituisce il livello.</summary>
    Public Function IniziaTransazione(vOwner As Object) As Integer
        ' Only the first level begins a real transaction, through the Connection property, which
        ' opens the connection when needed.
        If fLivelloTransazione = 0 Then
            fTransazione = Connection.BeginTransaction()
            fTransazioneAnnullata = False
        End If
        fLivelloTransazione += 1
        ' The first call returns 1; a nested call returns 2, and so on.
        Return fLivelloTransazione
    End Function

    ''' <summary>
    ''' Chiude il livello vId; il commit avviene alla chiusura del livello più esterno. Se nel
    ''' frattempo la transazione è stata annullata il risultato è srErroreGenerico.
    ''' </summary>
    Public Function ConfermaTransazione(vId As Integer) As SqlRisultato
        ' After a rollback with open inner levels, every pending confirmation returns an error,
        ' and the outermost one (vId 1) clears the flag. Example: Inizia gives 1, Inizia gives 2,
        ' then Annulla sets the flag and the level to 0. Conferma(2) returns an error and keeps
        ' the flag; Conferma(1) returns an error and clears it.
        If fTransazioneAnnullata AndAlso fLivelloTransazione = 0 Then
            If vId <= 1 Then fTransazioneAnnullata = False
            Return SqlRisultato.srErroreGenerico
        End If
        ' With no open level there is nothing to confirm.
        If fLivelloTransazione = 0 Then Return SqlRisultato.srNonEseguito
        fLivelloTransazione -= 1
        ' An inner level only decrements the count; the commit waits for level 0.
        If fLivelloTransazione > 0 Then Return SqlRisultato.srOk
        Try
            fTransazione.Commit()
            Return SqlRisultato.srOk
        Catch ex As Exception
            UltimoMessaggioErrore = ex.Message
            ' If the commit fails, a rollback is attempted and its own errors are ignored, so the
            ' caller sees only srErroreGenerico and the commit message.
            Try
                fTransazione.Rollback()
            Catch
            End Try
            Return SqlRisultato.srErroreGenerico
        Finally
            ' The transaction is disposed and cleared on both success and failure, so the next
            ' IniziaTransazione starts a fresh one.
            fTransazione.Dispose()
            fTransazione = Nothing
        End Try
    End Function

    ''' <summary>Annulla tutta la transazione in corso, a qualunque livello.</summary>
    Public Sub AnnullaTransazione()
        If fTransazione IsNot Nothing Then
            Try
                fTransazione.Rollback()
            Catch ex As Exception
                UltimoMessaggioErrore = ex.Message
            End Try
            fTransazione.Dispose()
            fTransazione = Nothing
            ' The flag is set only when more than one level was open; with a single level no
            ' confirmation is still pending to report the rollback.
            fTransazioneAnnullata = fLivelloTransazione > 1
        End If
        ' The level is reset even when there was no transaction object.
        fLivelloTransazione = 0
    End Sub

    Public ReadOnly Property InTransazione As Boolean
        Get
            Return fLivelloTransazione > 0
        End Get
    End Property

#End Region

#Region "Esecuzione SQL"

    Private Sub Traccia(vSql As String)
        ' Exceptions from the trace handler are swallowed, so tracing never stops a command.
        If OnTraceSql IsNot Nothing Then
            Try
                OnTraceSql.Invoke(vSql)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>Un comando sulla connessione, nella transazione in corso, con i parametri @p0, @p1...</summary>
    Public Function CreaComando(vSql As String, ParamArray vValori() As Object) As DbCommand
        Dim vCmd As DbCommand = Connection.CreateCommand()
        vCmd.CommandText = vSql
        ' The command joins the current transaction, or none when fTransazione is Nothing.
        vCmd.Transaction = fTransazione
        If vValori IsNot Nothing Then
            For i As Integer = 0 To vValori.Length - 1
                Dim vPar As DbParameter = vCmd.CreateParameter()
                ' Parameters are named p0, p1... in argument order, so the SQL must use @p0,
                ' @p1...; for example CreaComando("SELECT * FROM t WHERE id = @p0", 5). Nothing is
                ' sent as DBNull.
                vPar.ParameterName = "p" & i
                vPar.Value = If(vValori(i) Is Nothing, DBNull.Value, vValori(i))
                vCmd.Parameters.Add(vPar)
            Next
        End If
        Traccia(vSql)
        Return vCmd
    End Function

    ''' <summary>Esegue un'istruzione con parametri; eccezioni propagate.</summary>
    Public Function EseguiNonQuery(vSql As String, ParamArray vValori() As Object) As Integer
        ' Unlike EseguiSql, this lets exceptions reach the caller; VerificaECostruisciElement and
        ' CreaSequence rely on that to stop at the first failure.
        Using vCmd As DbCommand = CreaComando(vSql, vValori)
            Return vCmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Esegue un'istruzione con parametri senza eccezioni: srOk o srErroreGenerico.</summary>
    Public Function EseguiSqlConParametri(vSql As String, ParamArray vValori() As Object) As SqlRisultato
        Try
            EseguiNonQuery(vSql, vValori)
            Return SqlRisultato.srOk
        Catch ex As Exception
            UltimoMessaggioErrore = ex.Message
            Return SqlRisultato.srErroreGenerico
        End Try
    End Function

    ''' <summary>
    ''' Esegue DDL o DML. Non solleva eccezioni: srOk, o srErroreGenerico con il messaggio in
    ''' UltimoMessaggioErrore. Con vStatement valorizzato ne esegue il testo (Stmt) se vSql è vuoto.
    ''' </summary>
    Public Function EseguiSql(vSql As String, Optional p2 As String = "", Optional p3 As Boolean = True, Optional p4 As Boolean = True,
                              Optional p5 As Boolean = False, Optional p6 As Object = Nothing, Optional ByRef vStatement As CSqlStatement = Nothing,
                              Optional p8 As Boolean = False, Optional p9 As String = "") As SqlRisultato
        ' When vSql is empty, the text of vStatement is run instead; with neither, the result is
        ' srNonEseguito.
        If String.IsNullOrEmpty(vSql) AndAlso vStatement IsNot Nothing Then vSql = vStatement.Stmt
        If String.IsNullOrEmpty(vSql) Then Return SqlRisultato.srNonEseguito
        Try
            Using vCmd As DbCommand = CreaComando(vSql)
                vCmd.ExecuteNonQuery()
            End Using
            ' Only successful statements can invalidate the table cache.
            AggiornaTabelleEsistentiDaSql(vSql)
            Return SqlRisultato.srOk
        Catch ex As Exception
            UltimoMessaggioErrore = ex.Message
            Return SqlRisultato.srErroreGenerico
        End Try
    End Function

    ''' <summary>
    ''' Esegue subito un'istruzione (testo o CSqlStatement). Il primo argomento è la transazione, ma
    ''' alcuni chiamanti vi passano direttamente il testo.
    ''' </summary>
    Public Function ExecuteSqlNow(Optional vTrans As Object = Nothing, Optional vStatement As Object = Nothing, Optional p3 As Integer = -1, Optional p4 As Object = Nothing,
                                  Optional p5 As Boolean = True, Optional p6 As Boolean = False, Optional p7 As Boolean = True) As SqlRisultato
        Dim vSql As String = Nothing
        ' The statement argument wins. When it gives no text, vTrans is used if it holds text or a
        ' statement. The command always runs in the gestore's current transaction, through
        ' CreaComando.
        If TypeOf vStatement Is CSqlStatement Then
            vSql = CType(vStatement, CSqlStatement).Stmt
        ElseIf TypeOf vStatement Is String Then
            vSql = CStr(vStatement)
        End If
        If String.IsNullOrEmpty(vSql) Then
            If TypeOf vTrans Is String Then
                vSql = CStr(vTrans)
            ElseIf TypeOf vTrans Is CSqlStatement Then
                vSql = CType(vTrans, CSqlStatement).Stmt
            End If
        End If
        Return EseguiSql(vSql)
    End Function

    ''' <summary>Le righe di una query, già lette.</summary>
    Public Function CaricaTabella(vSql As String, ParamArray vValori() As Object) As DataTable
        ' All rows are read into memory and the reader is closed before returning; query errors
        ' propagate to the caller.
        Dim vTabella As New DataTable
        Using vCmd As DbCommand = CreaComando(vSql, vValori)
            Using vDr As DbDataReader = vCmd.ExecuteReader()
                vTabella.Load(vDr)
            End Using
        End Using
        Return vTabella
    End Function

    ''' <summary>
    ''' Prima colonna della prima riga, come testo ("" se non ci sono righe). Senza vIgnoraErrori
    ''' un errore solleva l'eccezione.
    ''' </summary>
    Public Function LeggiDaSql(vSql As String, Optional vIgnoraErrori As Boolean = False) As String
        Try
            Return LeggiDaSqlConParametri(vSql)
        Catch ex As Exception
            UltimoMessaggioErrore = ex.Message
            ' By default the exception is rethrown after its message is stored; with vIgnoraErrori
            ' it becomes "".
            If Not vIgnoraErrori Then Throw
            Return ""
        End Try
    End Function

    Public Function LeggiDaSqlConParametri(vSql As String, ParamArray vValori() As Object) As String
        Using vCmd As DbCommand = CreaComando(vSql, vValori)
            ' ExecuteScalar gives the first column of the first row, or Nothing when there are no
            ' rows.
            Dim v As Object = vCmd.ExecuteScalar()
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            ' Fractional numbers are formatted in the current culture: 2.5 becomes "2,5" under an
            ' Italian culture.
            If TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CStr(v)
            Return Convert.ToString(v, CultureInfo.CurrentCulture)
        End Using
    End Function

    ''' <summary>La prima colonna di ogni riga.</summary>
    Public Function GetListaValoridaSql(vSql As String) As List(Of Object)
        Dim vLista As New List(Of Object)
        Try
            For Each vRiga As DataRow In CaricaTabella(vSql).Rows
                ' Database nulls become Nothing in the list.
                vLista.Add(If(vRiga.IsNull(0), Nothing, vRiga(0)))
            Next
        Catch ex As Exception
            ' On an error the list holds the rows read so far (none, because CaricaTabella reads
            ' everything first), and the message is stored.
            UltimoMessaggioErrore = ex.Message
        End Try
        Return vLista
    End Function

    ''' <summary>Esegue la query e mette in DataReader un lettore sulle righe già lette.</summary>
    Public Function CaricaDataReader(vSql As String, Optional p2 As Object = Nothing) As DbDataReader
        ' The reader runs over rows already loaded, so the connection is free for other commands
        ' while the reader is in use.
        DataReader = New CPerDataReader(CaricaTabella(vSql))
        Return DataReader
    End Function

#End Region

#Region "Frammenti SQL"

    ''' <summary>
    ''' Builds an invariant numeric literal. Numeric text such as "1,5" under an Italian culture
    ''' becomes "1.5". Empty text or null gives "0". Booleans give 1/0, and enums their integer.
    ''' </summary>
    Friend Shared Function NumeroSql(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return "0"
        If TypeOf v Is String Then
            If CStr(v).Trim = "" Then Return "0"
            ' Non-numeric text is returned unchanged, so an expression or column name passes into
            ' the SQL as written.
            If Not IsNumeric(v) Then Return CStr(v)
            Return Convert.ToDouble(v, CultureInfo.CurrentCulture).ToString(CultureInfo.InvariantCulture)
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is [Enum] Then Return CInt(v).ToString(CultureInfo.InvariantCulture)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Letterale di testo con gli apici raddoppiati (e, se richiesto, le barre rovesciate).</summary>
    Public Function SqlString(v As Object) As String
        Dim s As String = If(v Is Nothing OrElse TypeOf v Is DBNull, "", CStr(v))
        ' Apostrophes are doubled: l'anno becomes 'l''anno'.
        s = s.Replace("'", "''")
        If s.Contains("\") AndAlso Not FunzioniFrameWorkMS.GlobParametriComuniProgramma.IgnoraSostituzioneCaratteriInQry Then
            ' When the text holds a backslash and the program parameter does not disable it, an
            ' escape string is produced with backslashes doubled: a\b becomes E'a\\b'.
            Return "E'" & s.Replace("\", "\\") & "'"
        End If
        Return "'" & s & "'"
    End Function

    ''' <summary>Letterale di data ('yyyy-mm-dd'); da un Date o da un testo "gg/mm/aaaa". Date.MinValue dà null.</summary>
    Public Function SqlDate(v As Object) As String
        Dim d As Date
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return "null"
        If TypeOf v Is Date Then
            d = CDate(v)
        ElseIf Not Date.TryParse(CStr(v), CultureInfo.GetCultureInfo("it-IT"), DateTimeStyles.None, d) Then
            Return "null"
        End If
        If d = Date.MinValue Then Return "null"
        Return "'" & d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
    End Function

    Public Function SqlTimeStamp(v As Date) As String
        ' Date.MinValue, the "no date" marker, becomes null.
        If v = Date.MinValue Then Return "null"
        Return "'" & v.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function

    Public Function SqlDouble(v As Object) As String
        Return NumeroSql(v)
    End Function

    Public ReadOnly Property SqlLower As String
        Get
            Return "lower"
        End Get
    End Property

    Public ReadOnly Property SqlUpper As String
        Get
            Return "upper"
        End Get
    End Property

    Public ReadOnly Property SqlTrim As String
        Get
            Return "trim"
        End Get
    End Property

    Public ReadOnly Property SqlConcat As String
        Get
            Return " || "
        End Get
    End Property

    Public ReadOnly Property SqlSubLeftString As String
        Get
            Return "substr"
        End Get
    End Property

    Public Function SqlIF(vCondizione As String, vAllora As String, vAltrimenti As String) As String
        ' Builds a searched CASE, so vCondizione must be a boolean SQL expression; all three parts
        ' are inserted as they are.
        Return "(CASE WHEN " & vCondizione & " THEN " & vAllora & " ELSE " & vAltrimenti & " END)"
    End Function

    Public Function SqlYear(vEspressione As String) As String
        Return "extract(year from " & vEspressione & ")"
    End Function

    Public Function SqlABS(vEspressione As String) As String
        Return "abs(" & vEspressione & ")"
    End Function

    ''' <summary>replace() of the expression; vDa and vA are texts (the callers pass " ", ""), quoted here.</summary>
    Public Function SqlReplace(vEspressione As String, vDa As String, vA As String) As String
        Return "replace(" & vEspressione & ", " & SqlString(vDa) & ", " & SqlString(vA) & ")"
    End Function

    ''' <summary>"col IN (valori)" dai valori del campo degli elementi; "" se la collezione è vuota.</summary>
    Public Function SqlIN(vColonna As String, vColl As CPerCollection, vCampo As String, Optional p4 As Object = Nothing, Optional p5 As Object = Nothing,
                          Optional vNot As Boolean = False) As String
        ' An empty collection gives "", for both IN and NOT IN, so callers must leave the
        ' condition out.
        If vColl Is Nothing OrElse vColl.Count = 0 Then Return ""
        Dim vValori As New List(Of String)
        For Each vEl As CPerElement In vColl
            Dim vC As CField = vEl.getCampo(vCampo)
            ' Elements without the field are skipped.
            If vC Is Nothing Then Continue For
            ' Numeric fields give unquoted numbers, others quoted text; duplicates are dropped and
            ' the first-seen order is kept. Ids 3, 5, 3 on column id give "(id IN (3, 5))".
            Dim s As String = If(vC.IsNumericField, NumeroSql(vC.FieldValue), SqlString(vC.AsString))
            If Not vValori.Contains(s) Then vValori.Add(s)
        Next
        If vValori.Count = 0 Then Return ""
        Return "(" & vColonna & If(vNot, " NOT IN (", " IN (") & String.Join(", ", vValori) & "))"
    End Function

    ''' <summary>Lato destro di un "like" su più valori: any(array['%a%', ...]).</summary>
    Public Function SQLLikeAny(vValori As List(Of String), vContiene As Boolean) As String
        Dim vLista As New List(Of String)
        For Each s As String In vValori
            ' With vContiene each value is wrapped in %: "ab" becomes '%ab%'.
            vLista.Add(SqlString(If(vContiene, "%" & s & "%", s)))
        Next
        ' An empty list gives any(array['']), which with LIKE matches only empty text.
        If vLista.Count = 0 Then vLista.Add("''")
        Return "any(array[" & String.Join(", ", vLista) & "])"
    End Function

#End Region

#Region "Conversione dei valori"

    ''' <summary>Il valore del campo come parametro per il database.</summary>
    Public Function ValorePerDb(vCampo As CField) As Object
        ' Reads the stored value, so calculated fields send what was stored, not their
        ' calculation. Nothing is sent as DBNull by CreaComando.
        Dim v As Object = vCampo.ValoreMemorizzato
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            If vCampo.IsStringField Then Return Nothing
            Return Nothing
        End If
        Select Case vCampo.FieldType
            Case PerFieldType.ftInteger
                ' Text in a numeric field is read with Val: "12abc" gives 12.
                If TypeOf v Is String Then Return CInt(Val(v))
                Return Convert.ToInt32(v)
            Case PerFieldType.ftDouble
                If TypeOf v Is String Then Return Val(v)
                Return Convert.ToDouble(v)
            Case PerFieldType.ftCurrency
                If TypeOf v Is String Then Return CDec(Val(v))
                Return Convert.ToDecimal(v)
            Case PerFieldType.ftBoolean
                Return CField.ConvertiInBooleano(v)
            Case PerFieldType.ftDateTime, PerFieldType.ftDate
                ' Goes through AsDateTime, so text dates are parsed; Date.MinValue, the "no date"
                ' marker, becomes null.
                Dim d As Date = vCampo.AsDateTime
                If d = Date.MinValue Then Return Nothing
                Return d
            Case PerFieldType.ftTime
                Dim d As Date = vCampo.AsDateTime
                ' A midnight time read from the database is stored as Date.MinValue; because it is
                ' still a Date it is sent as 00:00 rather than null. Text that is not a date gives
                ' null.
                If d = Date.MinValue AndAlso Not TypeOf v Is Date Then Return Nothing
                Return d.TimeOfDay
            Case PerFieldType.ftStrBool
                ' ftStrBool fields always reach the database as "S"/"N" text.
                If TypeOf v Is Boolean Then Return If(CBool(v), "S", "N")
                Return CStr(v)
            Case Else
                ' Other text types holding a Date get the field's display pattern.
                If TypeOf v Is Date Then Return vCampo.ConvertiInStringa(v)
                Return CStr(v)
        End Select
    End Function

    ''' <summary>Il valore letto dal database nel tipo del campo.</summary>
    Friend Shared Function ValoreDaDb(vCampo As CField, v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            ' A database null becomes "" for text fields and Nothing for the others.
            If vCampo.IsStringField Then Return ""
            Return Nothing
        End If
        Select Case vCampo.FieldType
            Case PerFieldType.ftInteger
                If TypeOf v Is String Then Return CInt(Val(v))
                Return Convert.ToInt32(v)
            Case PerFieldType.ftDouble
                If TypeOf v Is String Then Return Val(v)
                Return Convert.ToDouble(v)
            Case PerFieldType.ftCurrency
                If TypeOf v Is String Then Return CDec(Val(v))
                Return Convert.ToDecimal(v)
            Case PerFieldType.ftBoolean
                Return CField.ConvertiInBooleano(v)
            Case PerFieldType.ftDateTime, PerFieldType.ftDate, PerFieldType.ftTime
                ' A time column arrives as a TimeSpan and is placed on Date.MinValue, as
                ' AsDateTime does.
                If TypeOf v Is TimeSpan Then Return Date.MinValue.Add(CType(v, TimeSpan))
                If TypeOf v Is Date Then Return v
                If TypeOf v Is String AndAlso IsDate(v) Then Return CDate(v)
                Return Nothing
            Case Else
                ' A boolean column on a text field becomes "S"/"N".
                If TypeOf v Is Boolean Then Return If(CBool(v), "S", "N")
                If TypeOf v Is Date Then Return vCampo.ConvertiInStringa(v)
                Return Convert.ToString(v, CultureInfo.CurrentCulture)
        End Select
    End Function

#End Region

#Region "Caricamento degli elementi"

    ''' <summary>Crea un elemento della classe e lo carica dalla prima riga con campo = valore; Nothing se non c'è.</summary>
    Public Function CaricaOggettoDaCampoNumerico(vClasse As Type, vCampo As String, vValore As Object, Optional p4 As Boolean = False) As CPerElement
        Dim vValoreNum As Object = vValore
        ' Text goes through Val and enums become integers, then the parameter is sent as a Double:
        ' "12" gives 12.0, and Nothing gives 0.
        If TypeOf vValore Is String Then vValoreNum = Val(vValore)
        If TypeOf vValore Is [Enum] Then vValoreNum = CInt(vValore)
        Return CaricaPrimoElemento(vClasse, vCampo & " = @p0", Convert.ToDouble(vValoreNum))
    End Function

    Public Function CaricaOggettoDaCampoTesto(vClasse As Type, vCampo As String, vValore As Object, Optional p4 As Boolean = False,
                                              Optional p5 As Boolean = False, Optional p6 As Boolean = False) As CPerElement
        ' Nothing is searched as "".
        Return CaricaPrimoElemento(vClasse, vCampo & " = @p0", CStr(If(vValore, "")))
    End Function

    Public Function CaricaOggettiDaCampoTesto(vClasse As Type, vCampo As String, vValore As Object) As CPerCollection
        Dim vColl As New CPerCollection(vClasse, Nothing, Me)
        ' The prototype serves only to get the table name; rows come back ordered by id.
        Dim vProto As CPerElement = CreaIstanza(vClasse)
        vColl.CaricaDaTabella(CaricaTabella("SELECT * FROM " & vProto.NomeTabella & " WHERE " & vCampo & " = @p0 ORDER BY id", CStr(If(vValore, ""))))
        Return vColl
    End Function

    Public Function CreaECaricaElemento(vClasse As Type, vId As Integer, Optional vAncheFigli As TipoCaricamentoFigli = TipoCaricamentoFigli.Delegato,
                                        Optional p4 As Boolean = False) As CPerElement
        Dim vEl As CPerElement = CaricaPrimoElemento(vClasse, "id = @p0", vId)
        ' Details are loaded right away only with Immediato; other modes leave them to the
        ' element.
        If vEl IsNot Nothing AndAlso vAncheFigli = TipoCaricamentoFigli.Immediato Then vEl.CaricaDettagliCaricati()
        Return vEl
    End Function

    ''' <summary>Il primo elemento della classe che soddisfa la condizione WHERE data.</summary>
    Public Function CreaECaricaElementoSQL(vClasse As Type, vWhere As String) As CPerElement
        ' vWhere is raw SQL, inserted as it is.
        Return CaricaPrimoElemento(vClasse, vWhere)
    End Function

    Private Function CaricaPrimoElemento(vClasse As Type, vWhere As String, ParamArray vValori() As Object) As CPerElement
        Dim vEl As CPerElement = CreaIstanza(vClasse)
        vEl.GestoreDb = Me
        Dim vSql As String = "SELECT * FROM " & vEl.NomeTabella
        If Not String.IsNullOrEmpty(vWhere) Then vSql &= " WHERE " & vWhere
        ' There is no ORDER BY, so when several rows match PostgreSQL may return any one of them.
        vSql &= " LIMIT 1"
        Dim vTab As DataTable
        Try
            ' A query error gives Nothing, the same as no row; only UltimoMessaggioErrore tells
            ' the two apart.
            vTab = CaricaTabella(vSql, vValori)
        Catch ex As Exception
            UltimoMessaggioErrore = ex.Message
            Return Nothing
        End Try
        If vTab.Rows.Count = 0 Then Return Nothing
        vEl.CaricaDaRiga(vTab.Rows(0))
        Return vEl
    End Function

    Public Shared Function CreaIstanza(vClasse As Type) As CPerElement
        ' The class needs a public parameterless constructor; otherwise Activator raises
        ' MissingMethodException.
        Return CType(Activator.CreateInstance(vClasse), CPerElement)
    End Function

    ''' <summary>Le collezioni globali (cataloghi) per nome.</summary>
    Public ReadOnly Property CollezioniGlobali As Dictionary(Of String, CPerCollection)
        Get
            Return fCollezioniGlobali
        End Get
    End Property

    Public Function TrovaCollezioneGlobale(vNome As String) As CPerCollection
        Dim vColl As CPerCollection = Nothing
        ' A Nothing or unknown name gives Nothing; names are compared without regard to case.
        If vNome IsNot Nothing AndAlso fCollezioniGlobali.TryGetValue(vNome, vColl) Then Return vColl
        Return Nothing
    End Function

#End Region

#Region "Prototipi e metadati"

    ''' <summary>Il tipo della classe persistente con il nome dato, o Nothing.</summary>
    Public Shared Function TrovaTipoElemento(vNomeClasse As String) As Type
        If String.IsNullOrEmpty(vNomeClasse) Then Return Nothing
        For Each vTipo As Type In TipiElemento()
            ' Both the simple and the full type name are accepted, without regard to case; the
            ' first match in name order wins.
            If String.Equals(vTipo.Name, vNomeClasse, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(vTipo.FullName, vNomeClasse, StringComparison.OrdinalIgnoreCase) Then Return vTipo
        Next
        Return Nothing
    End Function

    Private Shared Function TipiElemento() As List(Of Type)
        Dim vTipi() As Type
        Try
            vTipi = GetType(CPerElement).Assembly.GetTypes()
        Catch ex As ReflectionTypeLoadException
            ' When some types of the assembly cannot load, the loadable ones are kept instead of
            ' failing.
            vTipi = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        ' Only concrete, non-generic subclasses of CPerElement with a parameterless constructor
        ' qualify, sorted by name so every list built from them has the same order.
        Return vTipi.Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso Not t.ContainsGenericParameters AndAlso
                                       t.IsSubclassOf(GetType(CPerElement)) AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing).
                     OrderBy(Function(t) t.Name, StringComparer.Ordinal).ToList()
    End Function

    ''' <summary>Un'istanza di ogni classe persistente del programma (le classi che non si costruiscono sono saltate).</summary>
    Public ReadOnly Property ListaPrototipi As List(Of CPerElement)
        Get
            ' Built on the first read and then kept for the whole process, because the field is
            ' Shared.
            If fListaPrototipi Is Nothing Then
                Dim vLista As New List(Of CPerElement)
                For Each vTipo As Type In TipiElemento()
                    Try
                        ' A class with no table of its own (a set of parameters, an import, a view...) is no persistent
                        ' class: the callers run SQL on the NomeTabella of every prototype (ImportaOggetti).
                        Dim vIstanza As CPerElement = CreaIstanza(vTipo)
                        If vIstanza.NomeTabella <> "" AndAlso Not vIstanza.VirtualDB Then vLista.Add(vIstanza)
                    Catch ex As Exception
                        ' A class whose constructor raises is skipped; only the last such message
                        ' stays in UltimoMessaggioErrore.
                        UltimoMessaggioErrore = vTipo.Name & ": " & ex.Message
                    End Try
                Next
                fListaPrototipi = vLista
            End If
            Return fListaPrototipi
        End Get
    End Property

    ''' <summary>Un'istanza della classe che usa la tabella, o Nothing.</summary>
    Public Function TrovaClasseDalNomeTabella(vNomeTabella As String) As Object
        For Each vProto As CPerElement In ListaPrototipi
            ' A new instance is returned, not the shared prototype, so the caller may change it
            ' freely.
            If Not vProto.VirtualDB AndAlso String.Equals(vProto.NomeTabella, vNomeTabella, StringComparison.OrdinalIgnoreCase) Then Return CreaIstanza(vProto.GetType)
        Next
        Return Nothing
    End Function

    ''' <summary>L'utente sceglie una classe persistente fra i prototipi; Nothing se annulla.</summary>
    Public Function ScegliSingoloModello() As CPerElement
        Dim vProtos As List(Of CPerElement) = ListaPrototipi.Where(Function(p) Not p.VirtualDB AndAlso p.NomeTabella <> "").ToList()
        ' The Using block disposes the form and the three controls when the dialog closes.
        Using vForm As New Form, vLista As New ListBox, vOk As New Button, vAnnulla As New Button
            vForm.Text = "Scegli la tabella"
            vForm.StartPosition = FormStartPosition.CenterScreen
            vForm.Size = New Size(420, 480)
            vLista.Dock = DockStyle.Fill
            For Each vProto As CPerElement In vProtos
                vLista.Items.Add(vProto.NomeTabella & " - " & vProto.DescrizioneTabella)
            Next
            Dim vPannello As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            vOk.Text = "OK" : vOk.DialogResult = DialogResult.OK
            vAnnulla.Text = "Annulla" : vAnnulla.DialogResult = DialogResult.Cancel
            ' With RightToLeft flow the first control added, Annulla, ends up at the right.
            vPannello.Controls.Add(vAnnulla) : vPannello.Controls.Add(vOk)
            ' The bottom panel is added last, so WinForms docks it first and the list fills only
            ' the space left above it.
            vForm.Controls.Add(vLista) : vForm.Controls.Add(vPannello)
            vForm.AcceptButton = vOk : vForm.CancelButton = vAnnulla
            ' Items were added in the same order as vProtos, so the selected index maps directly
            ' to the prototype.
            If vForm.ShowDialog() = DialogResult.OK AndAlso vLista.SelectedIndex >= 0 Then Return vProtos(vLista.SelectedIndex)
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Crea o aggiorna le tabelle: di un solo modello (blnSingola con pModello o pClasse), o di tutti
    ''' i prototipi. True se tutte le tabelle sono a posto.
    ''' </summary>
    Public Function CostruisciMetadati(Optional blnTutti As Boolean = True, Optional blnEscludiClassiSenzaTabelle As Boolean = False,
                                       Optional pStringaNomeClassi As String = "", Optional pStringaPropertyName As String = "",
                                       Optional blnSingola As Boolean = False, Optional pClasse As Object = Nothing,
                                       Optional pModello As CPerElement = Nothing) As Boolean
        ' pClasse may be a Type or an element instance; an explicit pModello wins over both.
        If pModello Is Nothing AndAlso TypeOf pClasse Is Type Then pModello = CreaIstanza(CType(pClasse, Type))
        If pModello Is Nothing AndAlso TypeOf pClasse Is CPerElement Then pModello = CType(pClasse, CPerElement)
        ' Only with blnSingola is a single model built; otherwise the prototypes are processed.
        If blnSingola AndAlso pModello IsNot Nothing Then Return VerificaECostruisciElement(pModello, Nothing, Nothing)
        Dim vNomi As New List(Of String)
        ' The class names are split on commas or semicolons and trimmed; an empty string means
        ' every prototype.
        If Not String.IsNullOrEmpty(pStringaNomeClassi) Then vNomi.AddRange(pStringaNomeClassi.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim))
        Dim vOk As Boolean = True
        For Each vProto As CPerElement In ListaPrototipi
            If vNomi.Count > 0 AndAlso Not vNomi.Exists(Function(n) String.Equals(n, vProto.GetType.Name, StringComparison.OrdinalIgnoreCase)) Then Continue For
            ' A failure does not stop the loop; the result is False if any table failed.
            If Not VerificaECostruisciElement(vProto, Nothing, Nothing) Then vOk = False
        Next
        Return vOk
    End Function

#End Region

#Region "Schema"

    ''' <summary>I nomi (minuscoli) delle tabelle esistenti nello schema public.</summary>
    Public ReadOnly Property TabelleEsistenti As List(Of String)
        Get
            If fTabelleEsistenti Is Nothing Then
                Dim vLista As New List(Of String)
                For Each vRiga As DataRow In CaricaTabella("SELECT table_name FROM information_schema.tables WHERE table_schema = 'public'").Rows
                    ' Names are stored lowercase, so EsisteTabella can compare a lowercased name.
                    vLista.Add(CStr(vRiga(0)).ToLowerInvariant)
                Next
                fTabelleEsistenti = vLista
            End If
            Return fTabelleEsistenti
        End Get
    End Property

    Private Sub AggiornaTabelleEsistentiDaSql(vSql As String)
        If fTabelleEsistenti Is Nothing Then Return
        Dim s As String = vSql.TrimStart().ToLowerInvariant
        ' The cache is cleared only by statements that start with CREATE TABLE or DROP TABLE, or
        ' by an ALTER TABLE that renames; CREATE TABLE IF NOT EXISTS also qualifies. Other
        ' statements leave the table list untouched.
        If s.StartsWith("create table") OrElse s.StartsWith("drop table") OrElse (s.StartsWith("alter table") AndAlso s.Contains(" rename to ")) Then
            fTabelleEsistenti = Nothing
        End If
    End Sub

    Public Function EsisteTabella(vNomeTabella As String) As Boolean
        Return TabelleEsistenti.Contains(vNomeTabella.ToLowerInvariant)
    End Function

    Private Function ColonneEsistenti(vNomeTabella As String) As Dictionary(Of String, String)
        Dim vColonne As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each vRiga As DataRow In CaricaTabella("SELECT column_name, data_type, character_maximum_length FROM information_schema.columns " &
                                                   "WHERE table_schema = 'public' AND table_name = @p0", vNomeTabella.ToLowerInvariant).Rows
            Dim vTipo As String = CStr(vRiga(1))
            ' The length is appended, as in "character varying(255)", to match the form TipoSql is
            ' compared in.
            If Not vRiga.IsNull(2) Then vTipo &= "(" & CStr(vRiga(2)) & ")"
            vColonne(CStr(vRiga(0))) = vTipo
        Next
        Return vColonne
    End Function

    ''' <summary>La definizione di una colonna: nome e tipo.</summary>
    Private Shared Function DefinizioneColonna(vCampo As CPerField) As String
        Return vCampo.FieldName & " " & vCampo.TipoSql()
    End Function

    ''' <summary>
    ''' Crea la tabella dell'elemento dai suoi campi (8 colonne di sistema più quelle dichiarate),
    ''' o aggiunge le colonne mancanti; crea la tabella Seq con la riga id = 0 e gli indici.
    ''' </summary>
    Public Function VerificaECostruisciElement(vElemento As CPerElement, p2 As Object, p3 As Object) As Boolean
        ' Virtual elements and tables whose names are not simple count as fine and are left
        ' untouched.
        If vElemento Is Nothing OrElse vElemento.VirtualDB OrElse Not CPerFiltro.IsNomeSemplice(vElemento.NomeTabella) Then Return True
        Try
            Dim vTabella As String = vElemento.NomeTabella
            If Not EsisteTabella(vTabella) Then
                Dim vColonne As New List(Of String)
                For Each vCampo As CPerField In vElemento.ElencoCampi
                    ' The Id column always becomes an integer primary key, whatever its declared
                    ' type.
                    If String.Equals(vCampo.FieldName, "Id", StringComparison.OrdinalIgnoreCase) Then
                        vColonne.Add("Id integer NOT NULL PRIMARY KEY")
                    Else
                        vColonne.Add(DefinizioneColonna(vCampo))
                    End If
                Next
                ' EseguiNonQuery raises on failure, so the catch below turns any DDL error into
                ' False with the table name in the message.
                EseguiNonQuery("CREATE TABLE " & vTabella & " (" & String.Join(", ", vColonne) & ")")
                ' The cache must be reset here, because EseguiNonQuery does not pass through
                ' AggiornaTabelleEsistentiDaSql.
                fTabelleEsistenti = Nothing
            Else
                Dim vEsistenti As Dictionary(Of String, String) = ColonneEsistenti(vTabella)
                For Each vCampo As CPerField In vElemento.ElencoCampi
                    ' Only missing columns are added; existing columns keep their type, and
                    ' columns not declared are left in place.
                    If Not vEsistenti.ContainsKey(vCampo.FieldName) Then EseguiNonQuery(AggiungiCampo("ALTER TABLE " & vTabella & " ", vCampo))
                Next
            End If
            Dim vSeq As String = vElemento.NomeSequenceEffettivo
            If Not EsisteTabella(vSeq) Then
                ' The counter table starts from the current maximum id, so new ids follow the
                ' existing rows: with a maximum of 40 the next id is 41.
                Dim vMax As String = LeggiDaSql("SELECT coalesce(max(id), 0) FROM " & vTabella)
                If CreaSequence(vSeq, False, CInt(Val(vMax))) <> StatoInserimento.Inserito Then Return False
            End If
            Dim vIndici As CPerListaIndici = vElemento.ElencoIndici
            If vIndici IsNot Nothing Then
                For Each vIndice As CPerIndice In vIndici
                    ' The primary key index is skipped, since it was created with the table.
                    If vIndice.Opzione <> OpzioneIndice.ChiavePrimaria Then vIndice.CreateOrUPdate(Nothing, False, False, Me)
                Next
            End If
            Return True
        Catch ex As Exception
            UltimoMessaggioErrore = vElemento.NomeTabella & ": " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>True se la colonna esiste già col tipo dichiarato; altrimenti la crea o ne cambia il tipo (False).</summary>
    Public Function VerificaECostruisciCampo(vCampo As CPerField) As Boolean
        If vCampo Is Nothing OrElse vCampo.ParentElement Is Nothing Then Return False
        Dim vTabella As String = vCampo.ParentElement.NomeTabella
        If Not EsisteTabella(vTabella) Then
            VerificaECostruisciElement(vCampo.ParentElement, Nothing, Nothing)
            ' A missing table is built from the whole element and the result is False, because the
            ' column did not exist before.
            Return False
        End If
        Dim vEsistenti As Dictionary(Of String, String) = ColonneEsistenti(vTabella)
        Dim vTipoEsistente As String = Nothing
        If Not vEsistenti.TryGetValue(vCampo.FieldName, vTipoEsistente) Then
            ' A missing column is added, and the result is again False.
            EseguiSql(AggiungiCampo("ALTER TABLE " & vTabella & " ", vCampo))
            Return False
        End If
        If TipiEquivalenti(vTipoEsistente, vCampo.TipoSql()) Then Return True
        vCampo.UltimaVerifica = SqlRisultato.srErroreCampoTipo
        ' Only the first clause, the type change, is run; the DROP NOT NULL clause is discarded.
        Dim vAlter As String = AlterField("", vCampo).Split({"|$|"}, StringSplitOptions.RemoveEmptyEntries)(0)
        EseguiSql("ALTER TABLE " & vTabella & " " & vAlter)
        Return False
    End Function

    Private Shared Function TipiEquivalenti(vEsistente As String, vDichiarato As String) As Boolean
        ' information_schema reports "timestamp without time zone" and "time without time zone",
        ' so these are shortened before an exact, case-insensitive comparison with TipoSql.
        Dim a As String = vEsistente.ToLowerInvariant.Replace("timestamp without time zone", "timestamp").Replace("time without time zone", "time")
        Return a = vDichiarato.ToLowerInvariant
    End Function

    ''' <summary>L'istruzione che aggiunge la colonna del campo; senza prefisso è un ALTER TABLE completo.</summary>
    Public Function AggiungiCampo(vPrefisso As String, vCampo As CPerField) As String
        If String.IsNullOrEmpty(vPrefisso) Then vPrefisso = "ALTER TABLE " & vCampo.ParentElement.NomeTabella & " "
        Return vPrefisso & "ADD COLUMN " & DefinizioneColonna(vCampo)
    End Function

    ''' <summary>Le clausole ALTER COLUMN che portano la colonna al tipo dichiarato, separate da "|$|".</summary>
    Public Function AlterField(vPrefisso As String, vCampo As CPerField) As String
        Dim vTipo As String = vCampo.TipoSql()
        Dim vClausole As New List(Of String)
        ' The USING cast has PostgreSQL convert the existing data; a value that cannot be cast
        ' makes the whole ALTER fail.
        vClausole.Add(vPrefisso & "ALTER COLUMN " & vCampo.FieldName & " TYPE " & vTipo & " USING " & vCampo.FieldName & "::" & vTipo)
        If vCampo.Nullabile Then vClausole.Add(vPrefisso & "ALTER COLUMN " & vCampo.FieldName & " DROP NOT NULL")
        ' The clauses are joined with "|$|" so callers can split them and run them one at a time.
        Return String.Join("|$|", vClausole)
    End Function

    Public Function EliminaCampo(vCampo As String, vTabella As String, Optional p3 As String = "") As SqlRisultato
        ' IF EXISTS makes dropping a column that is already gone succeed.
        Return EseguiSql("ALTER TABLE " & vTabella & " DROP COLUMN IF EXISTS " & vCampo)
    End Function

    Public Function IstanziaIndice(vCampo As CField, vOpzione As OpzioneIndice) As CPerIndice
        Dim vTabella As String = If(vCampo IsNot Nothing AndAlso vCampo.ParentElement IsNot Nothing, vCampo.ParentElement.NomeTabella, "")
        Return New CPerIndice(vTabella, vCampo.FieldName, vOpzione)
    End Function

    ''' <summary>Elimina gli indici della tabella, tranne la chiave primaria.</summary>
    Public Function DropTuttiGliIndici(vTabella As String) As SqlRisultato
        Dim vRis As SqlRisultato = SqlRisultato.srOk
        ' Primary key indexes are excluded; the table name is lowercased to match pg_class.
        For Each vNome As Object In GetListaValoridaSqlConParametri("SELECT i.relname FROM pg_index x JOIN pg_class i ON i.oid = x.indexrelid " &
                                                                      "JOIN pg_class t ON t.oid = x.indrelid WHERE t.relname = @p0 AND NOT x.indisprimary", vTabella.ToLowerInvariant)
            ' A failed drop does not stop the loop; the result then reports srErroreGenerico.
            If EseguiSql("DROP INDEX IF EXISTS " & CStr(vNome)) <> SqlRisultato.srOk Then vRis = SqlRisultato.srErroreGenerico
        Next
        Return vRis
    End Function

    Private Function GetListaValoridaSqlConParametri(vSql As String, ParamArray vValori() As Object) As List(Of Object)
        Dim vLista As New List(Of Object)
        For Each vRiga As DataRow In CaricaTabella(vSql, vValori).Rows
            vLista.Add(vRiga(0))
        Next
        Return vLista
    End Function

    ''' <summary>Crea la tabella dei contatori vNome (id, currval) con la riga id = 0 e currval dato.</summary>
    Public Function CreaSequence(vNome As String, p2 As Boolean, vCurrVal As Object) As StatoInserimento
        Try
            ' IF NOT EXISTS lets this run on an existing counter table: its rows are then deleted
            ' and replaced, so a call always resets the counter.
            EseguiNonQuery("CREATE TABLE IF NOT EXISTS " & vNome & " (Id integer NOT NULL PRIMARY KEY, currval integer NOT NULL DEFAULT 0)")
            fTabelleEsistenti = Nothing
            EseguiNonQuery("DELETE FROM " & vNome)
            ' vCurrVal is read with Val; Nothing gives 0.
            EseguiNonQuery("INSERT INTO " & vNome & " (Id, currval) VALUES (0, @p0)", CInt(Val(If(vCurrVal, 0))))
            Return StatoInserimento.Inserito
        Catch ex As Exception
            UltimoMessaggioErrore = ex.Message
            Return StatoInserimento.NonInserito
        End Try
    End Function

    Public Function GetCurrValFromSequence(vNome As String) As Integer
        ' A missing row gives "", and therefore 0.
        Return CInt(Val(LeggiDaSql("SELECT currval FROM " & vNome & " WHERE id = 0")))
    End Function

    ''' <summary>Il prossimo id della tabella (currval + 1, scritto nella tabella Seq nella transazione corrente).</summary>
    Public Function ProssimoId(vElemento As CPerElement) As Integer
        Dim vSeq As String = vElemento.NomeSequenceEffettivo
        ' The increment and the read happen in a single UPDATE ... RETURNING. The row stays locked
        ' until the transaction ends, so concurrent inserts receive different ids.
        Dim vRis As String = LeggiDaSqlConParametri("UPDATE " & vSeq & " SET currval = currval + 1 WHERE id = 0 RETURNING currval")
        ' When the row id = 0 is missing, it is rebuilt from the table's maximum id: with a
        ' maximum of 40 the row gets 41, and 41 is returned.
        If vRis = "" Then
            Dim vMax As Integer = CInt(Val(LeggiDaSql("SELECT coalesce(max(id), 0) FROM " & vElemento.NomeTabella)))
            EseguiNonQuery("INSERT INTO " & vSeq & " (Id, currval) VALUES (0, @p0)", vMax + 1)
            Return vMax + 1
        End If
        Return CInt(vRis)
    End Function

    ''' <summary>Sostituisce nel testo di uno script SQL il proprietario (OWNER TO ...) con l'utente della connessione.</summary>
    Public Function FixOwnerTestoImportato(vTesto As String) As String
        If String.IsNullOrEmpty(vTesto) OrElse DBNomeUtenteDB = "" Then Return vTesto
        ' The name after OWNER TO, quoted or bare, is replaced without regard to case: "OWNER TO
        ' old_owner;" becomes "OWNER TO " plus the connection user.
        Return System.Text.RegularExpressions.Regex.Replace(vTesto, "(OWNER\s+TO\s+)(""[^""]+""|[A-Za-z_][A-Za-z0-9_]*)", "${1}" & DBNomeUtenteDB,
                                                            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Ripristina il database da un file di testo SQL (scelto dall'utente se vFile è vuoto) con psql.
    ''' Con vSvuotaPrima ricrea prima lo schema public; con vChiediConferma chiede conferma. True se
    ''' il ripristino è riuscito.
    ''' </summary>
    Public Function RestoreDBDaFileDiTesto(vFile As String, vSvuotaPrima As Boolean, vChiediConferma As Boolean) As Boolean
        If String.IsNullOrEmpty(vFile) Then
            Using vDlg As New OpenFileDialog
                vDlg.Title = "File dei dati da ripristinare"
                vDlg.Filter = "File SQL (*.sql;*.txt)|*.sql;*.txt|Tutti i file (*.*)|*.*"
                ' Cancelling the file dialog returns False before anything is changed.
                If vDlg.ShowDialog() <> DialogResult.OK Then Return False
                vFile = vDlg.FileName
            End Using
        End If
        If Not IO.File.Exists(vFile) Then Return False
        If vChiediConferma AndAlso MessageBox.Show("I dati del database " & DBName & " saranno sostituiti da quelli del file " & vFile & ". Proseguire?",
                                                   "Ripristino dati", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return False
        If vSvuotaPrima Then
            ' CASCADE drops every object in the public schema; if either statement fails, the
            ' restore stops before psql runs.
            If EseguiSql("DROP SCHEMA public CASCADE") <> SqlRisultato.srOk OrElse EseguiSql("CREATE SCHEMA public") <> SqlRisultato.srOk Then Return False
        End If
        ' The gestore's connection is closed, rolling back any pending transaction, and the table
        ' cache is reset because psql changes the schema behind it.
        Close()
        fTabelleEsistenti = Nothing
        Try
            Dim vPsi As New ProcessStartInfo("psql")
            ' ON_ERROR_STOP makes psql stop at the first error with a non-zero exit code, and -q
            ' suppresses its normal messages.
            vPsi.Arguments = "-h """ & DbPath & """ -p " & DBPort & " -U """ & DBNomeUtenteDB & """ -d """ & DBName & """ -v ON_ERROR_STOP=1 -q -f """ & vFile & """"
            ' The password is passed in PGPASSWORD, not on the command line; psql must be found on
            ' the PATH.
            vPsi.EnvironmentVariables("PGPASSWORD") = DBPasswordUtente
            vPsi.UseShellExecute = False
            vPsi.RedirectStandardError = True
            vPsi.CreateNoWindow = True
            Using vProc As Process = Process.Start(vPsi)
                ' Standard error is read to the end before WaitForExit, so a full pipe buffer
                ' cannot block psql.
                Dim vErrori As String = vProc.StandardError.ReadToEnd()
                vProc.WaitForExit()
                ' The error text is stored even when psql succeeds; it is then empty or holds
                ' warnings.
                UltimoMessaggioErrore = vErrori
                Return vProc.ExitCode = 0
            End Using
        Catch ex As Exception
            UltimoMessaggioErrore = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Svuota le tabelle dei prototipi (e azzera le Seq). ProteggiDatiSistema lascia catalogo,
    ''' parametri e utenti.
    ''' </summary>
    Public Function SvuotaDB(vTipo As TipoSvuotamentoDB) As SqlRisultato
        ' Protection is by class name, and only with ProteggiDatiSistema.
        Dim vProtette As String() = {"CCatalogo", "CParametroSistema", "CUtente", "CGruppoUtente"}
        Dim vRis As SqlRisultato = SqlRisultato.srOk
        For Each vProto As CPerElement In ListaPrototipi
            ' Virtual prototypes, tables whose names are not simple, and tables that do not exist
            ' are skipped.
            If vProto.VirtualDB OrElse Not CPerFiltro.IsNomeSemplice(vProto.NomeTabella) OrElse Not EsisteTabella(vProto.NomeTabella) Then Continue For
            If vTipo = TipoSvuotamentoDB.ProteggiDatiSistema AndAlso vProtette.Contains(vProto.GetType.Name) Then Continue For
            ' DELETE rather than TRUNCATE, so rows are removed one by one and foreign keys without
            ' cascade can make it fail. A failure is recorded and the loop goes on.
            If EseguiSql("DELETE FROM " & vProto.NomeTabella) <> SqlRisultato.srOk Then vRis = SqlRisultato.srErroreGenerico
            ' Every row of the counter table is set to 0, so the next ProssimoId returns 1.
            If EsisteTabella(vProto.NomeSequenceEffettivo) Then EseguiSql("UPDATE " & vProto.NomeSequenceEffettivo & " SET currval = 0")
        Next
        Return vRis
    End Function

#End Region

End Class
