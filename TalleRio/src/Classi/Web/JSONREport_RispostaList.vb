''' <summary>
''' Risposta "report_list": l'elenco degli invii del periodo.
''' </summary>
Public Class JSONREport_RispostaList
    Inherits JSONReport_RispostaBase

    Public report As JSONReport_Common()
End Class
