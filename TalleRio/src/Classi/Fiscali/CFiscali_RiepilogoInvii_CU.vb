''' <summary>
''' The summary of the Certificazione Unica files sent for the studio's condominiums in a fiscal year, as the
''' services report it: for each condominium with the service and the sending active, the
''' submissions made (protocol, outcome, type).
''' </summary>
Public Class CFiscali_RiepilogoInvii_CU
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Riepilogo invii Certificazione Unica"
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
        Return CType(MainGestoreServizi.GetServizioPrincipale_Condominiale("CU"), CGestoreServizi_Fiscale)
    End Function

    ''' <summary>
    ''' Asks the services for the submissions and shows them, one group per condominium.
    ''' </summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        FISCALI_MostraRiepilogoInvii(GetServizio(), AnnoFiscale, "RIEPILOGO INVII " & "Certificazione Unica".ToUpper)
    End Sub
End Class
