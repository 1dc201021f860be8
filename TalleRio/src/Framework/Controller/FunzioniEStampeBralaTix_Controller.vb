''' <summary>The controller's global accessor.</summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>The program's controller, created on first use.</summary>
    Public Function MainController() As CBaseController
        If fMainController Is Nothing Then
            fMainController = New CBaseController
        End If
        Return fMainController
    End Function

End Module
