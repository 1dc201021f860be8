Imports System.IO
Imports System.Globalization

''' <summary>The writing of a handover's data file (read back by ImportaOggetti).</summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Writes every row that the export in progress (MainDB.PassaggioConsegne.Esporta) lets go as
    ''' "Insert Into Table (Id, ...) VALUES (-id, ...) ;;" (ids negated, master_guid marked as temporary). Every link
    ''' column is recorded as a modified field for the import to rewrite: a link to a row that goes too, to the
    ''' studio's licence or to an administrator (by number) is written negated; a link to a row that stays behind is left empty.
    ''' Then the info file and the zip of both; pFile gets the zip. With pUnioneArchivi the administrators go too.
    ''' </summary>
    Public Function EsportaOggetti(pDaPassaggioConsegne As Boolean, ByRef pFile As String, pUnioneArchivi As Boolean) As Boolean
        ' lEsporta holds the state shared by the whole export. DatiEsportati marks the rows that
        ' go, and CampiModificati collects the link fields. Both are filled here and saved into
        ' the info file afterwards.
        Dim lPassaggio As CPassaggioConsegne = MainDB.PassaggioConsegne
        Dim lEsporta As CPassaggioConsegne_Esporta = lPassaggio.Esporta
        Dim lLog As New List(Of CMessaggio)
        Dim lGruppoLog As String = "Esportazione passaggio di consegne"

        Dim lFileSQL As String
        Using lDialogo As New SaveFileDialog
            lDialogo.Title = "File del passaggio di consegne"
            lDialogo.Filter = "File passaggio consegne|*." & lPassaggio.GetEstensioneFileSQL(False)
            lDialogo.DefaultExt = lPassaggio.GetEstensioneFileSQL(False)
            lDialogo.InitialDirectory = GetCartellaMyDocument()
            lDialogo.FileName = "PassaggioConsegne_" & Now.ToString("yyyyMMdd_HHmm") & lPassaggio.GetEstensioneFileSQL(True)
            If lDialogo.ShowDialog() <> DialogResult.OK Then Return False
            lFileSQL = lDialogo.FileName
        End Using

        Dim lEnc As System.Text.Encoding = lPassaggio.GetEncoding
        ' These tables are never exported, yet numeric links to them are kept negated for the
        ' import to rewrite. The licence table is always one of them. Administrators join it only
        ' without pUnioneArchivi; otherwise links to them follow the normal check on whether the
        ' row itself went.
        Dim lTabelleEsterne As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"AnagraficaLicenze"}
        If Not pUnioneArchivi Then lTabelleEsterne.Add("AnagraficaAmministratori")
        ' Class name to table name is filled for every prototype, skipped ones included. This lets
        ' phase 2 resolve a link through its class.
        Dim lTabelleDiClasse As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Each entry pairs a prototype with the ids of its rows to write.
        Dim lDaEsportare As New List(Of KeyValuePair(Of CPerElement, List(Of Integer)))
        Dim lOk As Boolean = True
        Dim lProgresso As New CProgressoOperazione

        Try
            ' 1: which rows go.
            lProgresso.Inizializza(True, 0, MainDB.ListaPrototipi.Count, 1)
            Dim lIndice As Integer = 0
            ' Phase 1 runs over all prototypes before any row is written. As a result, every row
            ' that goes is already marked when CreaInsert checks a link, whatever order the tables
            ' come in.
            For Each lPrototipo As CPerElement In MainDB.ListaPrototipi
                lIndice += 1
                lTabelleDiClasse(lPrototipo.GetType.Name) = lPrototipo.NomeTabella
                lProgresso.Aggiorna(lIndice, "Passaggio di consegne - selezione dei dati", lPrototipo.DescrizioneTabella)
                If lPrototipo.VirtualDB OrElse lPrototipo.NomeTabella = "" OrElse Not MainDB.EsisteTabella(lPrototipo.NomeTabella) Then Continue For
                Dim lIds As New List(Of Integer)
                Dim lElementi As New CPerCollection(lPrototipo.GetType, Nothing, Nothing)
                lElementi.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                For Each lElemento As CPerElement In lElementi
                    ' Rows with Id 0 or below are never exported.
                    If lElemento.Id <= 0 Then Continue For
                    ' A row already marked is not listed again, so each (table, id) pair is
                    ' written at most once.
                    If lEsporta.DatiEsportati.IsEsportato(lPrototipo.NomeTabella, lElemento.Id) Then Continue For
                    If Not lEsporta.PuòEssereEsportato(lElemento, Nothing) Then Continue For
                    lEsporta.DatiEsportati.Segna(lPrototipo.NomeTabella, lElemento.Id)
                    lIds.Add(lElemento.Id)
                Next
                ' Tables with nothing to export add no entry, so phase 2 and its progress bar
                ' count only tables that have rows.
                If lIds.Count > 0 Then lDaEsportare.Add(New KeyValuePair(Of CPerElement, List(Of Integer))(lPrototipo, lIds))
            Next

            ' 2: the rows.
            If File.Exists(lFileSQL) Then File.Delete(lFileSQL)
            lProgresso.Inizializza(False, 0, lDaEsportare.Count, 1)
            lIndice = 0
            ' The file uses the handover's own encoding, and False overwrites any content.
            Using lScrittore As New StreamWriter(lFileSQL, False, lEnc)
                For Each lTabella As KeyValuePair(Of CPerElement, List(Of Integer)) In lDaEsportare
                    lIndice += 1
                    Dim lPrototipo As CPerElement = lTabella.Key
                    lProgresso.Aggiorna(lIndice, "Passaggio di consegne - scrittura dei dati", lPrototipo.DescrizioneTabella)
                    ' Link columns are gathered per table by field name, ignoring case, so they
                    ' can be looked up by the column names of the loaded DataTable.
                    Dim lCollegamenti As New Dictionary(Of String, CPerLinkField)(StringComparer.OrdinalIgnoreCase)
                    For Each lCampo As CField In lPrototipo.ElencoCampi
                        If TypeOf lCampo Is CPerLinkField Then lCollegamenti(lCampo.FieldName) = CType(lCampo, CPerLinkField)
                    Next
                    For Each lId As Integer In lTabella.Value
                        ' Each row is reloaded with one parameterised query.
                        Dim lRighe As DataTable = MainDB.CaricaTabella("select * from " & lPrototipo.NomeTabella & " where Id = @p0", lId)
                        ' A row that has vanished since phase 1 is skipped, but it stays marked as
                        ' exported.
                        If lRighe Is Nothing OrElse lRighe.Rows.Count = 0 Then Continue For
                        lScrittore.WriteLine(PassaggioConsegne_CreaInsert(lPrototipo.NomeTabella, lRighe.Rows(0), lCollegamenti, lTabelleDiClasse, lTabelleEsterne,
                                                                          lEsporta.DatiEsportati, lEsporta.CampiModificati, lPassaggio.GetPrefissoMastegGuid_Temp))
                    Next
                Next
            End Using
        Catch ex As Exception
            ' Any exception stops the writing and may leave a partial file. The info and zip steps
            ' below are then skipped because lOk is False.
            lOk = False
            lLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella scrittura dei dati: " & ex.Message, lGruppoLog))
        Finally
            ' The progress window is closed whether or not writing failed.
            lProgresso.Termina()
        End Try

        Dim lFileInfo As String = ""
        ' Each step runs only while the previous ones succeeded. GetNomeFileInfo fills lFileInfo,
        ' which the following Salva calls write into.
        If lOk Then lOk = lPassaggio.GetNomeFileInfo(lFileSQL, lFileInfo, True, lLog, lGruppoLog)
        If lOk Then lOk = lEsporta.SalvaDatiLicenzaOrigine(lFileInfo, lLog, lGruppoLog)
        If lOk Then lOk = lEsporta.SalvaDatiCondominiEsportati(lFileInfo, lLog, lGruppoLog)
        If lOk Then lOk = lEsporta.SalvaDatiServiziAttivi(lFileInfo, lLog, lGruppoLog)
        ' The modified fields can be saved only now, after every CreaInsert call has recorded its
        ' links.
        If lOk Then lOk = lEsporta.SalvaCampiModificati(lFileInfo, lLog, lGruppoLog)

        Dim lFileZip As String = ""
        If lOk Then lOk = lEsporta.GetNomeFileZip(lFileSQL, lFileZip, True, lLog, lGruppoLog)
        If lOk Then
            Try
                Using lZip As New Ionic.Zip.ZipFile
                    ' Both files go into the root of the archive (empty folder name). pFile is set
                    ' only when the zip is saved.
                    lZip.AddFile(lFileSQL, "")
                    lZip.AddFile(lFileInfo, "")
                    lZip.Save(lFileZip)
                End Using
                pFile = lFileZip
            Catch ex As Exception
                lOk = False
                lLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella creazione del file compresso: " & ex.Message, lGruppoLog))
            End Try
        End If

        If lOk Then
            ' The success line is put first in the log. Its count is every row marked in phase 1.
            lLog.Insert(0, New CMessaggio(My.Resources.Lvw_Ok16, "Esportazione completata: " & lEsporta.DatiEsportati.Count & " elementi, file " & pFile, lGruppoLog))
        End If
        Dim lForm As New frmMessaggio
        ' The summary is shown on failure too, so the user always sees the log.
        lForm.Carica(eTipoFrmMessaggio.RIEPILOGO, lLog, "PASSAGGIO DI CONSEGNE", "", "Esportazione dati", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        ' Errore records the outcome on the shared export object.
        lEsporta.Errore = Not lOk
        Return lOk
    End Function

    ''' <summary>One row as an "Insert Into" of the handover file, its link columns recorded in pCampiModificati.</summary>
    Private Function PassaggioConsegne_CreaInsert(pTabella As String, pRiga As DataRow, pCollegamenti As Dictionary(Of String, CPerLinkField),
                                                 pTabelleDiClasse As Dictionary(Of String, String), pTabelleEsterne As HashSet(Of String),
                                                 pEsportati As CPassaggioConsegne_DatiEsportati, pCampiModificati As CPassaggioConsegne_CampiModificati,
                                                 pPrefissoGuid As String) As String
        ' Id is always the first column. Example: id 57 is written as -57, and numeric links to
        ' that row are negated the same way below, so they still match.
        Dim lColonne As New List(Of String) From {"Id"}
        Dim lValori As New List(Of String)
        Dim lId As Integer = CInt(pRiga("id"))
        lValori.Add(CStr(-lId))
        For Each lColonna As DataColumn In pRiga.Table.Columns
            Dim lNome As String = lColonna.ColumnName
            ' The id column was already added first, so it is skipped here.
            If String.Equals(lNome, "id", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim lValore As Object = pRiga(lColonna)
            Dim lLink As CPerLinkField = Nothing
            ' Only non-null values of link columns take this path. Null links and ordinary columns
            ' go straight to the literal.
            If pCollegamenti.TryGetValue(lNome, lLink) AndAlso Not IsDBNull(lValore) Then
                Dim lIdEsterno As Integer = 0
                Dim lTabellaEsterna As String = ""
                Dim lTestuale As Boolean = lLink.IsLinkerTestuale OrElse lLink.ClasseElemento Is Nothing
                ' A text link has the form "id-ClassName". Example: "12-CAnagrafica" gives id 12,
                ' and its table is looked up by class name. A dash at the start or a non-numeric
                ' prefix leaves id 0.
                If lTestuale Then
                    Dim lTesto As String = CStr(lValore)
                    Dim lTrattino As Integer = lTesto.IndexOf("-"c)
                    If lTrattino > 0 AndAlso IsNumeric(lTesto.Substring(0, lTrattino)) Then
                        lIdEsterno = CInt(lTesto.Substring(0, lTrattino))
                        pTabelleDiClasse.TryGetValue(lTesto.Substring(lTrattino + 1), lTabellaEsterna)
                    End If
                ElseIf IsNumeric(lValore) Then
                    ' A numeric link takes its table from the link's element class.
                    lIdEsterno = CInt(lValore)
                    pTabelleDiClasse.TryGetValue(lLink.ClasseElemento.Name, lTabellaEsterna)
                End If
                ' A link whose id or table could not be resolved keeps its value unchanged.
                If lIdEsterno > 0 AndAlso lTabellaEsterna <> "" Then
                    ' The import rewrites the links to the studio and the administrators with numbers ("set X = id where X < 0"):
                    ' a text link to them (the studio's own address) stays behind like the row it names.
                    If pEsportati.IsEsportato(lTabellaEsterna, lIdEsterno) OrElse (pTabelleEsterne.Contains(lTabellaEsterna) AndAlso Not lTestuale) Then
                        ' The import uses this record to point the link at the new id of the
                        ' target.
                        pCampiModificati.Aggiungi(New CPassaggioConsegne_CampoModificato With {
                            .IdElemento = lId, .TabellaElemento = pTabella, .IdEsterno = lIdEsterno, .TabellaEsterna = lTabellaEsterna,
                            .Campo = lNome, .IsLinkerTestuale = lTestuale})
                        ' Example: a numeric link 12 is written as -12. A text link keeps its text
                        ' and is rewritten from the record alone.
                        If Not lTestuale Then lValore = -lIdEsterno
                    Else
                        ' A link to a row that stays behind is emptied.
                        lValore = DBNull.Value
                    End If
                End If
            ElseIf String.Equals(lNome, "master_guid", StringComparison.OrdinalIgnoreCase) AndAlso Not IsDBNull(lValore) Then
                ' The prefix marks the guid as temporary.
                lValore = pPrefissoGuid & CStr(lValore)
            End If
            lColonne.Add(lNome)
            lValori.Add(PassaggioConsegne_Letterale(lValore))
        Next
        ' Each statement takes one line and ends with " ;;".
        Return "Insert Into " & pTabella & " (" & String.Join(", ", lColonne) & ") VALUES (" & String.Join(", ", lValori) & ") ;;"
    End Function

    Private Function PassaggioConsegne_Letterale(pValore As Object) As String
        ' Nothing and DBNull both become NULL.
        If pValore Is Nothing OrElse IsDBNull(pValore) Then Return "NULL"
        ' Single quotes are doubled. Example: O'Neil becomes 'O''Neil'.
        If TypeOf pValore Is String Then Return "'" & CStr(pValore).Replace("'", "''") & "'"
        ' Dates use a fixed invariant format, so the text does not depend on the machine's
        ' culture.
        If TypeOf pValore Is Date Then Return "'" & CDate(pValore).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        If TypeOf pValore Is Boolean Then Return If(CBool(pValore), "true", "false")
        If TypeOf pValore Is TimeSpan Then Return "'" & CType(pValore, TimeSpan).ToString() & "'"
        ' Bytes travel as base64 text wrapped in decode(..., 'base64'), which turns them back into
        ' binary when the statement runs.
        If TypeOf pValore Is Byte() Then Return "decode('" & Convert.ToBase64String(CType(pValore, Byte())) & "', 'base64')"
        ' Numbers use the invariant culture, so 3,5 is written as 3.5. Date and TimeSpan are also
        ' IFormattable, which is why they are tested earlier.
        If TypeOf pValore Is IFormattable Then Return CType(pValore, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        ' Any other type is written as quoted text, with its quotes doubled.
        Return "'" & pValore.ToString.Replace("'", "''") & "'"
    End Function

End Module
