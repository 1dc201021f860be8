''' <summary>
''' Una richiesta MisterDoc per la visura camerale semplice di un'azienda.
''' </summary>
Public Class CMisterDoc_RichiestaSuSito_VisuraAzienda
    Inherits CMisterDoc_RichiestaSuSito

End Class
