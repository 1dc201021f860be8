Imports System.IO

''' <summary>
''' The sending of fiscal-year data to the Sinteg site: the fiscal years marked "Sito Sinteg" are written, one
''' file each ("&lt;tax code&gt;_&lt;fiscal year&gt;.csv": date;number;description;amount of every entry), into the
''' export folder. The folder is kept as a system parameter.
''' </summary>
Public Class CSinteg
    Inherits CSetDiParametri

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Esportazione Sinteg"
        ' An empty folder means the default one that CartellaEsportazione computes.
        ElencoCampi.CreaEAggiungiCampo("cartella_esportazione", PerFieldType.ftPath, -1, False, True, "")
        ' Written only by Esporta, and only when every file was written.
        ElencoCampi.CreaEAggiungiCampo("data_ultima_esportazione", PerFieldType.ftDateTime, 0, False, True, Nothing)
        Me.Carica()
    End Sub

    Public Overrides Function GetValoreChiave() As String
        ' A fixed key: one set of Sinteg settings for the whole archive, not one per workstation.
        Return "Sinteg"
    End Function

    Public Overrides Sub Annulla(vSender As Object)
        MainController.ChiudiForm(Me)
    End Sub

    Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)
    End Sub

    Public Property CartellaEsportazione As String
        Get
            Dim lCartella As String = getCampo("cartella_esportazione").AsString
            ' The default, the "Sinteg" folder under the user's documents, is returned but not
            ' stored back into the field.
            If lCartella = "" Then lCartella = Path.Combine(GetCartellaMyDocument(), "Sinteg")
            Return lCartella
        End Get
        Set(value As String)
            getCampo("cartella_esportazione").AsString = value
        End Set
    End Property

    ''' <summary>The settings are edited, then, when confirmed, the data are exported.</summary>
    Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        ' The base edits the settings; cancelling there skips the export.
        If Not MyBase.RichiamaModificaModale(vSender, vCallerObject) Then Return False
        Dim lLog As New List(Of CMessaggio)
        Dim lOk As Boolean = Esporta(lLog)
        Dim lForm As New frmMessaggio
        ' The log is shown whatever the outcome, with one line per fiscal year written or failed.
        lForm.Carica(eTipoFrmMessaggio.RIEPILOGO, lLog, "SINTEG", "", "Esportazione dati", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        Return lOk
    End Function

    Public Function Esporta(ByRef pLog As List(Of CMessaggio)) As Boolean
        Dim lGruppo As String = "Esportazione Sinteg"
        ' Only fiscal years whose Sito_Sinteg is "S", ordered by condominium name then fiscal-year
        ' name, which is also the order of the log lines.
        Dim lEsercizi As DataTable = MainDB.CaricaTabella(
            "select e.Id, e.Nome, c.CF, c.Nome as condominio from Esercizi e join Condomini c on c.Id = e.Id_Condominio where e.Sito_Sinteg = @p0 order by c.Nome, e.Nome", "S")
        ' Nothing from CaricaTabella means the query failed; its message is taken from
        ' MainDB.UltimoMessaggioErrore.
        If lEsercizi Is Nothing Then
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella lettura degli esercizi: " & MainDB.UltimoMessaggioErrore, lGruppo))
            Return False
        End If
        If lEsercizi.Rows.Count = 0 Then
            pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, "Nessun esercizio abilitato al sito Sinteg", lGruppo))
            ' No enabled fiscal year is a warning, not an error: True is returned and the
            ' last-export date is left unchanged.
            Return True
        End If
        Dim lOk As Boolean = True
        Try
            ' CreateDirectory does nothing when the folder exists; when it cannot be created no
            ' file is attempted.
            Directory.CreateDirectory(CartellaEsportazione)
        Catch ex As Exception
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, lGruppo))
            Return False
        End Try
        For Each lEsercizio As DataRow In lEsercizi.Rows
            ' The name is "<CF>_<fiscal year name>" made valid for the file system; a null CF
            ' gives "_<name>". For example CF 80012345678 and year "2023/2024" give
            ' "80012345678_2023_2024.csv".
            Dim lNomeFile As String = FILE_NomeValido(CStr(If(IsDBNull(lEsercizio("CF")), "", lEsercizio("CF"))) & "_" & CStr(lEsercizio("Nome")))
            Dim lFile As String = Path.Combine(CartellaEsportazione, lNomeFile & ".csv")
            ' Entries by date then number; if this query returns Nothing the file still gets its
            ' header row.
            Dim lRighe As DataTable = MainDB.CaricaTabella("select Data, Numero, Descrizione, Importo from RegistrazioniContabili where Id_Esercizio = @p0 order by Data, Numero", lEsercizio("Id"))
            Try
                ' False overwrites a previous file of the same name; the file is written as UTF-8
                ' without BOM.
                Using lScrittore As New StreamWriter(lFile, False, New System.Text.UTF8Encoding(False))
                    lScrittore.WriteLine("Data;Numero;Descrizione;Importo")
                    If lRighe IsNot Nothing Then
                        For Each lRiga As DataRow In lRighe.Rows
                            ' Four fields joined by ";": the date as dd/MM/yyyy, the number, the
                            ' description with ";" turned into "," and line breaks into spaces so
                            ' each entry stays one line of four fields, and the amount in Italian
                            ' format without grouping, so 1234.5 becomes "1234,50" and a null
                            ' amount "0".
                            lScrittore.WriteLine(String.Join(";", {
                                If(IsDBNull(lRiga("Data")), "", CDate(lRiga("Data")).ToString("dd/MM/yyyy")),
                                If(IsDBNull(lRiga("Numero")), "", CStr(lRiga("Numero"))),
                                If(IsDBNull(lRiga("Descrizione")), "", CStr(lRiga("Descrizione")).Replace(";", ",").Replace(vbCr, " ").Replace(vbLf, " ")),
                                If(IsDBNull(lRiga("Importo")), "0", CDec(lRiga("Importo")).ToString("0.00", Globalization.CultureInfo.GetCultureInfo("it-IT")))}))
                        Next
                    End If
                End Using
                pLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, CStr(lEsercizio("condominio")) & " - " & CStr(lEsercizio("Nome")) & ": " & lFile, lGruppo))
            Catch ex As Exception
                ' A failed file is logged and the loop goes on with the next fiscal year; the
                ' failure only stops the last-export date from being updated.
                lOk = False
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, lFile & ": " & ex.Message, lGruppo))
            End Try
        Next
        If lOk Then
            ' The date is saved only when every file was written.
            getCampo("data_ultima_esportazione").AsDateTime = Now
            Persisti(True, False)
        End If
        Return lOk
    End Function

    Private Shared Function FILE_NomeValido(pNome As String) As String
        ' Each character the file system forbids in a name becomes "_"; the final Replace of "\"
        ' and "/" covers the path separators as well.
        For Each lCarattere As Char In Path.GetInvalidFileNameChars()
            pNome = pNome.Replace(lCarattere, "_"c)
        Next
        Return pNome.Replace("\", "_").Replace("/", "_")
    End Function

End Class
