''' <summary>
''' La parte comune di ogni risposta delle API report: status ("ok" se riuscita) ed errors.
''' </summary>
Public Class JSONReport_RispostaBase
    Public status As String
    Public errors As JSON_Error()
End Class
