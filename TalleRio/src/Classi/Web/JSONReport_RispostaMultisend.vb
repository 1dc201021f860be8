''' <summary>
''' Risposta "report" per un multinvio (multisendcode).
''' </summary>
Public Class JSONReport_RispostaMultisend
    Inherits JSONReport_RispostaBase

    Public report As JSONReportMultisend
End Class
