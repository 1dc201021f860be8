''' <summary>
''' Processing entry with no members beyond the base, only a distinct type.
''' </summary>
Public Class CFlussoTelematico_Disposizione_DaElaborare_MovimentoGenerico
    Inherits CFlussoTelematico_Disposizione_DaElaborare
End Class
