''' <summary>The record of a per-condominium service for one condominium (LinkCondominio).</summary>
Public Class CGestoreServizi_Secondario_Condominiale
    Inherits CGestoreServizi_Secondario

    ''' <summary>The per-condominium service this record belongs to.</summary>
    Public Property LinkServizioPrincipale As CGestoreServizi_Principale_Condominiale
        Get
            Return CType(getCampo("Id_Servizio_Principale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGestoreServizi_Principale_Condominiale)
            CType(getCampo("Id_Servizio_Principale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function GetTestoRiferimento() As String
        If AssignedAndSet(LinkCondominio) Then Return LinkCondominio.SysDescrizioneBreve
        Return MyBase.GetTestoRiferimento()
    End Function

End Class
