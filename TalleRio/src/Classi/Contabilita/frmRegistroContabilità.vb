''' <summary>
''' The accounting journal (CRegistroContabilità): the year's entries in order of date.
''' It is the framework's generic editor (frmEditorGenerico) under this name, so that CreaForm
''' opens it for the class and frmSceltaAnagrafica recognises it as its caller.
''' </summary>
Public Class frmRegistroContabilità
    Inherits frmEditorGenerico

    Public Sub New()
        MyBase.New()
        Me.Name = "frmRegistroContabilità"
        Me.Text = "Registro di contabilità"
    End Sub
End Class
