''' <summary>
''' La risposta della richiesta di informazioni sulla licenza (credito residuo): status "ok",
''' errors e dest con il credito con e senza IVA.
''' </summary>
Public Class MD_Json_Get
    Public status As String
    Public errors As MD_Json_Errore()
    Public dest As MD_Json_Credito()

    Public Class MD_Json_Errore
        Public code As String
        Public msg As String
    End Class

    Public Class MD_Json_Credito
        Public credit As Decimal
        Public credit_noiva As Decimal
    End Class
End Class
