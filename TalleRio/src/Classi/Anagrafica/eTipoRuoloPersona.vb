''' <summary>
''' Valori del catalogo "TipiRuoli" (Dominio Ruoli): il Valore è testuale ("PR", "NP", ...), per questo
''' sono costanti e non un Enum.
''' </summary>
Public NotInheritable Class eTipoRuoloPersona
    Public Const eTRP_Proprietaria As String = "PR"
    Public Const eTRP_NudaProprietà As String = "NP"

    Private Sub New()
    End Sub
End Class
