''' <summary>
''' Flusso di bollettini postali premarcati emessi per le rate (codici a 16 cifre).
''' </summary>
Public Class CFlussoTelematicoBPPremarcato
    Inherits CFlussoTelematico_Rate

    Public Sub New()
        MyBase.New()
        If Not MainInstaller().InizializzazioneModelliClassiInCorso Then
            LinkOrigine = MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.BollettinoPostalePremarcato)
        End If
    End Sub

End Class
