''' <summary>
''' L'editor di CModelloAvviso_Attività: quello generico costruito dalla dichiarazione dell'elemento (CreaForm lo
''' sceglie per nome); ha un tipo proprio perché la scelta dei nominativi (frmSceltaAnagrafica)
''' riconosce da quale maschera è chiamata.
''' </summary>
Public Class frmModelloAvviso_Attività
    Inherits frmEditorGenerico

    Public Sub New()
        MyBase.New()
    End Sub
End Class
