''' <summary>
''' Un'autorizzazione alla stampa in proprio dei bollettini postali: uuid e attributes
''' (statusCode "approved" se approvata, conto postale e intestatario).
''' </summary>
Public Class MD_AutorizzazioneBollettino
    Public uuid As String
    Public attributes As MD_AutorizzazioneBollettinoAttributes

    Public Class MD_AutorizzazioneBollettinoAttributes
        Public statusCode As String
        Public postalAccount As String
        Public postalAccountHolder As String
    End Class
End Class
