''' <summary>
''' Le fatture Gorla Energia importate da file (FileDaImportare).
''' </summary>
Public Class CFattureTelematiche_GorlaEnergia
    Inherits CGestoreFattureTelematiche

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Gorla_Energia
    End Sub

End Class
