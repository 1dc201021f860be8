''' <summary>
''' Una richiesta MisterDoc per il controllo della residenza di una persona.
''' </summary>
Public Class CMisterDoc_RichiestaSuSito_ControlloResidenza
    Inherits CMisterDoc_RichiestaSuSito

End Class
