''' <summary>
''' I PDF delle fatture UNOGAS indicati nel flusso: vanno trovati nella cartella del file importato (il portale del
''' fornitore non è raggiungibile dal programma). Ogni PDF mancante va nel LOG.
''' </summary>
Public Class CFattureTelematiche_Unogas

    Private mLOG As New List(Of CMessaggio)

    Public ReadOnly Property LOG As List(Of CMessaggio)
        Get
            Return mLOG
        End Get
    End Property

    ''' <summary>Verifica che i PDF pFile siano nella cartella pCartella; True se ci sono tutti.</summary>
    Public Function ScaricaPDF(pCartella As String, pFile As List(Of String)) As Boolean
        Dim vOk As Boolean = True
        For Each vNome As String In pFile
            If Not IO.File.Exists(IO.Path.Combine(pCartella, vNome)) Then
                vOk = False
                mLOG.Add(New CMessaggio(My.Resources.Lvw_Warning16, "PDF della fattura non trovato: " & vNome, "Allegati UNOGAS"))
            End If
        Next
        Return vOk
    End Function

End Class
