Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>
''' Turns the SQLite archive of the Buffetti/Gartevia condominium program into the CSV pack that
''' CImportaDati_GestionaleCondominio imports: each table becomes a CSV file (first row = column names,
''' separator ";"); the tables of condominiums, people, units, fiscal years, thousandths and chart of accounts
''' get the pack's file names. The SQLite file is read with Microsoft.Data.Sqlite (the system's libsqlite3).
''' </summary>
Public Class CElaboraSQLLite_GC

    ''' <summary>
    ''' Set only by EsportaInCSV when it fails, from the exception's message, and shown by
    ''' ElaboraFileSQLLite in its error box; a later success does not clear it.
    ''' </summary>
    Public Property UltimoErrore As String = ""
    ''' <summary>
    ''' Holds the destination of the last EsportaInCSV call, even when that export then failed,
    ''' because it is set before any check.
    ''' </summary>
    Public Property CartellaCSV As String = ""
    ''' <summary>
    ''' Full paths of the CSV files written by the last export, in table-name order;
    ''' ElaboraFileSQLLite reports their count to the user.
    ''' </summary>
    Public Property FileCreati As New List(Of String)

    ''' <summary>The pack file a table of the SQLite archive goes to ("" = a file named after the table).</summary>
    Public Overridable Function GetNomeFileCSV(pTabella As String) As String
        ' The name is lower-cased and the tests run in this order, so the first match wins: a
        ' table "piano_conti_esercizi" becomes Piano_dei_conti.csv, not Esercizi.csv.
        Dim lNome As String = pTabella.ToLowerInvariant
        If lNome.Contains("millesim") Then Return "Tabelle_millesimali.csv"
        If lNome.Contains("piano") AndAlso lNome.Contains("conti") Then Return "Piano_dei_conti.csv"
        If lNome.Contains("eserciz") Then Return "Esercizi.csv"
        ' Both the plain and the accented spelling are checked, since lower-casing keeps the
        ' accent.
        If lNome = "ui" OrElse lNome.StartsWith("unita") OrElse lNome.StartsWith("unità") Then Return "Ui.csv"
        ' AndAlso binds tighter than OrElse, so this reads nominativ OR anagraf OR (condomin AND
        ' person): "condomini_persone" goes to Nominativi.csv, while "condomini" alone falls
        ' through to the next line.
        If lNome.Contains("nominativ") OrElse lNome.Contains("anagraf") OrElse lNome.Contains("condomin") AndAlso lNome.Contains("person") Then Return "Nominativi.csv"
        ' This test comes after the people test, so a name starting with condomin that also holds
        ' person never reaches it.
        If lNome.StartsWith("condomin") Then Return "Condomini.csv"
        ' An empty name tells EsportaInCSV to name the file after the table.
        Return ""
    End Function

    ''' <summary>
    ''' Converts pFileSQLite (asked for when empty) into CSV files in pCartellaDestinazione (when empty, the folder
    ''' "&lt;file&gt;_CSV" beside it), then offers the import of the pack.
    ''' </summary>
    Public Function ElaboraFileSQLLite(pFileSQLite As String, pCartellaDestinazione As String) As Boolean
        ' With no file given the user picks one; cancelling returns False before any folder is
        ' made.
        If pFileSQLite = "" Then
            Using lDialogo As New OpenFileDialog
                lDialogo.Title = "Selezionare l'archivio SQLite da elaborare"
                lDialogo.Filter = "Archivio SQLite (*.db;*.sqlite;*.db3;*.gcdb)|*.db;*.sqlite;*.db3;*.gcdb|Tutti i file|*.*"
                If lDialogo.ShowDialog() <> DialogResult.OK Then Return False
                pFileSQLite = lDialogo.FileName
            End Using
        End If
        If pCartellaDestinazione = "" Then
            ' For example, C:\Dati\archivio.db gives the folder C:\Dati\archivio_CSV.
            pCartellaDestinazione = Path.Combine(Path.GetDirectoryName(pFileSQLite), Path.GetFileNameWithoutExtension(pFileSQLite) & "_CSV")
        End If

        Dim lAttesa As New frmAttesa
        lAttesa.Mostra("Elaborazione dell'archivio SQLite...", "")
        ' EsportaInCSV catches its own exceptions and returns False, so the wait window below is
        ' closed on failure too.
        Dim lOk As Boolean = EsportaInCSV(pFileSQLite, pCartellaDestinazione)
        lAttesa.Close()

        If Not lOk Then
            MSMsgBox("Impossibile elaborare l'archivio " & pFileSQLite & vbCrLf & vbCrLf & UltimoErrore, Nothing, MsgBoxStyle.Critical, Nothing)
            Return False
        End If
        ' Reached only after a successful export; the import is opened on the folder just written.
        If MSMsgBox("Sono stati creati " & FileCreati.Count & " file nella cartella" & vbCrLf & pCartellaDestinazione & vbCrLf & vbCrLf & "Importare ora i dati?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
            ApriImportazioneCSVAvanzati(New CImportaDati_GestionaleCondominio(), pCartellaDestinazione)
        End If
        Return True
    End Function

    ''' <summary>Writes every table of pFileSQLite as CSV into pCartella; False with UltimoErrore on failure.</summary>
    Public Function EsportaInCSV(pFileSQLite As String, pCartella As String) As Boolean
        ' Cleared before the Try, so after a failure the list holds only the files written before
        ' the error.
        FileCreati.Clear()
        CartellaCSV = pCartella
        Try
            ' A missing file is reported as "File non trovato" in UltimoErrore rather than as the
            ' provider's open error.
            If Not File.Exists(pFileSQLite) Then Throw New FileNotFoundException("File non trovato", pFileSQLite)
            ' Does nothing when the folder exists; files of the same name are overwritten by
            ' EsportaTabella.
            Directory.CreateDirectory(pCartella)
            ' The archive is opened read-only, so the export cannot change it.
            Dim lBuilder As New SqliteConnectionStringBuilder With {.DataSource = pFileSQLite, .Mode = SqliteOpenMode.ReadOnly}
            Using lConnessione As New SqliteConnection(lBuilder.ToString)
                lConnessione.Open()
                Dim lTabelle As New List(Of String)
                Using lComando As SqliteCommand = lConnessione.CreateCommand()
                    ' The internal sqlite tables are left out; sorting by name makes the run
                    ' repeatable, which decides which table keeps a pack name when two map to the
                    ' same file.
                    lComando.CommandText = "select name from sqlite_master where type = 'table' and name not like 'sqlite_%' order by name"
                    Using lLettore As SqliteDataReader = lComando.ExecuteReader()
                        While lLettore.Read()
                            lTabelle.Add(lLettore.GetString(0))
                        End While
                    End Using
                End Using
                Dim lUsati As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each lTabella As String In lTabelle
                    Dim lNomeFile As String = GetNomeFileCSV(lTabella)
                    ' A second table mapped to a taken pack name falls back to its own name: with
                    ' "esercizi" and "esercizi_old", "esercizi" comes first and gets Esercizi.csv,
                    ' the other esercizi_old.csv.
                    If lNomeFile = "" OrElse lUsati.Contains(lNomeFile) Then lNomeFile = lTabella & ".csv"
                    lUsati.Add(lNomeFile)
                    Dim lFile As String = Path.Combine(pCartella, lNomeFile)
                    ' An error in any table ends the loop in the Catch below; files already
                    ' written stay on disk.
                    EsportaTabella(lConnessione, lTabella, lFile)
                    FileCreati.Add(lFile)
                Next
            End Using
            Return True
        Catch ex As Exception
            UltimoErrore = ex.Message
            MainController.ScriviLog(TipoLog.Errore, "Elaborazione archivio SQLite non riuscita", ex.Message, "", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one table as a header of column names, then one line per row, with fields joined by
    ''' ";" and quoted by CampoCSV.
    ''' </summary>
    Private Sub EsportaTabella(pConnessione As SqliteConnection, pTabella As String, pFile As String)
        Using lComando As SqliteCommand = pConnessione.CreateCommand()
            ' The name is put in double quotes with inner quotes doubled, so names with spaces
            ' still work: my"tab becomes "my""tab".
            lComando.CommandText = "select * from """ & pTabella.Replace("""", """""") & """"
            Using lLettore As SqliteDataReader = lComando.ExecuteReader()
                ' The file is written as UTF-8 without a byte-order mark, and False overwrites an
                ' existing file.
                Using lScrittore As New StreamWriter(pFile, False, New UTF8Encoding(False))
                    Dim lCampi As New List(Of String)
                    For lIndice As Integer = 0 To lLettore.FieldCount - 1
                        lCampi.Add(CampoCSV(lLettore.GetName(lIndice)))
                    Next
                    lScrittore.WriteLine(String.Join(";", lCampi))
                    While lLettore.Read()
                        lCampi.Clear()
                        For lIndice As Integer = 0 To lLettore.FieldCount - 1
                            ' NULL becomes an empty field; other values become text in Italian
                            ' culture, so 1234.5 is written 1234,5 and its comma does not clash
                            ' with the ";" separator.
                            lCampi.Add(If(lLettore.IsDBNull(lIndice), "", CampoCSV(Convert.ToString(lLettore.GetValue(lIndice), Globalization.CultureInfo.GetCultureInfo("it-IT")))))
                        Next
                        lScrittore.WriteLine(String.Join(";", lCampi))
                    End While
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>A CSV field: quoted when it holds the separator, quotes or line breaks.</summary>
    Public Shared Function CampoCSV(pTesto As String) As String
        ' Nothing gives an empty field, so the join never sees a null.
        If pTesto Is Nothing Then Return ""
        ' For example, a;b"c becomes "a;b""c"; text with no ;, quote, CR or LF is returned
        ' unchanged.
        If pTesto.IndexOfAny({";"c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return """" & pTesto.Replace("""", """""") & """"
        Return pTesto
    End Function

End Class
