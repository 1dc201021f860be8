''' <summary>
''' Risposta "report" per un singolo invio (sendcode).
''' </summary>
Public Class JSONReport_Risposta
    Inherits JSONReport_RispostaBase

    Public report As JSONReport_Common
End Class
