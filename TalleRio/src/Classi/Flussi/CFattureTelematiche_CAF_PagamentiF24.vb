''' <summary>
''' I versamenti F24 delle ritenute fatti dal CAF, importati da file (FileDaImportare): diventano pagamenti delle ritenute.
''' </summary>
Public Class CFattureTelematiche_CAF_PagamentiF24
    Inherits CGestoreFattureTelematiche

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24
    End Sub

End Class
