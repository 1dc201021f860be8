''' <summary>
''' Dettaglio di secondo livello, appeso a un altro dettaglio (vParentDetails): si carica con i
''' suoi legami e filtri come un dettaglio qualunque.
''' </summary>
Public Class CPerSubDetails
    Inherits CPerDetails

    Public Property ParentDetails As CPerDetails

    Public Sub New(vOwnsObjects As Boolean, vParentDetails As Object, vGestore As CGestoreDB)
        MyBase.New(vOwnsObjects, vParentDetails, vGestore)
        ParentDetails = TryCast(vParentDetails, CPerDetails)
    End Sub

End Class
