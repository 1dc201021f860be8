''' <summary>
''' The suppliers' invoices of the AC section of the tax return (CFattura rows).
''' It is the framework's generic editor (frmEditorGenerico) under this name: CreaForm opens it for the class
''' (Inizializza), and frmSceltaAnagrafica recognises it as its caller.
''' </summary>
Public Class frmFattureAC
    Inherits frmEditorGenerico

    Public Sub New()
        MyBase.New()
        Me.Name = "frmFattureAC"
        Me.Text = "Fatture quadro AC"
    End Sub
End Class
