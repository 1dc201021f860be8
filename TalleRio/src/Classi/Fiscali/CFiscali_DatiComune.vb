''' <summary>
''' One comune of the list of comuni (code of the land register, name, province), as loaded from
''' the program's file or the custom file; MessaggioErrore holds why a search failed.
''' </summary>
Public Class CFiscali_DatiComune
    Public Property CodiceCatastale As String = ""
    Public Property Nome As String = ""
    Public Property Provincia As String = ""
    Public Property Attivo As Boolean = True
    Public Property Personalizzato As Boolean = False
    Public Property MessaggioErrore As String = ""

    ''' <summary>"Name (PR) - cod. X000", for messages.</summary>
    Public Function GetRiferimento() As String
        Dim lRit As String = Nome
        If Provincia <> "" Then lRit &= " (" & Provincia & ")"
        If CodiceCatastale <> "" Then lRit = Txt_ConcatenaStringa(lRit, "cod. " & CodiceCatastale, " - ")
        Return lRit
    End Function

    Public Overrides Function ToString() As String
        Return GetRiferimento()
    End Function
End Class
