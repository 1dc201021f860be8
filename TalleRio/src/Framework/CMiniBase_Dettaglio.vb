''' <summary>Riga di una query di appoggio (senza tabella), usata come dettaglio di una CMiniBase_Scelta.</summary>
Public Class CMiniBase_Dettaglio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
    End Sub

End Class
