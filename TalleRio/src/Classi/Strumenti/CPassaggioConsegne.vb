Imports System.IO

''' <summary>
''' The container of an administrator handover (MainDB.PassaggioConsegne while one is in progress): the
''' selected condominiums, the export or the import, and the layout of the files. The data file (extension
''' GetEstensioneFileSQL) holds one "Insert Into" a row, with negative ids; the info file beside it
''' (GetNomeFileInfo) holds the sections of the licence of origin, the condominiums, the services and the
''' modified fields, each between its start and end tag.
''' </summary>
Public Class CPassaggioConsegne

    Public Const ESTENSIONE_FILE_SQL As String = "gcpc"
    Public Const ESTENSIONE_FILE_INFO As String = "gcpi"

    Public Property Esporta As CPassaggioConsegne_Esporta
    Public Property Importa As CPassaggioConsegne_Importa
    Public Property Condomini As New CPerCollection(GetType(CCondominio))

    Public Function GetEncoding() As System.Text.Encoding
        Return New System.Text.UTF8Encoding(False)
    End Function

    Public Function GetEstensioneFileSQL(pConPunto As Boolean) As String
        Return If(pConPunto, ".", "") & ESTENSIONE_FILE_SQL
    End Function

    Public Function GetEstensioneFileInfo(pConPunto As Boolean) As String
        Return If(pConPunto, ".", "") & ESTENSIONE_FILE_INFO
    End Function

    ''' <summary>Prefix of master_guid of the rows being imported, removed once the import ends.</summary>
    Public Function GetPrefissoMastegGuid_Temp() As String
        Return "PCTMP"
    End Function

    ''' <summary>
    ''' The info file of the data file pFileSQL (same name, info extension). With pEliminaSeEsistente an existing
    ''' one is deleted (export); else it must exist (import). False, with a message in pLog, otherwise.
    ''' </summary>
    Public Function GetNomeFileInfo(pFileSQL As String, ByRef pFileInfo As String, pEliminaSeEsistente As Boolean, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
        Dim lFile As String = Path.ChangeExtension(pFileSQL, GetEstensioneFileInfo(True))
        If pEliminaSeEsistente Then
            If Not FILE_Delete(lFile, "", pLog, pGruppoLog, True) Then Return False
        ElseIf Not File.Exists(lFile) Then
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "File informazioni non trovato: " & lFile, pGruppoLog))
            Return False
        End If
        pFileInfo = lFile
        Return True
    End Function

    Public Function GetTagInizioDatiLicenza() As String
        Return "[INIZIO DATI LICENZA]"
    End Function
    Public Function GetTagFineDatiLicenza() As String
        Return "[FINE DATI LICENZA]"
    End Function
    Public Function GetTagInizioDatiCondomini() As String
        Return "[INIZIO DATI CONDOMINI]"
    End Function
    Public Function GetTagFineDatiCondomini() As String
        Return "[FINE DATI CONDOMINI]"
    End Function
    Public Function GetTagInizioDatiServizi() As String
        Return "[INIZIO DATI SERVIZI]"
    End Function
    Public Function GetTagFineDatiServizi() As String
        Return "[FINE DATI SERVIZI]"
    End Function
    Public Function GetTagInizioCampiModificati() As String
        Return "[INIZIO CAMPI MODIFICATI]"
    End Function
    Public Function GetTagFineCampiModificati() As String
        Return "[FINE CAMPI MODIFICATI]"
    End Function

End Class
