''' <summary>Helpers of the imports from other programs' files.</summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>True when a cell of pRiga is the heading pIntestazione (spaces and case ignored).</summary>
    Public Function IsRigaIntestazioni(pRiga() As String, pIntestazione As String) As Boolean
        If pRiga Is Nothing Then Return False
        For Each lCella As String In pRiga
            If String.Equals(If(lCella, "").Trim, pIntestazione.Trim, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reads a CSV file whose separator is that of its first row (";", tab, "|" or ",", the most frequent).
    ''' </summary>
    Public Function LeggiFileCSV(pFile As String) As List(Of String())
        Dim lSeparatore As String = ";"
        Try
            Dim lPrimaRiga As String = ""
            Using lLettore As New System.IO.StreamReader(pFile, System.Text.Encoding.UTF8, True)
                lPrimaRiga = If(lLettore.ReadLine(), "")
            End Using
            Dim lMassimo As Integer = 0
            For Each lCandidato As String In {";", vbTab, "|", ","}
                Dim lConteggio As Integer = lPrimaRiga.Split(lCandidato(0)).Length - 1
                If lConteggio > lMassimo Then
                    lMassimo = lConteggio
                    lSeparatore = lCandidato
                End If
            Next
        Catch
        End Try
        Return LeggiFileCSV(pFile, lSeparatore, System.Text.Encoding.UTF8)
    End Function

    ''' <summary>
    ''' Splits the name of every person of the archive whose tax code matches it (surname and name from the company
    ''' name, ScorporaRagioneSocialeConVerificaCF) and saves those changed; pLog gets one line each.
    ''' </summary>
    Public Function ScorporaCodiceFiscaleAnagrafiche(ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
        Dim lAnagrafiche As New CPerCollection(True, Nothing, MainDB)
        lAnagrafiche.CaricaElementi(GetType(CAnagrafica), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        Return ScorporaCodiceFiscaleAnagrafiche(lAnagrafiche, pLog, pGruppoLog)
    End Function

    Public Function ScorporaCodiceFiscaleAnagrafiche(pAnagrafiche As CPerCollection, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
        Dim lOk As Boolean = True
        If pAnagrafiche Is Nothing Then Return True
        For Each lAnagrafica As CAnagrafica In pAnagrafiche
            If lAnagrafica.CodiceFiscale = "" Then Continue For
            If Not lAnagrafica.ScorporaRagioneSocialeConVerificaCF() Then Continue For
            If lAnagrafica.Persisti(True, False) = SqlRisultato.srOk Then
                If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, lAnagrafica.RagioneSociale & ": " & lAnagrafica.Cognome & " / " & lAnagrafica.Nome, pGruppoLog))
            Else
                lOk = False
                If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, lAnagrafica.RagioneSociale & ": salvataggio non riuscito", pGruppoLog))
            End If
        Next
        Return lOk
    End Function

    ''' <summary>
    ''' Fills a DataSet from the OLE DB command pComando (or the query pSql) on pConnessione. OLE DB exists only on
    ''' Windows: elsewhere the provider's exception reaches the caller.
    ''' </summary>
    Public Function RiempiOleDBDataSet(pConnessione As System.Data.OleDb.OleDbConnection, pSql As String, Optional pComando As System.Data.OleDb.OleDbCommand = Nothing) As DataSet
        If pComando Is Nothing Then pComando = New System.Data.OleDb.OleDbCommand(pSql, pConnessione)
        If pComando.Connection Is Nothing Then pComando.Connection = pConnessione
        Dim lDati As New DataSet
        Using lAdapter As New System.Data.OleDb.OleDbDataAdapter(pComando)
            lAdapter.Fill(lDati)
        End Using
        Return lDati
    End Function

End Module
