''' <summary>
''' Le due righe del mittente stampate sulla busta.
''' </summary>
Public Structure Struct_MDStringaMittente
    Public Riga1 As String
    Public Riga2 As String
End Structure
