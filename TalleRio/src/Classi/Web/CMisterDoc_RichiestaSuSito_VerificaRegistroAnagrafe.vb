''' <summary>
''' Una richiesta MisterDoc per la verifica del registro dell'anagrafe condominiale.
''' </summary>
Public Class CMisterDoc_RichiestaSuSito_VerificaRegistroAnagrafe
    Inherits CMisterDoc_RichiestaSuSito

End Class
