''' <summary>Base delle collezioni di dettaglio (CPerDetail, CPerDetails).</summary>
Public Class CPerCollDetail
    Inherits CPerCollection

    ''' <summary>Se True i figli si caricano da soli al primo accesso.</summary>
    Public Property AutoCaricamento As Boolean = True

    Public Sub New()
    End Sub

    Public Sub New(vOwnsObjects As Boolean, Optional vCaller As Object = Nothing, Optional vGestore As CGestoreDB = Nothing)
        MyBase.New(vOwnsObjects, vCaller, vGestore)
    End Sub

End Class
