''' <summary>
''' The statement of accounts of a year (CRendiconto): expenses by chapter and sub-account.
''' It is the framework's generic editor (frmEditorGenerico) under this name, so that CreaForm
''' opens it for the class and frmSceltaAnagrafica recognises it as its caller.
''' </summary>
Public Class frmRendiconto
    Inherits frmEditorGenerico

    Public Sub New()
        MyBase.New()
        Me.Name = "frmRendiconto"
        Me.Text = "Rendiconto"
    End Sub
End Class
