''' <summary>The condominium website service ("ONL") for one condominium.</summary>
Public Class CGestoreServizi_Gecoonline_Condominio
    Inherits CGestoreServizi_Secondario_Condominiale
End Class
