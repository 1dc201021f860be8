''' <summary>
''' Incasso variant with no members of its own, only a distinct type.
''' </summary>
Public Class CFlussoTelematico_Disposizione_DaElaborare_Incasso_PagoPA
    Inherits CFlussoTelematico_Disposizione_DaElaborare_Incasso
End Class
