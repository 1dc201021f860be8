''' <summary>
''' The choice of supplier payments (CRegistrazioneContabile_Pagamento rows).
''' It is the framework's generic list (frmElencoGenerico) under this name: CreaForm fills it
''' with Inizializza, and frmSceltaAnagrafica recognises it as its caller.
''' </summary>
Public Class frmSceltaPagamenti
    Inherits frmElencoGenerico

    Public Sub New()
        MyBase.New()
        Me.Name = "frmSceltaPagamenti"
        Me.Text = "Scelta pagamenti"
    End Sub
End Class
