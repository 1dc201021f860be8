''' <summary>
''' An item of the main window's toolbar. frmMain imports it; no member of its own is used.
''' </summary>
Public Class CVoceToolbar
    Inherits ToolStripButton
End Class
