''' <summary>
''' Le fatture Italia Power importate da file (FileDaImportare).
''' </summary>
Public Class CFattureTelematiche_ItaliaPower
    Inherits CGestoreFattureTelematiche

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Italia_Power
    End Sub

End Class
