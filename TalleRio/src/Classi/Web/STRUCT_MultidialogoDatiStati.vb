''' <summary>
''' Uno stato estero del file dei codici stati: sigla (codice AdE, minuscolo), nome e codice 770.
''' </summary>
Public Structure STRUCT_MultidialogoDatiStati
    Public Sigla As String
    Public Nome As String
    Public Codice770 As String
End Structure
