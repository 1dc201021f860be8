''' <summary>Collezione di dettaglio di un elemento (vedi CPerDetails).</summary>
Public Class CPerDetail
    Inherits CPerCollDetail

    Public Sub New()
    End Sub

    Public Sub New(vOwnsObjects As Boolean, Optional vCaller As Object = Nothing, Optional vGestore As CGestoreDB = Nothing)
        MyBase.New(vOwnsObjects, vCaller, vGestore)
    End Sub

End Class
