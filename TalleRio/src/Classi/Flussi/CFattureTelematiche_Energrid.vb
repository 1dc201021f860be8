''' <summary>
''' Le fatture Energrid importate da file (FileDaImportare).
''' </summary>
Public Class CFattureTelematiche_Energrid
    Inherits CGestoreFattureTelematiche

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Vari
    End Sub

End Class
