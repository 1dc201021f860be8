''' <summary>
''' A row of an MSListView that stands for an object of the program: the object is kept in
''' Tag, where the controller finds it again (MainController.TrovaCaller).
''' </summary>
Public Class MsListViewItem
    Inherits ListViewItem

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal pTesto As String)
        MyBase.New(pTesto)
    End Sub

End Class
