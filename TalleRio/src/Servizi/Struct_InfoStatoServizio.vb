''' <summary>State of a service with the text and icon that show it.</summary>
Public Structure Struct_InfoStatoServizio
    Public Stato As eGestoreServizi_StatoServizio
    Public Descrizione As String
    Public Icona As Image
End Structure
