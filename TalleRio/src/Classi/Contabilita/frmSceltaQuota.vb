''' <summary>
''' The choice of a person's quota (CQuotaPersona rows) of a year.
''' It is the framework's generic list (frmElencoGenerico) under this name: CreaForm fills it
''' with Inizializza, and frmSceltaAnagrafica recognises it as its caller.
''' </summary>
Public Class frmSceltaQuota
    Inherits frmElencoGenerico

    Public Sub New()
        MyBase.New()
        Me.Name = "frmSceltaQuota"
        Me.Text = "Scelta nominativo"
    End Sub
End Class
