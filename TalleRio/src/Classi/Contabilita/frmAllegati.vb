''' <summary>
''' The attachments of a record (CAllegati).
''' It is the framework's generic editor (frmEditorGenerico) under this name, so that CreaForm
''' opens it for the class and frmSceltaAnagrafica recognises it as its caller.
''' </summary>
Public Class frmAllegati
    Inherits frmEditorGenerico

    Public Sub New()
        MyBase.New()
        Me.Name = "frmAllegati"
        Me.Text = "Allegati"
    End Sub
End Class
