Imports GecoWebScraping.Classi

''' <summary>
''' Una sessione di lavoro sul portale: il browser della libreria (Form) per quelle credenziali.
''' </summary>
Public Class CGestoreGeCoWebScaping_Sessione

    Public Property Login As CGestoreGeCoWebScaping_Login
    Public Property Form As FrmEdge

    Public Sub New(pLogin As CGestoreGeCoWebScaping_Login, pMostraBrowser As Boolean)
        Login = pLogin
        Form = New FrmEdge
        If pMostraBrowser Then pLogin.SuggerisciMostraBrowser = True
    End Sub

End Class
