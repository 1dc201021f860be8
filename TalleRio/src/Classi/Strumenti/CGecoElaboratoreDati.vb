Imports System.IO

''' <summary>
''' The logical transfer of data between archives through XML: CreaXML_PerTrasferimentoLogicoDati writes the rows
''' of the chosen classes' tables (all of them by default) with their schema; ImportaSingoloFileXml adds the rows
''' of such a file that the archive lacks (a row already present, by master_guid and/or Id as the check asks, is
''' left as it is) and moves the id sequences past the imported ids.
''' </summary>
Public Class CGecoElaboratoreDati

    ''' <summary>
    ''' The DataSet name, and so the root element of every XML file the export writes.
    ''' </summary>
    Public Const NOME_DATASET As String = "TrasferimentoDati"

    ''' <summary>
    ''' Holds the outcome or error of the last export or import; an export started with the dialog
    ''' shows it to the user.
    ''' </summary>
    Public Property UltimoMessaggio As String = ""
    ''' <summary>
    ''' RigheImportate and RigheGiaPresenti are reset at the start of each import and summed over
    ''' all its tables.
    ''' </summary>
    Public Property RigheImportate As Integer
    Public Property RigheGiaPresenti As Integer

    ''' <summary>
    ''' Writes the XML of the tables of pClassi (Nothing: every class with a table). With pChiediFile the user picks
    ''' the file, else pFile is used. True when written.
    ''' </summary>
    Public Function CreaXML_PerTrasferimentoLogicoDati(pClassi As IEnumerable(Of Type), pChiediFile As Boolean, Optional pFile As String = "") As Boolean
        If pChiediFile Then
            Using lDialogo As New SaveFileDialog
                lDialogo.Filter = "File XML (*.xml)|*.xml"
                lDialogo.DefaultExt = "xml"
                lDialogo.FileName = "Trasferimento_" & MainDB.DBName & "_" & Now.ToString("yyyyMMdd_HHmm") & ".xml"
                lDialogo.InitialDirectory = GetCartellaMyDocument()
                If lDialogo.ShowDialog() <> DialogResult.OK Then Return False
                pFile = lDialogo.FileName
            End Using
        End If
        ' Reached when pChiediFile is False and no file was passed.
        If pFile = "" Then Return False

        Dim lTabelle As New List(Of String)
        For Each lPrototipo As CPerElement In MainDB.ListaPrototipi
            ' Prototypes with no real table behind them (VirtualDB or no table name) are skipped.
            If lPrototipo.VirtualDB OrElse lPrototipo.NomeTabella = "" Then Continue For
            If pClassi IsNot Nothing AndAlso Not pClassi.Contains(lPrototipo.GetType) Then Continue For
            ' Several classes may share one table; the table is exported once, compared without
            ' regard to case.
            If lTabelle.Contains(lPrototipo.NomeTabella, StringComparer.OrdinalIgnoreCase) Then Continue For
            If MainDB.EsisteTabella(lPrototipo.NomeTabella) Then lTabelle.Add(lPrototipo.NomeTabella)
        Next

        Dim lAttesa As New frmAttesa
        lAttesa.Mostra("Esportazione dei dati in XML...", "")
        Try
            Using lDati As New DataSet(NOME_DATASET)
                For Each lTabella As String In lTabelle
                    ' Rows are read ordered by Id; a Nothing result skips the table.
                    Dim lRighe As DataTable = MainDB.CaricaTabella("select * from " & lTabella & " order by Id")
                    If lRighe Is Nothing Then Continue For
                    ' The DataTable takes the real table name because that name becomes the XML
                    ' element that the import matches against the archive.
                    lRighe.TableName = lTabella
                    lDati.Tables.Add(lRighe)
                Next
                ' WriteSchema stores the column types in the file, so ReadSchema on import
                ' rebuilds them instead of reading every value as text.
                lDati.WriteXml(pFile, XmlWriteMode.WriteSchema)
            End Using
            ' The count is of the tables chosen, including any whose load returned Nothing.
            UltimoMessaggio = "Esportate " & lTabelle.Count & " tabelle in " & pFile
            Return True
        Catch ex As Exception
            UltimoMessaggio = ex.Message
            MainController.ScriviLog(TipoLog.Errore, "Esportazione XML non riuscita", ex.Message, "", ex)
            Return False
        Finally
            ' Runs on success and on failure; only an export started with the dialog shows the
            ' outcome.
            lAttesa.Close()
            If pChiediFile Then MSMsgBox(UltimoMessaggio, Nothing, MsgBoxStyle.Information, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Imports pFile (asked for when empty): the rows missing from the archive are inserted. pTabella, when given,
    ''' limits the import to that table. False when the file can't be read or a row can't be written.
    ''' </summary>
    Public Function ImportaSingoloFileXml(pFile As String, pControlloCloni As TipoControlloCloni, pTabella As String) As Boolean
        If pFile = "" Then
            Using lDialogo As New OpenFileDialog
                lDialogo.Filter = "File XML (*.xml)|*.xml"
                If lDialogo.ShowDialog() <> DialogResult.OK Then Return False
                pFile = lDialogo.FileName
            End Using
        End If
        ' Reset before the file check, so a missing file leaves both counters at zero.
        RigheImportate = 0
        RigheGiaPresenti = 0
        If Not File.Exists(pFile) Then
            UltimoMessaggio = "File non trovato: " & pFile
            MainController.ScriviLog(TipoLog.Errore, "Importazione XML", UltimoMessaggio)
            Return False
        End If

        Dim lOk As Boolean = True
        Try
            Using lDati As New DataSet
                lDati.ReadXml(pFile, XmlReadMode.ReadSchema)
                For Each lTabella As DataTable In lDati.Tables
                    ' With pTabella set, every other table in the file is ignored; a table the
                    ' archive lacks is skipped without error.
                    If pTabella <> "" AndAlso Not String.Equals(lTabella.TableName, pTabella, StringComparison.OrdinalIgnoreCase) Then Continue For
                    If Not MainDB.EsisteTabella(lTabella.TableName) Then Continue For
                    ' A failing table makes the result False, but the remaining tables are still
                    ' imported.
                    If Not ImportaTabella(lTabella, pControlloCloni) Then lOk = False
                Next
            End Using
        Catch ex As Exception
            ' An unreadable file or any exception ends the whole import; rows already inserted
            ' stay, and UltimoMessaggio holds the error instead of the counts.
            UltimoMessaggio = ex.Message
            MainController.ScriviLog(TipoLog.Errore, "Importazione XML non riuscita: " & pFile, ex.Message, "", ex)
            Return False
        End Try
        UltimoMessaggio = "Importate " & RigheImportate & " righe, " & RigheGiaPresenti & " già presenti"
        Return lOk
    End Function

    ''' <summary>
    ''' Inserts the rows of one file table that the archive lacks, using only the columns both sides
    ''' share; returns False if any insert failed.
    ''' </summary>
    Private Function ImportaTabella(pTabella As DataTable, pControlloCloni As TipoControlloCloni) As Boolean
        Dim lColonneArchivio As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The table's columns in the archive's current schema; table and column names are matched
        ' without regard to case.
        Dim lColonne As DataTable = MainDB.CaricaTabella("select column_name from information_schema.columns where table_schema = current_schema() and lower(table_name) = lower(@p0)", pTabella.TableName)
        For Each lRiga As DataRow In lColonne.Rows
            lColonneArchivio.Add(CStr(lRiga(0)))
        Next
        Dim lUsate As New List(Of DataColumn)
        For Each lColonna As DataColumn In pTabella.Columns
            If lColonneArchivio.Contains(lColonna.ColumnName) Then lUsate.Add(lColonna)
        Next
        ' With no shared column there is nothing to insert, and this counts as success.
        If lUsate.Count = 0 Then Return True
        ' The guid check needs master_guid in both the file and the archive.
        Dim lHaGuid As Boolean = lColonneArchivio.Contains("master_guid") AndAlso pTabella.Columns.Contains("master_guid")
        Dim lHaId As Boolean = pTabella.Columns.Contains("id")

        ' Parameters follow lUsate's order: for columns Id, Nome the statement is "insert into T
        ' (Id, Nome) values (@p0, @p1)". The file's Id is inserted as it stands, so
        ' AllineaSequenza runs afterwards.
        Dim lInsert As String = "insert into " & pTabella.TableName & " (" & String.Join(", ", lUsate.Select(Function(c) c.ColumnName)) & ") values (" &
                                String.Join(", ", Enumerable.Range(0, lUsate.Count).Select(Function(i) "@p" & i)) & ")"
        Dim lOk As Boolean = True
        For Each lRiga As DataRow In pTabella.Rows
            If lHaGuid AndAlso Not IsDBNull(lRiga("master_guid")) AndAlso CStr(lRiga("master_guid")) <> "" Then
                If MainDB.LeggiDaSqlConParametri("select Id from " & pTabella.TableName & " where master_guid = @p0", lRiga("master_guid")) <> "" Then
                    RigheGiaPresenti += 1
                    Continue For
                End If
            End If
            ' The Id check runs with GUID_E_PRIMARY or when there is no guid check; otherwise a
            ' guid table is matched by guid only, and a row with an empty guid goes straight to
            ' the insert.
            If lHaId AndAlso (pControlloCloni = TipoControlloCloni.GUID_E_PRIMARY OrElse Not lHaGuid) Then
                If MainDB.LeggiDaSqlConParametri("select Id from " & pTabella.TableName & " where Id = @p0", lRiga("id")) <> "" Then
                    RigheGiaPresenti += 1
                    Continue For
                End If
            End If
            Dim lValori(lUsate.Count - 1) As Object
            For lIndice As Integer = 0 To lUsate.Count - 1
                ' DBNull is passed as Nothing to the parameterised call.
                lValori(lIndice) = If(IsDBNull(lRiga(lUsate(lIndice))), Nothing, lRiga(lUsate(lIndice)))
            Next
            ' A failed insert is logged with the archive's error, and the loop goes on with the
            ' next row.
            If MainDB.EseguiSqlConParametri(lInsert, lValori) = SqlRisultato.srOk Then
                RigheImportate += 1
            Else
                lOk = False
                MainController.ScriviLog(TipoLog.Errore, "Importazione XML: riga non inserita in " & pTabella.TableName, MainDB.UltimoMessaggioErrore)
            End If
        Next
        ' Runs even when no row was inserted, since it can only raise the sequence.
        AllineaSequenza(pTabella.TableName)
        Return lOk
    End Function

    ''' <summary>The id sequence of the table goes past the highest id now in it.</summary>
    Private Sub AllineaSequenza(pTabella As String)
        For Each lPrototipo As CPerElement In MainDB.ListaPrototipi
            If Not String.Equals(lPrototipo.NomeTabella, pTabella, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim lSequenza As String = lPrototipo.NomeSequence
            ' Default sequence name: table Fatture gives SeqFatture.
            If lSequenza = "" Then lSequenza = "Seq" & pTabella
            If MainDB.EsisteTabella(lSequenza) Then
                ' Sets currval of the sequence row with Id 0 to the table's highest Id only when
                ' currval is lower: with max Id 57 and currval 40 it becomes 57; with currval 60
                ' nothing changes.
                MainDB.EseguiSqlConParametri("update " & lSequenza & " set currval = (select coalesce(max(Id), 0) from " & pTabella & ") where Id = 0 and currval < (select coalesce(max(Id), 0) from " & pTabella & ")")
            End If
            ' Only the first prototype for the table is used, so a table shared by several classes
            ' is aligned once.
            Exit For
        Next
    End Sub

End Class
