''' <summary>
''' What an imported expense came from (the source row, the invoice number and date, the supplier), kept
''' in the expense's TagVirtuale so that a later error can name the document.
''' </summary>
Public Class CGestoreImportaDati_InfoDatoImportato

    Public Property TestoRiga As String = ""
    Public Property NumeroFattura As String = ""
    Public Property DataFattura As Date
    Public Property Fornitore As String = ""

End Class
