' Stand-in for DalriNixNamedPipes.CNamedPipesClient of the launcher's named-pipe library, which is not available.
' It talks to the launcher (stubs/Launcher stands in for it) over System.IO.Pipes, one JSON envelope
' (CBustaNamedPipes) a line.
Imports System.IO
Imports System.IO.Pipes
Imports System.Threading
Imports Newtonsoft.Json
Imports MessaggiTrayGeco
Imports TalleRio
Imports TMaxCommon

Namespace Global.DalriNixNamedPipes

    ''' <summary>
    ''' Client side of the pipe the launcher opens for the program (--NPName), identified by the id the launcher gave
    ''' it (--NPClientID). Connetti opens the pipe and introduces the client; InviaMessaggioEAttendiRisposta sends a
    ''' request and waits for the reply to it; messages the launcher sends on its own raise OnRicezioneMessaggio.
    ''' </summary>
    Public Class CNamedPipesClient

        ''' <summary>
        ''' Raised on the background reading thread, not on the caller's thread. It fires only for
        ''' envelopes with an empty RispostaA whose Messaggio can be read as the base class, so
        ''' handlers get only the base fields (Action, Dati, and the rest), never the derived ones.
        ''' </summary>
        Public Event OnRicezioneMessaggio(pMessaggio As CMessaggioNamedPipesBase)

        Private ReadOnly mNomePipe As String
        Private ReadOnly mIdClient As Guid
        Private mPipe As NamedPipeClientStream
        Private mLettore As StreamReader
        Private mScrittore As StreamWriter
        Private ReadOnly mLockScrittura As New Object
        ''' <summary>
        ''' Pending requests, keyed by envelope Id. Caller threads and the reading thread both use
        ''' this dictionary, so every access locks on the dictionary itself.
        ''' </summary>
        Private ReadOnly mInAttesa As New Dictionary(Of String, TaskCompletionSource(Of CBustaNamedPipes))
        Private mThreadLettura As Thread

        ''' <summary>
        ''' Used twice: as the pipe connect timeout (10 becomes 10000 ms) and as the wait for the
        ''' reply to the Connessione envelope.
        ''' </summary>
        Public Const SECONDI_CONNESSIONE As Integer = 10

        Public Sub New(pNomePipe As String, pIdClient As Guid)
            mNomePipe = pNomePipe
            mIdClient = pIdClient
        End Sub

        Public ReadOnly Property NomePipe As String
            Get
                Return mNomePipe
            End Get
        End Property

        Public ReadOnly Property IdClient As Guid
            Get
                Return mIdClient
            End Get
        End Property

        Public ReadOnly Property IsConnesso As Boolean
            Get
                ' Becomes False as soon as Chiudi sets mPipe to Nothing, so later sends fail fast
                ' instead of writing to a disposed stream.
                Return mPipe IsNot Nothing AndAlso mPipe.IsConnected
            End Get
        End Property

        ''' <summary>
        ''' Opens the pipe and sends the Connessione message with the client id. The launcher must answer Ok, otherwise
        ''' the outcome is an error and the pipe is closed.
        ''' </summary>
        Public Async Function Connetti() As Task(Of CEsitoOperazione)
            ' In VB a Nothing string also equals "", so a missing name is caught here too.
            If mNomePipe = "" Then
                Return CreaEsito(Of Object)("Errore", "", "Nome della pipe non indicato", Nothing)
            End If
            Try
                mPipe = New NamedPipeClientStream(".", mNomePipe, PipeDirection.InOut)
                ' Connect blocks, so it runs on the thread pool. After 10000 ms it throws, and the
                ' Catch below turns that into an error outcome.
                Await Task.Run(Sub() mPipe.Connect(SECONDI_CONNESSIONE * 1000))
                ' UTF8Encoding(False) writes no byte order mark, so the first JSON line reaches
                ' the launcher without extra bytes before it.
                mLettore = New StreamReader(mPipe, New Text.UTF8Encoding(False))
                mScrittore = New StreamWriter(mPipe, New Text.UTF8Encoding(False))
                ' Each envelope must be flushed as soon as it is written; otherwise the launcher
                ' never sees the request and the reply wait only ends by timeout.
                mScrittore.AutoFlush = True
                ' The reading thread must run before any request is sent, because only
                ' CicloLettura completes the waits in mInAttesa. IsBackground keeps it from
                ' holding the process open.
                mThreadLettura = New Thread(AddressOf CicloLettura)
                mThreadLettura.IsBackground = True
                mThreadLettura.Start()
            Catch ex As Exception
                Chiudi()
                Return CreaEsito(Of Object)("Errore", "", "Impossibile aprire la pipe " & mNomePipe & ": " & ex.Message, Nothing)
            End Try

            ' Id and ClientID are left empty here because InviaEAttendi fills them in.
            Dim lBusta As New CBustaNamedPipes With {.Tipo = "Connessione", .Messaggio = ""}
            Dim lRisposta As CBustaNamedPipes = Await InviaEAttendi(lBusta, SECONDI_CONNESSIONE)
            If lRisposta Is Nothing Then
                Chiudi()
                Return CreaEsito(Of Object)("Errore", "", "Nessuna risposta alla connessione sulla pipe " & mNomePipe, Nothing)
            End If
            ' An Esito missing from EsitoOperazioneEnum becomes Errore in CreaEsito, so an
            ' unexpected reply also closes the pipe.
            Dim lEsito As CEsitoOperazione = CreaEsito(Of Object)(lRisposta.Esito, lRisposta.CodiceErrore, lRisposta.Descrizione, Nothing)
            If Not lEsito.IsOk Then Chiudi()
            Return lEsito
        End Function

        ''' <summary>
        ''' Sends pMessaggio and waits at most pTimeoutSecondi for the reply; the reply's message, read as T, is the
        ''' outcome's datoAggiuntivo.
        ''' </summary>
        Public Async Function InviaMessaggioEAttendiRisposta(Of T)(pMessaggio As CMessaggioNamedPipesBase, pTimeoutSecondi As Integer) As Task(Of CEsitoOperazione(Of T))
            If Not IsConnesso Then
                Return CreaEsito(Of T)("Errore", "", "Non connesso a " & mNomePipe, Nothing)
            End If
            ' Tipo is the runtime class name, for example CMessaggioRichiestaDatiLicenza, not the
            ' declared parameter type.
            Dim lBusta As New CBustaNamedPipes With {.Tipo = pMessaggio.GetType.Name,
                                                    .Messaggio = JsonConvert.SerializeObject(pMessaggio)}
            Dim lRisposta As CBustaNamedPipes = Await InviaEAttendi(lBusta, pTimeoutSecondi)
            If lRisposta Is Nothing Then
                Return CreaEsito(Of T)("Errore", "", "Nessuna risposta entro " & pTimeoutSecondi & " secondi", Nothing)
            End If
            Dim lDato As Object = Nothing
            ' A reply with an empty Messaggio still gives back the launcher's outcome, with
            ' datoAggiuntivo left as Nothing.
            If lRisposta.Messaggio <> "" Then
                Try
                    lDato = JsonConvert.DeserializeObject(lRisposta.Messaggio, GetType(T))
                Catch ex As Exception
                    Return CreaEsito(Of T)("Errore", "", "Risposta non leggibile: " & ex.Message, Nothing)
                End Try
            End If
            Return CreaEsito(Of T)(lRisposta.Esito, lRisposta.CodiceErrore, lRisposta.Descrizione, lDato)
        End Function

        ''' <summary>Sends a message that needs no reply (for example, a reply to one of the launcher's messages).</summary>
        Public Function InviaMessaggio(pMessaggio As CMessaggioNamedPipesBase) As Boolean
            If Not IsConnesso Then Return False
            ' This Id is never put into mInAttesa, so if a reply does arrive, CicloLettura finds
            ' no wait for it and drops it.
            Return Scrivi(New CBustaNamedPipes With {.Id = Guid.NewGuid.ToString, .ClientID = mIdClient.ToString,
                                                     .Tipo = pMessaggio.GetType.Name, .Messaggio = JsonConvert.SerializeObject(pMessaggio)})
        End Function

        Public Sub Chiudi()
            Try
                ' An exception from Dispose is swallowed so that the pending waits below are still
                ' released.
                If mPipe IsNot Nothing Then mPipe.Dispose()
            Catch
            End Try
            mPipe = Nothing
            ' Each pending wait completes with Nothing, so InviaEAttendi returns at once instead
            ' of running out its timeout, and its callers report that no reply came.
            SyncLock mInAttesa
                For Each lAttesa In mInAttesa.Values
                    lAttesa.TrySetResult(Nothing)
                Next
                mInAttesa.Clear()
            End SyncLock
        End Sub

        Private Async Function InviaEAttendi(pBusta As CBustaNamedPipes, pTimeoutSecondi As Integer) As Task(Of CBustaNamedPipes)
            ' A fresh Guid for each send keeps every reply matched to exactly one request.
            pBusta.Id = Guid.NewGuid.ToString
            pBusta.ClientID = mIdClient.ToString
            Dim lAttesa As New TaskCompletionSource(Of CBustaNamedPipes)
            SyncLock mInAttesa
                ' The wait is registered before the write, so a reply that comes back before the
                ' Await is still matched.
                mInAttesa(pBusta.Id) = lAttesa
            End SyncLock
            If Not Scrivi(pBusta) Then
                SyncLock mInAttesa
                    mInAttesa.Remove(pBusta.Id)
                End SyncLock
                Return Nothing
            End If
            ' Math.Max sets a floor of one second: a timeout of 0 or less waits 1000 ms, while 30
            ' waits 30000 ms.
            Dim lFinita As Task = Await Task.WhenAny(lAttesa.Task, Task.Delay(Math.Max(pTimeoutSecondi, 1) * 1000))
            ' The entry is removed whichever task finished, so a reply arriving after the timeout
            ' finds no entry and is discarded.
            SyncLock mInAttesa
                mInAttesa.Remove(pBusta.Id)
            End SyncLock
            ' The task has already completed here, so Result does not block.
            If lFinita Is lAttesa.Task Then Return lAttesa.Task.Result
            Return Nothing
        End Function

        Private Function Scrivi(pBusta As CBustaNamedPipes) As Boolean
            Try
                ' The lock stops envelopes from different threads interleaving. Json.NET's default
                ' formatting puts no line breaks in the JSON, so each envelope stays on one line.
                SyncLock mLockScrittura
                    mScrittore.WriteLine(JsonConvert.SerializeObject(pBusta))
                End SyncLock
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub CicloLettura()
            Try
                Do
                    ' ReadLine returns Nothing once the launcher closes its end, which ends the
                    ' loop.
                    Dim lRiga As String = mLettore.ReadLine()
                    If lRiga Is Nothing Then Exit Do
                    If lRiga.Trim = "" Then Continue Do
                    Dim lBusta As CBustaNamedPipes
                    Try
                        lBusta = JsonConvert.DeserializeObject(Of CBustaNamedPipes)(lRiga)
                    Catch
                        ' A malformed line is skipped rather than ending the connection.
                        Continue Do
                    End Try
                    If lBusta Is Nothing Then Continue Do
                    ' A non-empty RispostaA marks a reply to one of our requests. Anything else is
                    ' a message the launcher sent on its own.
                    If lBusta.RispostaA <> "" Then
                        Dim lAttesa As TaskCompletionSource(Of CBustaNamedPipes) = Nothing
                        SyncLock mInAttesa
                            ' The entry is removed under the lock, so a second reply with the same
                            ' RispostaA finds nothing.
                            If mInAttesa.TryGetValue(lBusta.RispostaA, lAttesa) Then mInAttesa.Remove(lBusta.RispostaA)
                        End SyncLock
                        ' TrySetResult does nothing if the wait was already completed, for example
                        ' by Chiudi.
                        If lAttesa IsNot Nothing Then lAttesa.TrySetResult(lBusta)
                    Else
                        Dim lMessaggio As CMessaggioNamedPipesBase = Nothing
                        Try
                            ' If Messaggio is missing or cannot be read, no event is raised.
                            lMessaggio = JsonConvert.DeserializeObject(Of CMessaggioNamedPipesBase)(lBusta.Messaggio)
                        Catch
                        End Try
                        If lMessaggio IsNot Nothing Then RaiseEvent OnRicezioneMessaggio(lMessaggio)
                    End If
                Loop
            Catch ex As Exception
            End Try
            ' Whatever ends the loop (end of stream or an exception), the pipe is closed and every
            ' waiting request is released.
            Chiudi()
        End Sub

        ''' <summary>
        ''' Builds the outcome from its wire form: pEsito and pCodiceErrore are the names of EsitoOperazioneEnum and
        ''' TipoErroreEnum members ("Ok", "Warning", "Errore"); an unknown outcome counts as an error.
        ''' </summary>
        Protected Shared Function CreaEsito(Of T)(pEsito As String, pCodiceErrore As String, pDescrizione As String, pDato As Object) As CEsitoOperazione(Of T)
            Dim lEsito As New CEsitoOperazione(Of T)
            Dim lValore As Object = Nothing
            ' The name comparison is case-sensitive, so "ok" or an empty value both count as
            ' Errore.
            If pEsito = "" OrElse Not [Enum].GetNames(GetType(EsitoOperazioneEnum)).Contains(pEsito) Then pEsito = "Errore"
            lEsito.esito = [Enum].Parse(GetType(EsitoOperazioneEnum), pEsito)
            ' An empty or unknown code leaves codiceErrore at its default value.
            If pCodiceErrore <> "" AndAlso [Enum].GetNames(GetType(TipoErroreEnum)).Contains(pCodiceErrore) Then
                lEsito.codiceErrore = [Enum].Parse(GetType(TipoErroreEnum), pCodiceErrore)
            End If
            lEsito.descrizione = pDescrizione
            lEsito.datoAggiuntivo = pDato
            Return lEsito
        End Function

    End Class

End Namespace
