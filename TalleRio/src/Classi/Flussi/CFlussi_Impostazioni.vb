''' <summary>
''' Base delle impostazioni dei flussi e delle fatture telematiche: un insieme di parametri (tabella parametri)
''' letto alla creazione, fuori dalla preparazione dei modelli delle classi.
''' </summary>
Public Class CFlussi_Impostazioni
    Inherits CSetDiParametri

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>Legge i valori salvati; da chiamare alla fine del costruttore della classe concreta.</summary>
    Protected Sub CaricaImpostazioni()
        If MainInstaller().InizializzazioneModelliClassiInCorso Then Exit Sub
        Try
            Carica(TipoCaricamentoFigli.Delegato)
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, NomeSingolo, "Impostazioni non lette", ex.Message, ex)
        End Try
    End Sub

End Class
