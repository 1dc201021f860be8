''' <summary>
''' The choice of the statement to print (CSceltaRendiconto): condominium, years and options.
''' It is the framework's generic editor (frmEditorGenerico) under this name, so that CreaForm
''' opens it for the class and frmSceltaAnagrafica recognises it as its caller.
''' </summary>
Public Class frmSceltaRendiconto
    Inherits frmEditorGenerico

    Public Sub New()
        MyBase.New()
        Me.Name = "frmSceltaRendiconto"
        Me.Text = "Scelta rendiconto"
    End Sub
End Class
