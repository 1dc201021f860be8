' Stand-in for TMaxCommon.CEsitoOperazione of the in-house TMaxCommon library, which cannot be had: the result of an
' operation asked to the launcher. Kept in the TMaxCommon namespace (not TalleRio) so that files importing
' GecoWebScraping.Classi still get the C# library's own CEsitoOperazione.

Namespace Global.TMaxCommon
    ''' <summary>
    ''' Result of an operation: outcome, error code, description, an attached value and the
    ''' results of its sub-operations.
    ''' </summary>
    Public Class CEsitoOperazione

        Public Property esito As EsitoOperazioneEnum = EsitoOperazioneEnum.Ok
        Public Property codiceErrore As TipoErroreEnum = TipoErroreEnum.Nessuno
        Public Property descrizione As String = ""
        Public Property datoAggiuntivo As Object
        Public ReadOnly Property listaSottoEsiti As New List(Of CEsitoOperazione)

        Public Sub New()
        End Sub

        Public Sub New(ByVal pEsito As EsitoOperazioneEnum, ByVal pDescrizione As String)
            esito = pEsito
            descrizione = If(pDescrizione, "")
        End Sub

        Public Sub New(ByVal pEsito As EsitoOperazioneEnum, ByVal pCodiceErrore As TipoErroreEnum, ByVal pDescrizione As String)
            Me.New(pEsito, pDescrizione)
            codiceErrore = pCodiceErrore
        End Sub

        ''' <summary>True only for a plain success (a warning is not Ok).</summary>
        Public ReadOnly Property IsOk As Boolean
            Get
                Return esito = EsitoOperazioneEnum.Ok
            End Get
        End Property

        Public ReadOnly Property IsErrore As Boolean
            Get
                Return esito = EsitoOperazioneEnum.Errore
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return esito.ToString & If(descrizione <> "", ": " & descrizione, "")
        End Function

    End Class
End Namespace
