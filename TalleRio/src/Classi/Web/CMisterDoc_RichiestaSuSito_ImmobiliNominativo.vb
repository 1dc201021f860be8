''' <summary>
''' Una richiesta MisterDoc per la visura catastale nazionale degli immobili di un nominativo.
''' </summary>
Public Class CMisterDoc_RichiestaSuSito_ImmobiliNominativo
    Inherits CMisterDoc_RichiestaSuSito

End Class
