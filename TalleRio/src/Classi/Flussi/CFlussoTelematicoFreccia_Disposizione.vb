''' <summary>
''' Un bollettino Freccia di un gruppo: i dati vengono dal bollettino (barcode) collegato.
''' </summary>
Public Class CFlussoTelematicoFreccia_Disposizione
    Inherits CFlussoTelematico_Disposizione

    Public Sub New()
        MyBase.New()
        Me.ElencoCampi.getCampo("Id_Gruppo").ClasseElemento = GetType(CFlussoTelematicoFreccia_Gruppo)
    End Sub

    Public Overrides Function GetTipoCausale() As eTipoCausaleDisposizione
        Return eTipoCausaleDisposizione.Invio
    End Function

    Public Overrides Function GetIBAN() As String
        If AssignedAndSet(LinkBarcode) AndAlso AssignedAndSet(LinkBarcode.LinkContoCorrente) Then Return LinkBarcode.LinkContoCorrente.GetIBANPulito
        Return MyBase.GetIBAN()
    End Function

End Class
