' Stand-in for the wire format of the launcher's named-pipe library (DalriNixNamedPipes / TMaxNamedPipes), which is not
' available. Each message travels as one line of JSON holding this envelope; stubs/Launcher speaks the same format.
Namespace Global.DalriNixNamedPipes

    ''' <summary>
    ''' One line on the pipe. Tipo is the message class name (e.g. "CMessaggioRichiestaDatiLicenza"), Messaggio its JSON.
    ''' A reply carries the Id of the request in RispostaA, and its outcome in Esito ("Ok", "Warning", "Errore"),
    ''' CodiceErrore and Descrizione.
    ''' </summary>
    Public Class CBustaNamedPipes
        Public Id As String
        Public RispostaA As String
        Public ClientID As String
        Public Tipo As String
        Public Messaggio As String
        Public Esito As String
        Public CodiceErrore As String
        Public Descrizione As String
    End Class

End Namespace
