''' <summary>
''' The editor of an exception (CEccezione), opened by CreaForm: the generic editor built from
''' the exception's fields. frmSceltaAnagrafica recognizes it as the caller of its choice.
''' </summary>
Public Class frmEccezione
    Inherits frmEditorGenerico

End Class
