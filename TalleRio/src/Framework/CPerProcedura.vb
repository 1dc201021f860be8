''' <summary>
''' Comando offerto dall'editor di un elemento o di un dettaglio (un pulsante): OnEvent è l'azione,
''' OnEnabled imposta Enabled.
''' </summary>
Public Class CPerProcedura

    Public fEnabled As Boolean = True
    Private ReadOnly fEventManager As New CProcedureEventManager
    Private ReadOnly fListaParametri As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Property Nome As String = ""
    Public Property Parent As Object
    Public Property Risultato As Boolean

    Public Sub New(vParent As Object)
        Parent = vParent
    End Sub

    Public ReadOnly Property EventManager As CProcedureEventManager
        Get
            Return fEventManager
        End Get
    End Property

    ''' <summary>Abilitazione: se c'è un gestore OnEnabled lo chiama prima di rispondere.</summary>
    Private fCalcoloEnabledInCorso As Boolean

    Public Property Enabled As Boolean
        Get
            If fEventManager.OnEnabled IsNot Nothing AndAlso Not fCalcoloEnabledInCorso Then
                fCalcoloEnabledInCorso = True
                Try
                    fEventManager.OnEnabled.Invoke(Me)
                Finally
                    fCalcoloEnabledInCorso = False
                End Try
            End If
            Return fEnabled
        End Get
        Set(value As Boolean)
            fEnabled = value
        End Set
    End Property

    ''' <summary>Parametri passati alla procedura, per chiave.</summary>
    Public Property ListaParametri(vChiave As String) As Object
        Get
            Dim v As Object = Nothing
            fListaParametri.TryGetValue(vChiave, v)
            Return v
        End Get
        Set(value As Object)
            fListaParametri(vChiave) = value
        End Set
    End Property

    ''' <summary>Esegue l'azione della procedura; riceve il controllo che l'ha chiesta (il pulsante), o la procedura se non c'è.</summary>
    Public Sub Esegui(Optional vSender As Object = Nothing)
        If fEventManager.OnEvent IsNot Nothing Then fEventManager.OnEvent.Invoke(If(vSender, Me))
    End Sub

End Class
