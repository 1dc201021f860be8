''' <summary>
''' Una fattura elettronica arrivata dal servizio DocumentiPostali: si legge come ogni fattura elettronica, con il suo partner.
''' </summary>
Public Class CFattureTelematiche_DocumentiPostali_Fattura
    Inherits CFattureTelematiche_FatturazioneElettronica_Fattura

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Documenti_Postali
    End Sub

End Class
