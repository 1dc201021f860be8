''' <summary>
''' One M record of an F24 telematic file: the taxpayer (condominium), the account it pays from,
''' the payment date and the forms (records 10) paid, which become its V records.
''' </summary>
Public Class CFileF24Entratel_M
    Public Property FileEntratel As CFileF24Entratel
    Public Property Identificativo As String = ""
    Public Property DataVersamento As Date
    Public Property Condominio As CCondominio
    Public Property ContoCorrente As CContoCorrente
    Public ReadOnly Property Disposizioni10 As New List(Of CDisposizione10_F24)
End Class
