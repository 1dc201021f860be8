''' <summary>
''' Una richiesta MisterDoc per la visura di un fabbricato (condominio).
''' </summary>
Public Class CMisterDoc_RichiestaSuSito_VisuraFabbricato
    Inherits CMisterDoc_RichiestaSuSito

End Class
