''' <summary>
''' One F24 telematic file (Entratel format) being built from an F24 flow: the supplier of the
''' file (intermediary or taxpayer), its M records (one per taxpayer, account and date) and the
''' text written.
''' </summary>
Public Class CFileF24Entratel
    Public Property Identificativo As String = ""
    Public Property Riferimento As String = ""
    Public Property Fornitore As CAnagrafica
    Public Property Testo As String = ""
    Public ReadOnly Property ListaRecordM As New List(Of CFileF24Entratel_M)
End Class
