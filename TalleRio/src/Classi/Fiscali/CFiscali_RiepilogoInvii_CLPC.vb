''' <summary>
''' The summary of the Certificazione spese straordinarie (CLPC) files sent for the studio's condominiums in a fiscal year, as the
''' services report it: for each condominium with the service and the sending active, the
''' submissions made (protocol, outcome, type).
''' </summary>
Public Class CFiscali_RiepilogoInvii_CLPC
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Riepilogo invii Certificazione spese straordinarie (CLPC)"
        ElencoCampi.CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, Today.Year - 1, Nothing, "Anno fiscale", Nothing, "")
    End Sub

    Public Property AnnoFiscale As Integer
        Get
            Return getCampo("Anno_Fiscale").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno_Fiscale").AsInteger = value
        End Set
    End Property

    Public Function GetServizio() As CGestoreServizi_Fiscale
        Return CType(MainGestoreServizi.GetServizioPrincipale_Condominiale("CS"), CGestoreServizi_Fiscale)
    End Function

    ''' <summary>
    ''' Asks the services for the submissions and shows them, one group per condominium.
    ''' </summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        FISCALI_MostraRiepilogoInvii(GetServizio(), AnnoFiscale, "RIEPILOGO INVII " & "Certificazione spese straordinarie (CLPC)".ToUpper)
    End Sub
End Class
