Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' Puts the files exported by PIGC (text files with a header row) into one SQLite archive, a table each (named
''' after the file, TEXT columns named after the header), so that they can be handed over and read back by
''' CElaboraSQLLite_GC.
''' </summary>
Public Class frmCreaSQLLitePIGC
    Inherits Form

    ''' <summary>
    ''' The controls are built in code and laid out in the constructor. WithEvents lets the Handles
    ''' clauses below bind their clicks.
    ''' </summary>
    Private WithEvents txtCartella As New TextBox
    Private WithEvents cmdCartella As New Button
    Private WithEvents txtFileSQLite As New TextBox
    Private WithEvents cmdFileSQLite As New Button
    Private WithEvents txtSeparatore As New TextBox
    Private WithEvents cmdCrea As New Button
    Private WithEvents cmdChiudi As New Button
    Private lstLog As New ListBox

    Public Sub New()
        Text = "Creazione archivio SQLite da file PIGC"
        ClientSize = New Size(560, 330)
        StartPosition = FormStartPosition.CenterScreen
        MinimizeBox = False
        Dim lEtichetta1 As New Label With {.Text = "Cartella dei file PIGC:", .Location = New Point(12, 15), .AutoSize = True}
        txtCartella.SetBounds(12, 35, 496, 22)
        cmdCartella.SetBounds(514, 34, 34, 24) : cmdCartella.Text = "..."
        Dim lEtichetta2 As New Label With {.Text = "Archivio SQLite da creare:", .Location = New Point(12, 65), .AutoSize = True}
        txtFileSQLite.SetBounds(12, 85, 496, 22)
        cmdFileSQLite.SetBounds(514, 84, 34, 24) : cmdFileSQLite.Text = "..."
        Dim lEtichetta3 As New Label With {.Text = "Separatore:", .Location = New Point(12, 118), .AutoSize = True}
        ' ";" is the default separator. cmdCrea_Click also falls back to it when the box is empty.
        txtSeparatore.SetBounds(90, 115, 30, 22) : txtSeparatore.Text = ";"
        lstLog.SetBounds(12, 145, 536, 140)
        ' The log grows with the form, while the buttons stay anchored to the bottom-right corner.
        lstLog.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        cmdCrea.SetBounds(392, 295, 75, 26) : cmdCrea.Text = "Crea"
        cmdChiudi.SetBounds(473, 295, 75, 26) : cmdChiudi.Text = "Chiudi"
        cmdCrea.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdChiudi.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange(New Control() {lEtichetta1, txtCartella, cmdCartella, lEtichetta2, txtFileSQLite, cmdFileSQLite, lEtichetta3, txtSeparatore, lstLog, cmdCrea, cmdChiudi})
        ' Pressing Esc closes the form through cmdChiudi.
        CancelButton = cmdChiudi
    End Sub

    Private Sub cmdCartella_Click(sender As Object, e As EventArgs) Handles cmdCartella.Click
        Using lDialogo As New FolderBrowserDialog
            If lDialogo.ShowDialog() = DialogResult.OK Then
                txtCartella.Text = lDialogo.SelectedPath
                ' PIGC.db inside the chosen folder is suggested only when no archive was chosen
                ' yet.
                If txtFileSQLite.Text = "" Then txtFileSQLite.Text = Path.Combine(lDialogo.SelectedPath, "PIGC.db")
            End If
        End Using
    End Sub

    Private Sub cmdFileSQLite_Click(sender As Object, e As EventArgs) Handles cmdFileSQLite.Click
        Using lDialogo As New SaveFileDialog
            lDialogo.Filter = "Archivio SQLite (*.db)|*.db"
            lDialogo.DefaultExt = "db"
            If lDialogo.ShowDialog() = DialogResult.OK Then txtFileSQLite.Text = lDialogo.FileName
        End Using
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Close()
    End Sub

    Private Sub cmdCrea_Click(sender As Object, e As EventArgs) Handles cmdCrea.Click
        lstLog.Items.Clear()
        ' An existing folder and a non-empty archive path are required before anything is created.
        If Not Directory.Exists(txtCartella.Text) OrElse txtFileSQLite.Text = "" Then
            MSMsgBox("Indicare la cartella dei file PIGC e l'archivio da creare", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        Dim lErrore As String = ""
        Dim lTabelle As Integer = CreaArchivio(txtCartella.Text, txtFileSQLite.Text, If(txtSeparatore.Text = "", ";", txtSeparatore.Text), lErrore)
        ' -1 is CreaArchivio's error result, and lErrore then holds the message.
        If lTabelle < 0 Then
            lstLog.Items.Add("Errore: " & lErrore)
            MSMsgBox("Creazione dell'archivio non riuscita" & vbCrLf & vbCrLf & lErrore, Nothing, MsgBoxStyle.Critical, Nothing)
        Else
            lstLog.Items.Add("Archivio creato: " & txtFileSQLite.Text & " (" & lTabelle & " tabelle)")
        End If
    End Sub

    ''' <summary>
    ''' Creates pFileSQLite (replacing it) with one table for every .csv/.txt file of pCartella; returns the number
    ''' of tables, -1 on error.
    ''' </summary>
    Public Function CreaArchivio(pCartella As String, pFileSQLite As String, pSeparatore As String, ByRef pErrore As String) As Integer
        Try
            ' The old archive is deleted so every table is created fresh. Otherwise create table
            ' would fail on a table name already present.
            If File.Exists(pFileSQLite) Then File.Delete(pFileSQLite)
            Dim lTabelle As Integer = 0
            ' ReadWriteCreate creates the file when it does not exist.
            Dim lBuilder As New SqliteConnectionStringBuilder With {.DataSource = pFileSQLite, .Mode = SqliteOpenMode.ReadWriteCreate}
            Using lConnessione As New SqliteConnection(lBuilder.ToString)
                lConnessione.Open()
                ' .csv files come first, then .txt files, each becoming a table. A .csv and a .txt
                ' with the same base name map to the same table, so the second create table throws
                ' and the whole run returns -1.
                Dim lFile As New List(Of String)(Directory.GetFiles(pCartella, "*.csv"))
                lFile.AddRange(Directory.GetFiles(pCartella, "*.txt"))
                For Each lPercorso As String In lFile
                    ' The encoding is UTF-8 without a byte-order mark.
                    Dim lRighe As List(Of String()) = LeggiFileCSV(lPercorso, pSeparatore, New UTF8Encoding(False))
                    ' An empty file yields no table and is not counted.
                    If lRighe.Count = 0 Then Continue For
                    ' The name is double-quoted after its own quotes are removed. Example:
                    ' "Condomini.csv" gives "Condomini".
                    Dim lTabella As String = """" & Path.GetFileNameWithoutExtension(lPercorso).Replace("""", "") & """"
                    Dim lColonne As New List(Of String)
                    For lIndice As Integer = 0 To lRighe(0).Length - 1
                        Dim lNome As String = lRighe(0)(lIndice).Trim.Replace("""", "")
                        ' An empty or repeated heading is named by its 1-based position. Example:
                        ' headings "cf;;cf" give "cf", "colonna_2" and "colonna_3".
                        If lNome = "" OrElse lColonne.Contains("""" & lNome & """") Then lNome = "colonna_" & (lIndice + 1)
                        lColonne.Add("""" & lNome & """")
                    Next
                    ' Each file gets one transaction covering its create table and all its
                    ' inserts. If something throws before Commit, that file's table is not kept,
                    ' while tables of earlier files remain committed.
                    Using lTransazione As SqliteTransaction = lConnessione.BeginTransaction()
                        Using lComando As SqliteCommand = lConnessione.CreateCommand()
                            lComando.Transaction = lTransazione
                            lComando.CommandText = "create table " & lTabella & " (" & String.Join(", ", lColonne.Select(Function(c) c & " TEXT")) & ")"
                            lComando.ExecuteNonQuery()
                        End Using
                        Using lInserisci As SqliteCommand = lConnessione.CreateCommand()
                            lInserisci.Transaction = lTransazione
                            ' One insert with positional parameters $p0, $p1 and so on is built
                            ' once and reused for every row.
                            lInserisci.CommandText = "insert into " & lTabella & " values (" & String.Join(", ", Enumerable.Range(0, lColonne.Count).Select(Function(i) "$p" & i)) & ")"
                            For lIndice As Integer = 0 To lColonne.Count - 1
                                lInserisci.Parameters.Add(New SqliteParameter("$p" & lIndice, DBNull.Value))
                            Next
                            ' The loop starts at 1 because row 0 is the header.
                            For lRiga As Integer = 1 To lRighe.Count - 1
                                For lIndice As Integer = 0 To lColonne.Count - 1
                                    ' Short rows are padded with NULL, and cells beyond the
                                    ' header's width are dropped.
                                    lInserisci.Parameters(lIndice).Value = If(lIndice < lRighe(lRiga).Length, CObj(lRighe(lRiga)(lIndice)), DBNull.Value)
                                Next
                                lInserisci.ExecuteNonQuery()
                            Next
                        End Using
                        lTransazione.Commit()
                    End Using
                    lTabelle += 1
                    ' The logged count excludes the header. CreaArchivio writes into this form's
                    ' list box directly.
                    lstLog.Items.Add(Path.GetFileName(lPercorso) & ": " & (lRighe.Count - 1) & " righe")
                Next
            End Using
            Return lTabelle
        Catch ex As Exception
            ' Only the message is returned. The count of tables already created is lost.
            pErrore = ex.Message
            Return -1
        End Try
    End Function

End Class
