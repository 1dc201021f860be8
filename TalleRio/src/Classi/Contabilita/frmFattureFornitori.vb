''' <summary>
''' The list of the suppliers' invoices (CFattura rows).
''' It is the framework's generic editor (frmEditorGenerico) under this name: CreaForm opens it for the class
''' (Inizializza), and frmSceltaAnagrafica recognises it as its caller.
''' </summary>
Public Class frmFattureFornitori
    Inherits frmEditorGenerico

    Public Sub New()
        MyBase.New()
        Me.Name = "frmFattureFornitori"
        Me.Text = "Fatture fornitori"
    End Sub
End Class
