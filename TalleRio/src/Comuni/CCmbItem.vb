''' <summary>
''' An item of a combo box or of frmChiediConCombo: the text shown, a key, the object it stands
''' for and whether it is the one proposed by default.
''' </summary>
Public Class CCmbItem

    Public Property Testo As String = ""
    Public Property Chiave As Object
    Public Property Oggetto As Object
    Public Property Predefinito As Boolean
    ''' <summary>Free value of the caller.</summary>
    Public Property Tag As Object

    Public Sub New()
    End Sub

    Public Sub New(ByVal pTesto As String, Optional ByVal pChiave As Object = Nothing, Optional ByVal pOggetto As Object = Nothing,
                   Optional ByVal pPredefinito As Boolean = False, Optional ByVal pTag As Object = Nothing)
        Testo = If(pTesto, "")
        Chiave = pChiave
        Oggetto = pOggetto
        Predefinito = pPredefinito
        Tag = pTag
    End Sub

    Public Overrides Function ToString() As String
        Return Testo
    End Function

End Class
