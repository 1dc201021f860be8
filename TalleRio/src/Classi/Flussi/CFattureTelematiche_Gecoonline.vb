''' <summary>
''' Le fatture elettroniche caricate sul sito del condominio.
''' </summary>
Public Class CFattureTelematiche_Gecoonline
    Inherits CFattureTelematiche_FatturazioneElettronica

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Gecoonline
    End Sub

End Class
