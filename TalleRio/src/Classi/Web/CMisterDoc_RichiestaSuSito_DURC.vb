''' <summary>
''' Una richiesta MisterDoc per il DURC di un fornitore.
''' </summary>
Public Class CMisterDoc_RichiestaSuSito_DURC
    Inherits CMisterDoc_RichiestaSuSito

End Class
