''' <summary>
''' One fiscal code of the list of the codes changed for homonymy (omocodia), as loaded from the
''' program's file or the custom file; MessaggioErrore holds why a search failed.
''' </summary>
Public Class CFiscali_CFOmocode
    Public Property CodiceFiscaleCorretto As String = ""
    Public Property Personalizzato As Boolean = False
    Public Property MessaggioErrore As String = ""

    Public Function GetRiferimento() As String
        Return "C.F. " & CodiceFiscaleCorretto
    End Function

    Public Overrides Function ToString() As String
        Return GetRiferimento()
    End Function
End Class
