''' <summary>
''' Una richiesta MisterDoc per la visura di un'unità immobiliare.
''' </summary>
Public Class CMisterDoc_RichiestaSuSito_VisuraUI
    Inherits CMisterDoc_RichiestaSuSito

End Class
