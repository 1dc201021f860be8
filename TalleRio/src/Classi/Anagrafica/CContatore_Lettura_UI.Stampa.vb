' Stampa dei consumi per fasce di una unità immobiliare (le altre parti di CContatore_Lettura_UI
' sono in CContatore_Lettura_UI.vb).
Partial Public Class CContatore_Lettura_UI

    ''' <summary>
    ''' Le righe di stampa della lettura di questa unità: consumo totale e, per ogni fascia con
    ''' prezzo, consumo (pIncludiConsumoFasce), coefficiente (pIncludiCoefficiente) e totale.
    ''' Le righe sono quelle che ImportoDaFasce produce ricalcolando l'importo.
    ''' </summary>
    Public Function CreaListaStampaConsumoPerFasce(Optional ByVal pIncludiConsumoFasce As Boolean = True,
                                                   Optional ByVal pIncludiCoefficiente As Boolean = True) As List(Of CStampaCampoIncrociato)
        Dim vLista As New List(Of CStampaCampoIncrociato)
        Dim vImporto As Decimal = ImportoDaFasce(vLista, pIncludiConsumoFasce, pIncludiCoefficiente)
        Return vLista
    End Function

End Class
