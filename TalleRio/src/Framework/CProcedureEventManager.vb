''' <summary>
''' Eventi di una procedura (CPerProcedura): OnEvent è il corpo della procedura, OnEnabled imposta
''' CPerProcedura.Enabled sul mittente.
''' </summary>
Public Class CProcedureEventManager

    Public Delegate Sub EventEvent(vSender As Object)
    Public Delegate Sub EnabledEvent(vSender As Object)

    Public Property OnEvent As EventEvent
    Public Property OnEnabled As EnabledEvent

End Class
