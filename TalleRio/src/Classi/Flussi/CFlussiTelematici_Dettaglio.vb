''' <summary>
''' Un flusso dell'elenco CFlussiTelematici: il flusso stesso, con data e descrizione a portata di mano.
''' </summary>
Public Class CFlussiTelematici_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' The wrapped flow. It may be Nothing, and each read-only member below then returns an empty
    ''' value instead of failing.
    ''' </summary>
    Private mLinkFlusso As CFlussoTelematico

    Public Property LinkFlusso As CFlussoTelematico
        Get
            Return mLinkFlusso
        End Get
        Set(value As CFlussoTelematico)
            mLinkFlusso = value
        End Set
    End Property

    ''' <summary>
    ''' Reads through to the linked flow on every call, so a change made on the flow shows here
    ''' without copying anything.
    ''' </summary>
    Public ReadOnly Property Data As Date
        Get
            ' Date.MinValue stands for "no flow" here.
            If mLinkFlusso Is Nothing Then Return Date.MinValue
            Return mLinkFlusso.Data
        End Get
    End Property

    Public ReadOnly Property Descrizione As String
        Get
            If mLinkFlusso Is Nothing Then Return ""
            Return mLinkFlusso.Descrizione
        End Get
    End Property

    ''' <summary>
    ''' Hands vFromEditor on to the flow's own short description. It is empty when no flow is
    ''' linked.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If mLinkFlusso Is Nothing Then Return ""
        Return mLinkFlusso.CreaDescrizioneBreve(vFromEditor)
    End Function

End Class
