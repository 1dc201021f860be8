''' <summary>
''' Le fatture elettroniche arrivate dal servizio Documenti Postali (file XML scelto o scaricato).
''' </summary>
Public Class CFattureTelematiche_DocumentiPostali
    Inherits CFattureTelematiche_FatturazioneElettronica

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Documenti_Postali
    End Sub

End Class
