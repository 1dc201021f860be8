''' <summary>
''' The documents produced by a CPdfService split, in the order their recipients first appear in the file.
''' </summary>
Public Class CPdfServiceDocumentList
    Inherits List(Of CPdfServiceDocument)
End Class
