Imports Ionic.Zip

''' <summary>
''' Comprime e decomprime archivi ZIP (DotNetZip).
''' </summary>
Public Class CGestoreZIP

    ''' <summary>
    ''' Estrae tutti i file di pFileZip nella cartella pCartella (sovrascrivendo). Gli errori vanno in pLog; False
    ''' se l'archivio non si apre o un file non si estrae.
    ''' </summary>
    Public Function Decomprimi(pFileZip As String, pCartella As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
        Try
            If Not IO.Directory.Exists(pCartella) Then IO.Directory.CreateDirectory(pCartella)
            Using vZip As ZipFile = ZipFile.Read(pFileZip)
                For Each vVoce As ZipEntry In vZip
                    vVoce.Extract(pCartella, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
            Return True
        Catch ex As Exception
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile decomprimere " & IO.Path.GetFileName(pFileZip) & ": " & ex.Message, pGruppoLog))
            Return False
        End Try
    End Function

    ''' <summary>Comprime i file in pFileZip (sostituito se esiste); False in caso di errore.</summary>
    Public Function Comprimi(pFile As IEnumerable(Of String), pFileZip As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
        Try
            If IO.File.Exists(pFileZip) Then IO.File.Delete(pFileZip)
            Using vZip As New ZipFile
                For Each vFile As String In pFile
                    vZip.AddFile(vFile, "")
                Next
                vZip.Save(pFileZip)
            End Using
            Return True
        Catch ex As Exception
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile comprimere " & IO.Path.GetFileName(pFileZip) & ": " & ex.Message, pGruppoLog))
            Return False
        End Try
    End Function

End Class
