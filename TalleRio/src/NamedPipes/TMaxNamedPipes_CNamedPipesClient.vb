' Stand-in for TMaxNamedPipes.CNamedPipesClient, the older name of the launcher's named-pipe client (the library is not
' available). The program creates the client under this name (frmMain.Asincroni.vb:22) and keeps it in a field typed with the
' newer name (FunzioniEStampeBralaTix.vb:70), so this one inherits all of DalriNixNamedPipes.CNamedPipesClient.
Namespace Global.TMaxNamedPipes

    Public Class CNamedPipesClient
        Inherits DalriNixNamedPipes.CNamedPipesClient

        Public Sub New(pNomePipe As String, pIdClient As Guid)
            MyBase.New(pNomePipe, pIdClient)
        End Sub

    End Class

End Namespace
