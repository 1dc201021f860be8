''' <summary>
''' Elemento senza tabella (VirtualDB = True): modello di una maschera, di una riga di query
''' (caricato con CPerCollection.CaricaDaQuery) o di una procedura guidata.
''' </summary>
Public Class CVirtualElement
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        VirtualDB = True
    End Sub

End Class
