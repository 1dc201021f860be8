''' <summary>The notices collected at start-up; RichiamaModifica shows them in the notifications window.</summary>
Public Class CGestoreNotifiche

    Public ReadOnly Notifiche As New CPerCollection(GetType(CNotifica), Nothing, Nothing)

    Public Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        If Notifiche.Count = 0 Then Exit Sub
        Dim lForm As New frmNotifiche
        lForm.Carica(Notifiche)
        lForm.Show()
    End Sub

End Class
