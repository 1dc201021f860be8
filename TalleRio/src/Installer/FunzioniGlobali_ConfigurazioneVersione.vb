Imports Newtonsoft.Json

''' <summary>
''' The edition's configuration (brand, names, URL_* of the servers, launcher name...), read at start-up by frmMain_Load
''' from the JSON file FILECONFIGURAZIONE_GetPercorso into gConfigurazioneVersione.File (the variable is declared in
''' Comuni/FunzioniGlobali.vb; CBaseInstaller creates its object).
''' </summary>
Partial Public Module FunzioniGlobali

    Public Const FILECONFIGURAZIONE_NOME As String = "configurazione.json"

    ''' <summary>Full path of the JSON configuration file: configurazione.json in the edition's folder.</summary>
    Public Function FILECONFIGURAZIONE_GetPercorso() As String
        Return System.IO.Path.Combine(MainInstaller.Applicazione_GetPath_Versione, FILECONFIGURAZIONE_NOME)
    End Function

    ''' <summary>Writes gConfigurazioneVersione.File back to the JSON configuration file. Returns False on error.</summary>
    Public Function FILECONFIGURAZIONE_Salva() As Boolean
        Try
            Dim lTesto As String = JsonConvert.SerializeObject(gConfigurazioneVersione.File, Formatting.Indented)
            System.IO.File.WriteAllText(FILECONFIGURAZIONE_GetPercorso, lTesto, New System.Text.UTF8Encoding(False))
            Return True
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "FILECONFIGURAZIONE_Salva", ex.Message, ex.StackTrace, ex)
            Return False
        End Try
    End Function

End Module
