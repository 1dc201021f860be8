''' <summary>
''' Una fattura elettronica arrivata dal servizio Multidialogo: si legge come ogni fattura elettronica, con il suo partner.
''' </summary>
Public Class CFattureTelematiche_Multidialogo_Fattura
    Inherits CFattureTelematiche_FatturazioneElettronica_Fattura

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Multifatture_By_Multidialogo
    End Sub

End Class
