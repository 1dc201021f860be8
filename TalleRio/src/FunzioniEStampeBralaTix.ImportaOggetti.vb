Imports System.Reflection
Imports TalleRio.FunzioniGlobali
Imports TalleRio.Database
Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports System.Data.OleDb
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports TalleRio.Generale.StringExtensions
Imports TalleRio.Base
Imports TalleRio.Database.FunzioniDB
Imports TalleRio.GestoriServiziInterni
Imports TalleRio.FunzioniFrameWorkMS
Imports TalleRio.FunzioniProgressoOperazione
Imports TalleRio.FunzioniMessaggio

Partial Public Module FunzioniEStampeBralaTix
#Region " Importazione oggetti"

    ''' <summary>
    ''' Imports the INSERT statements of a user-chosen script and reports the outcome in a summary
    ''' window. It takes one of two paths: a plain .sql file, or a handover file
    ''' (pDaPassaggioConsegne True) whose rows arrive with negative ids and are then remapped onto
    ''' existing or newly numbered records. It returns Not AnomaliaTrovataInUscita, but a run that
    ''' completes without anomalies sets ElementoTrovato and ends the process. So a caller only gets
    ''' a return value after a cancelled dialog or a failed import that did not trip
    ''' ElementoTrovato.
    ''' </summary>
    Public Function ImportaOggetti(pDaPassaggioConsegne As Boolean) As Boolean
        ' This object drives the progress bar of the statement-reading pass. It is replaced with a
        ' fresh instance before the handover remapping phases.
        Dim frmProgressoOperazione As New CProgressoOperazione

        Dim NomeCampoDataOraUltimaModificaElemento As String = ""
        Dim NomeCampoUserTagUltimoUtenteCheHaModificatoElemento As String = ""
        Dim NomeCampoIdUltimoUtenteCheHaModificatoElemento As String = ""

        ' The current SQL trace handler is captured so the reusable statement object below keeps
        ' tracing through it.
        Dim pOldEventTraceSql As TraceSqlEvent
        pOldEventTraceSql = MainDB.OnTraceSql

        ' A single statement object is reused for every DELETE and INSERT of the reading pass. It
        ' is cleared before each use so no text from the previous statement remains.
        Dim statement As New CSqlStatement(NomeCampoDataOraUltimaModificaElemento, NomeCampoUserTagUltimoUtenteCheHaModificatoElemento, NomeCampoIdUltimoUtenteCheHaModificatoElemento, pOldEventTraceSql, True, False, Nothing, True, Nothing)

        Dim pDatabaseInfo As String = ""
        Dim pNomeTabella As String
        Dim pInsertIntoIndex As Integer
        Dim pValoriIndex As Integer
        Dim pCampoIdString As String
        Dim pCampoId As Integer

        ' Both reads of the file use this encoding: UTF-8 by default, or the encoding the handover
        ' component reports for its files.
        Dim Encoding As New UTF8Encoding
        ' The handover encoding must be known before either StreamReader is opened, otherwise
        ' accented text in the handover file could be misread.
        If pDaPassaggioConsegne = True Then Encoding = MainDB.PassaggioConsegne.GetEncoding()
        Dim ListaMessaggi As New List(Of CMessaggio)

        Dim ElementoTrovato As Boolean = False
        Dim AnomaliaTrovataInUscita As Boolean = False
        Dim pDialogResult As DialogResult
        Dim OpenFileDialog As New OpenFileDialog
        OpenFileDialog.InitialDirectory = GetCartellaMyDocument()


        If pDaPassaggioConsegne = True Then
            OpenFileDialog.Title = "Selezionare il file con i condomini da importare"
            ' In handover mode the file extension comes from the handover component rather than
            ' being fixed to sql.
            OpenFileDialog.Filter = "File passaggio consegne|*." & MainDB.PassaggioConsegne.GetEstensioneFileSQL(False)
            OpenFileDialog.DefaultExt = ""
        Else
            OpenFileDialog.Filter = "File SQL|*.sql"
            OpenFileDialog.DefaultExt = "sql"
        End If

        OpenFileDialog.FileName = ""

        ' Any result other than OK skips the whole import and makes the function return False.
        pDialogResult = OpenFileDialog.ShowDialog()
        If pDialogResult = DialogResult.OK Then
            ' When True, the failure message advises restoring a backup, because the archive may
            ' already have been changed. A handover rollback sets it back to False.
            Dim InsertASeguire As Boolean = False
            Dim frmAttesa As New frmAttesa
            pDatabaseInfo = OpenFileDialog.FileName
            Dim stateError As Boolean

            Dim Messaggio As CMessaggio
            Dim pMessaggio As CMessaggio
            Dim NomeFileFonte As String = pDatabaseInfo
            Dim TestoMessaggio As String = "Inizializzazione importazione dati"
            Dim SoloControllo As Boolean


            Dim sDomanda As String
            Dim FileSuXML As String = ""

            Dim ImportaSostituisciRecordEsistenti As MsgBoxResult

            Messaggio = New CMessaggio(Nothing, "", TestoMessaggio, "", False)
            Messaggio.Testo = "Importazione dati"

            If pDaPassaggioConsegne = False Then
                ' Below, only Yes and Cancel are tested. Cancel aborts, Yes deletes and rewrites
                ' rows with the same Id, and any other answer keeps existing rows and inserts only
                ' the missing ones.
                sDomanda = "Importare e sostituire i dati già presenti (""SI"") oppure importare e lasciare inalterati i dati già presenti (""NO"")?"
                ImportaSostituisciRecordEsistenti = MSMsgBox(sDomanda, Nothing, vbOKCancel Or vbQuestion Or vbAbortRetryIgnore, Nothing)
            Else
                ' Handover mode never asks. It starts as Cancel and becomes Yes only when the info
                ' file next to the source is found and read, so a handover import always replaces
                ' rows.
                ImportaSostituisciRecordEsistenti = MsgBoxResult.Cancel

                If MainDB.PassaggioConsegne.GetNomeFileInfo(NomeFileFonte, FileSuXML, False, ListaMessaggi, TestoMessaggio) = True Then
                    If MainDB.PassaggioConsegne.Importa.LeggiFileInfo(FileSuXML, ListaMessaggi, TestoMessaggio) = True Then
                        ImportaSostituisciRecordEsistenti = MsgBoxResult.Yes
                    End If
                End If
            End If

            ' Reaching this branch means no file data has been read or written, and the function
            ' reports failure.
            If ImportaSostituisciRecordEsistenti = MsgBoxResult.Cancel Then
                AnomaliaTrovataInUscita = True
            Else
                Dim pNomeCartellaAllegatiFile As String = ""
                ' This is the shared folder where attachment files live. Attachments from a
                ' handover are copied into it later.
                Dim pNomeCartellaAllegatiGeCoRemoto As String = CartellaCondivisa_GetPercorso(False, pNomeCartellaAllegatiFile)
                Dim pCartellaEsportaAllegatiGeCoRemoto As String = ""
                If pDaPassaggioConsegne = True Then
                    ' The export folder of the handover is derived from the source file name.
                    ' Attachment paths stored in the imported rows are relative to it.
                    pCartellaEsportaAllegatiGeCoRemoto = PassaggioConsegne_GetCartellaEsportaGeCoFile(NomeFileFonte)
                    ' The check is made on the destination folder. If it is missing, the source
                    ' folder is cleared so the attachment copy step is skipped for every
                    ' attachment row.
                    If My.Computer.FileSystem.DirectoryExists(pNomeCartellaAllegatiGeCoRemoto) = False Then
                        pCartellaEsportaAllegatiGeCoRemoto = ""
                    End If
                End If

                InsertASeguire = True
                ' SoloControllo True means each INSERT is first checked for an existing row with
                ' the same Id, and is skipped if one is found.
                If ImportaSostituisciRecordEsistenti = MsgBoxResult.Yes Then
                    SoloControllo = False
                Else
                    SoloControllo = True
                End If

                Dim NumeroStatements As Double
                Dim lunInsertInto As Integer
                frmAttesa.Mostra("Preparazione operazione...", "")
                Dim myFile As New StreamReader(NomeFileFonte, Encoding)
                Dim line As String
                Dim pStatement As String
                Dim pStatementCorrente As String
                Dim pCampiDaAggiornare As String

                ' The first pass only counts statements so the progress bar gets its maximum. A
                ' statement spanning several lines counts once, because only its opening line
                ' starts with "insert into" (compared case-insensitively).
                line = myFile.ReadLine()
                NumeroStatements = 0
                Do While (Not line Is Nothing)
                    If line.ToLower.StartsWith("insert into") = True Then
                        NumeroStatements = NumeroStatements + 1
                    End If
                    line = myFile.ReadLine()
                Loop
                myFile.Close()

                ' The wait form only covers the counting pass. The progress form takes over for
                ' the real import.
                frmAttesa.Close()

                ' This is 11 characters, used to skip the keyword when extracting the table name.
                ' The case of the keyword in the file does not matter here.
                lunInsertInto = "Insert Into".Length
                'Inizializza controllo avanzamento operazione
                frmProgressoOperazione.Inizializza(True, 0, NumeroStatements, 50, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
                frmProgressoOperazione.Aggiorna(0, "Importazione dati", "Lettura dati....")

                ' The file is reopened because the counting pass consumed the first reader.
                myFile = New StreamReader(NomeFileFonte, Encoding)
                Try
                line = myFile.ReadLine()
                Dim pStatementIndex As Integer = 0
                Dim pDaAccorpare As Boolean
                ' Lines before the first INSERT are read and discarded. Every later line is
                ' absorbed into the statement that precedes it.
                Do While (Not line Is Nothing)
                    ' This flag is True when the inner loop has already read the next INSERT line.
                    ' The outer loop must then not call ReadLine again, or that statement would be
                    ' lost.
                    pDaAccorpare = False
                    If line.ToLower.StartsWith("insert into") = True Then
                        pStatement = line
                        ' Continuation lines are appended with CRLF until the next INSERT or the
                        ' end of file, so multi-line values are executed as one statement.
                        Do
                            line = myFile.ReadLine()
                            If line Is Nothing Then Exit Do
                            If line.ToLower.StartsWith("insert into") = True Then
                                pDaAccorpare = True
                                Exit Do
                            End If
                            pStatement = pStatement & vbCrLf & line
                        Loop


                        ' This counter advances for valid and invalid statements alike, so the
                        ' progress value reaches the total counted in the first pass.
                        pStatementIndex = pStatementIndex + 1

                        ' The first "(" is taken as the start of the column list. For "INSERT INTO
                        ' Tab (Id, Nome) VALUES (5, 'x')" it is at index 16, and Substring(11, 4)
                        ' gives " Tab", trimmed to "Tab".
                        pInsertIntoIndex = pStatement.IndexOf("(")
                        If pInsertIntoIndex = -1 Then
                            Dim NomeIcona As Image = My.Resources.Lvw_Warning16
                            pMessaggio = New CMessaggio(NomeIcona, pStatement, "", "", False)
                            pMessaggio.Gruppo = "Istruzioni non valide"
                            ListaMessaggi.Add(pMessaggio)
                        Else
                            pNomeTabella = pStatement.Substring(lunInsertInto, pInsertIntoIndex - 1 - lunInsertInto).Trim
                            Dim pValoriStatement As String = ") VALUES ("
                            ' The separator is matched case-sensitively with exactly these spaces.
                            ' A statement written as ")values(" is listed as invalid and not
                            ' executed.
                            pValoriIndex = pStatement.IndexOf(pValoriStatement)
                            If pValoriIndex = -1 Then
                                Dim NomeIcona As Image = My.Resources.Lvw_Warning16
                                pMessaggio = New CMessaggio(NomeIcona, pStatement, "", "", False)
                                pMessaggio.Gruppo = "Istruzioni non valide"
                                ListaMessaggi.Add(pMessaggio)
                            Else
                                Dim pIndiceCampoId As Integer
                                Dim pNumCampoId As Integer
                                ' The first value after "VALUES (" up to the next comma is read as
                                ' the row Id, so the script must list Id as the first column. In
                                ' the example above this yields "5".
                                pIndiceCampoId = pValoriIndex + pValoriStatement.Length
                                pNumCampoId = pStatement.IndexOf(",", pIndiceCampoId) - pIndiceCampoId
                                pCampoIdString = pStatement.Substring(pIndiceCampoId, pNumCampoId).Trim
                                ' The implicit String-to-Integer conversion accepts signed text,
                                ' so negative handover ids such as "-37" come through as -37.
                                pCampoId = pCampoIdString

                                ' A zero Id skips the statement without adding a message to the
                                ' summary.
                                If pCampoId = 0 Then
                                    stateError = True
                                    'POSSIBILE SOLO IN CASO DI CANCELLAZIONE
                                Else
                                    stateError = False
                                    ' In replace mode, the existing row with the same Id is
                                    ' deleted first so the INSERT cannot collide with it. If the
                                    ' DELETE fails, the error is logged and the INSERT is skipped,
                                    ' but the import is not marked as failed.
                                    If SoloControllo = False Then
                                        statement.Clear()
                                        pCampiDaAggiornare = "DELETE FROM " & pNomeTabella & " WHERE Id = " & pCampoId
                                        statement.PermettiForzaturaInserimentoInLogDB = False
                                        statement.Stmt = pCampiDaAggiornare
                                        If MainDB.ExecuteSqlNow(Nothing, statement, -1, Nothing, False) <> MITDataError.miteOK Then
                                            Dim NomeIcona As Image = My.Resources.Lvw_Errore16
                                            pMessaggio = New CMessaggio(NomeIcona, pCampiDaAggiornare, "", "", False)
                                            pMessaggio.Gruppo = "Errori SQL"
                                            ListaMessaggi.Add(pMessaggio)
                                            stateError = True
                                        End If
                                    End If
                                End If
                                ' In keep mode, a non-empty result from LeggiDaSql is treated as
                                ' the row already existing, and the INSERT is silently skipped.
                                If stateError = False Then
                                    stateError = False
                                    If SoloControllo = True Then
                                        pStatementCorrente = "SELECT * FROM " & pNomeTabella & " WHERE Id = " & pCampoId
                                        'SELEZIONE E VERIFICA
                                        stateError = (MainDB.LeggiDaSql(pStatementCorrente, True) <> "")
                                    End If

                                    If stateError Then
                                        'RECORD GIA' ESISTENTE E NON SOVRASCRIVIBILE
                                    Else
                                        'RECORD NON ESISTENTE O SOVRASCRIVIBILE
                                        statement.Clear()

                                        ' A trailing double semicolon is cut off before execution,
                                        ' so "...);;" becomes "...)". A single trailing semicolon
                                        ' is left in place.
                                        If pStatement.EndsWith(";;") Then
                                            pStatement = pStatement.Substring(0, pStatement.Length - 2)
                                        End If

                                        statement.Stmt = pStatement
                                        ' A failed INSERT marks the import as failed, but reading
                                        ' continues so that every failing statement appears in the
                                        ' summary.
                                        If MainDB.ExecuteSqlNow(Nothing, statement, -1, Nothing, True) <> MITDataError.miteOK Then
                                            AnomaliaTrovataInUscita = True
                                            Dim NomeIcona As Image = My.Resources.Lvw_Errore16
                                            pMessaggio = New CMessaggio(NomeIcona, pStatement, "", "", False)
                                            pMessaggio.Gruppo = "Errori SQL"
                                            ListaMessaggi.Add(pMessaggio)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    frmProgressoOperazione.Aggiorna(pStatementIndex, "", "")
                    ' When the inner loop stopped on an INSERT line, that line is already in
                    ' "line" and becomes the next statement.
                    If pDaAccorpare = False Then
                        line = myFile.ReadLine()
                    End If
                Loop
                Finally
                    ' The reader is closed even if the Id conversion or a database call throws.
                    myFile.Close()
                End Try
                frmProgressoOperazione.Termina()
                'GESTIONE COLLEGAMENTI
                If pDaPassaggioConsegne Then
                    ' A handover with insert errors is rolled back by deleting every row with a
                    ' negative Id from each prototype table. Negative ids mark rows that came from
                    ' the handover file.
                    If AnomaliaTrovataInUscita Then
                        For Each pPrototipo As CPerElement In MainDB.ListaPrototipi
                            pCampiDaAggiornare = "Delete from " & pPrototipo.NomeTabella & " Where id < 0"
                            MainDB.EseguiSql(pCampiDaAggiornare, "", True, True, False, Nothing, Nothing, False, "")
                        Next
                        Dim NomeIcona As Image = My.Resources.Lvw_Errore16
                        pMessaggio = New CMessaggio(NomeIcona, "L'operazione è stata annullata, nessun dato è stato importato in archivio", "", "", False)
                        pMessaggio.Gruppo = "Errori SQL"
                        ListaMessaggi.Add(pMessaggio)
                        ' After this rollback, the final error message omits the advice to restore
                        ' a backup.
                        InsertASeguire = False
                    Else
                        InsertASeguire = True
                        ' The global collections are reloaded so that later lookups, such as the
                        ' equivalence search, see the rows just inserted.
                        For Each pColl As KeyValuePair(Of String, CPerCollection) In MainDB.CollezioniGlobali
                            pColl.Value.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                        Next
                        ' Imported buildings are recognised by a negative licence id. They are set
                        ' active and not ceded before their licence reference is replaced.
                        pCampiDaAggiornare = "update condomini set Attivo  = " & MainDB.SqlString("S")
                        pCampiDaAggiornare = pCampiDaAggiornare & ", Ceduto  = " & MainDB.SqlString("N")
                        pCampiDaAggiornare = pCampiDaAggiornare & " where Id_Anagrafica_Licenza < 0"
                        If MainDB.EseguiSql(pCampiDaAggiornare, "", True, True, False, Nothing, Nothing, True, "") <> MITDataError.miteOK Then
                            AnomaliaTrovataInUscita = True
                            Dim NomeIcona As Image = My.Resources.Lvw_Errore16
                            pMessaggio = New CMessaggio(NomeIcona, pCampiDaAggiornare, "Aggiornamento stato condomini importati", "", False)
                            LOG_AggiungiMessaggio(ListaMessaggi, pMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                        Else
                            ' These two ids replace the negative placeholders that the handover
                            ' left in licence and administrator reference fields.
                            Dim IdAmministratoreCaricato As Integer = MainDB.PassaggioConsegne.Importa.LinkAmministratore.Id
                            Dim IdAnagraficaStudio As Integer = MainInstaller.AnagraficaStudio.Id

                            Dim pListaCampiAggiornati As New List(Of CPassaggioConsegne_CampoModificato)
                            ' Each recorded field pointing to AnagraficaLicenze is updated in its
                            ' table, setting every negative value to the local studio id. The
                            ' first failure stops the loop and the later phases.
                            Dim pListaRecords = MainDB.PassaggioConsegne.Importa.CampiModificati.TrovaCampi(0, "AnagraficaLicenze", 0, "")
                            For Each pCampo In pListaRecords
                                pCampiDaAggiornare = "update " & pCampo.TabellaElemento & " set " & pCampo.Campo & " = " & IdAnagraficaStudio
                                pCampiDaAggiornare = pCampiDaAggiornare & " where " & pCampo.Campo & " < 0"
                                If MainDB.EseguiSql(pCampiDaAggiornare, "", True, True, False, Nothing, Nothing, True, "") <> MITDataError.miteOK Then
                                    AnomaliaTrovataInUscita = True
                                    Dim NomeIcona As Image = My.Resources.Lvw_Errore16
                                    pMessaggio = New CMessaggio(NomeIcona, pCampiDaAggiornare, "Aggiornamento ID licenza", "", False)
                                    LOG_AggiungiMessaggio(ListaMessaggi, pMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                                    Exit For
                                Else
                                    ' Fields handled here are collected and removed from the
                                    ' pending list before remapping, so the generic remapping
                                    ' cannot overwrite them.
                                    pListaCampiAggiornati.Add(pCampo)
                                End If
                            Next

                            If AnomaliaTrovataInUscita = False Then
                                ' Administrator reference fields are handled in the same way as
                                ' licence fields, but receive the id of the loaded administrator.
                                pListaRecords = MainDB.PassaggioConsegne.Importa.CampiModificati.TrovaCampi(0, "AnagraficaAmministratori", 0, "")
                                For Each pCampo In pListaRecords
                                    pCampiDaAggiornare = "update " & pCampo.TabellaElemento & " set " & pCampo.Campo & " = " & IdAmministratoreCaricato
                                    pCampiDaAggiornare = pCampiDaAggiornare & " where " & pCampo.Campo & " < 0"
                                    If MainDB.EseguiSql(pCampiDaAggiornare, "", True, True, False, Nothing, Nothing, True, "") <> MITDataError.miteOK Then
                                        AnomaliaTrovataInUscita = True
                                        Dim NomeIcona As Image = My.Resources.Lvw_Errore16
                                        pMessaggio = New CMessaggio(NomeIcona, pCampiDaAggiornare, "Aggiornamento ID amministratore", "", False)
                                        LOG_AggiungiMessaggio(ListaMessaggi, pMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                                        Exit For
                                    Else
                                        pListaCampiAggiornati.Add(pCampo)
                                    End If
                                Next

                                Dim pCollection As CPerCollection, pCollectionDaAnalizzrare As CPerCollection
                                Dim pObject As CPerElement, pObjectDaAnalizzare As CPerElement
                                Dim pObjectEquivalente As CPerElement
                                Dim pAnagraficaEquivalente As CAnagrafica
                                Dim pDescrizioneAvanzamentoTabella As String
                                Dim indexDaAnalizzare As Integer, nElemeniDaAnalizzare As Integer
                                Dim indexTotaleTabella As Integer
                                Dim nTotaleTaballe As Integer = MainDB.ListaPrototipi.Count
                                If AnomaliaTrovataInUscita = False Then
                                    ' A new progress object is used because the second phase
                                    ' reinitialises it once per table, with its own maximum.
                                    frmProgressoOperazione = New CProgressoOperazione

                                    For Each pCampo In pListaCampiAggiornati
                                        MainDB.PassaggioConsegne.Importa.CampiModificati.Remove(pCampo.Identificativo)
                                    Next
                                    indexTotaleTabella = 0
                                    ' In the first remapping pass, each prototype's table is
                                    ' scanned for imported rows (id < 0), looking for an existing
                                    ' record equivalent to each one. Nothing is renumbered in this
                                    ' pass.
                                    For Each pObject In MainDB.ListaPrototipi
                                        indexTotaleTabella = indexTotaleTabella + 1
                                        ' The label reads for example "3/12 - " followed by the
                                        ' table description, where 3 is the position of this table
                                        ' among the prototypes.
                                        pDescrizioneAvanzamentoTabella = indexTotaleTabella & "/" & nTotaleTaballe & " - " & pObject.DescrizioneTabella
                                        pCollectionDaAnalizzrare = New CPerCollection(pObject.GetType, Nothing, Nothing)
                                        pCollectionDaAnalizzrare.ListaCondizioni.AggiungiFiltro("", "id", " < ", "0", "", True, " AND ", "", "", Nothing, Nothing)
                                        pCollectionDaAnalizzrare.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                                        nElemeniDaAnalizzare = pCollectionDaAnalizzrare.Count


                                        frmProgressoOperazione.Inizializza(False, 0, nElemeniDaAnalizzare, 3, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
                                        frmProgressoOperazione.Aggiorna(0, pDescrizioneAvanzamentoTabella, "")
                                        indexDaAnalizzare = 0
                                        For Each pObjectDaAnalizzare In pCollectionDaAnalizzrare
                                            indexDaAnalizzare = indexDaAnalizzare + 1
                                            frmProgressoOperazione.Aggiorna(indexDaAnalizzare, pDescrizioneAvanzamentoTabella, "Verifica elementi equivalenti " & indexDaAnalizzare & "/" & nElemeniDaAnalizzare)

                                            ' Attachment rows of a handover have their file copied
                                            ' from the export folder to the shared folder, keeping
                                            ' the same relative path and overwriting any existing
                                            ' file. A copy error is logged and does not stop the
                                            ' import.
                                            If pDaPassaggioConsegne AndAlso TypeOf pObject Is CAllegato AndAlso pCartellaEsportaAllegatiGeCoRemoto <> "" Then
                                                Dim ep As CAllegato = pObjectDaAnalizzare
                                                Dim pAllegatoFileEsportato As String = pCartellaEsportaAllegatiGeCoRemoto & ep.Percorso
                                                If My.Computer.FileSystem.FileExists(pAllegatoFileEsportato) Then
                                                    Try
                                                        My.Computer.FileSystem.CopyFile(pAllegatoFileEsportato, pNomeCartellaAllegatiGeCoRemoto & ep.Percorso, True)
                                                    Catch ex As Exception
                                                        Dim NomeIcona As Image = My.Resources.Lvw_Errore16
                                                        pMessaggio = New CMessaggio(NomeIcona, ex.Message, "Importazione allegati", "", False)
                                                        LOG_AggiungiMessaggio(ListaMessaggi, pMessaggio, 999, StringSplitOptions.RemoveEmptyEntries, -1)
                                                    End Try
                                                End If
                                            End If

                                            pObjectEquivalente = Nothing
                                            ' When several equivalents exist, only the first is
                                            ' used.
                                            pCollection = pObjectDaAnalizzare.GetElementiEquivalenti(True)
                                            If pCollection.Count > 0 Then
                                                pObjectEquivalente = pCollection.Item(0)
                                            End If

                                            If pObjectEquivalente IsNot Nothing Then
                                                ' Recorded reference fields that point to this
                                                ' imported element get the equivalent's id. The
                                                ' later rewrite then links them to the existing
                                                ' record instead of a new one. Math.Abs is used
                                                ' because the records store the id without its sign.
                                                pListaRecords = MainDB.PassaggioConsegne.Importa.CampiModificati.TrovaCampi(Math.Abs(pObjectDaAnalizzare.Id), pObject.NomeTabella, 0, "")
                                                For Each pCampo In pListaRecords
                                                    pCampo.IdEquivalente = pObjectEquivalente.Id
                                                Next
                                                Dim ChiaveEquivalenzaTrovata As String
                                                ' The key marks this imported element as already
                                                ' represented, so the renumbering pass gives it no
                                                ' new id. The Contains check keeps the key list free
                                                ' of duplicates.
                                                ChiaveEquivalenzaTrovata = MainDB.PassaggioConsegne.Importa.GetChiaveEquivalenzaTrovata(Math.Abs(pObjectDaAnalizzare.Id), pObjectDaAnalizzare.NomeTabella)
                                                If MainDB.PassaggioConsegne.Importa.EquivalenzeTrovate.Contains(ChiaveEquivalenzaTrovata) = False Then
                                                    ' Under a debugger, one specific key pauses
                                                    ' execution here.
                                                    If MainController.IsDebugging() AndAlso ChiaveEquivalenzaTrovata = "400_Indirizzi" Then
                                                        Stop
                                                    End If
                                                    MainDB.PassaggioConsegne.Importa.EquivalenzeTrovate.Add(ChiaveEquivalenzaTrovata)
                                                End If
                                            End If
                                        Next
                                    Next


                                    ' The second pass gives each imported row without an
                                    ' equivalent a positive id, then rewrites every recorded
                                    ' reference to the imported row.
                                    indexTotaleTabella = 0
                                    Dim pObjectFiglio As CIdOggetto
                                    For Each pObjectDaAnalizzare In MainDB.ListaPrototipi
                                        indexTotaleTabella = indexTotaleTabella + 1
                                        ' These Stop statements only pause a debugging session on
                                        ' the two registry and address prototype families.
                                        If MainController.IsDebugging() Then
                                            If TypeOf pObjectDaAnalizzare Is CAnagrafica OrElse TypeOf pObjectDaAnalizzare Is CAnagraficaBase Then Stop
                                        End If
                                        If MainController.IsDebugging() Then
                                            If TypeOf pObjectDaAnalizzare Is CIndirizzo OrElse TypeOf pObjectDaAnalizzare Is CIndirizzoBase Then Stop
                                        End If

                                        ' Only the ids are loaded, aliased as id_oggetto, into
                                        ' lightweight CIdOggetto items, so no full element has to
                                        ' be built per row.
                                        pCollectionDaAnalizzrare = New CPerCollection(GetType(CIdOggetto), Nothing, Nothing)
                                        pStatement = "Select id as id_oggetto from " & pObjectDaAnalizzare.NomeTabella & " where id <0"

                                        pCollectionDaAnalizzrare.CaricaDaQuery(pStatement, False, MainDB, GetType(CIdOggetto), "", True)
                                        nElemeniDaAnalizzare = pCollectionDaAnalizzrare.Count
                                        indexDaAnalizzare = 0

                                        pDescrizioneAvanzamentoTabella = indexTotaleTabella & "/" & nTotaleTaballe & " - " & pObjectDaAnalizzare.DescrizioneTabella
                                        frmProgressoOperazione.Inizializza(False, 0, nElemeniDaAnalizzare, 3, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
                                        frmProgressoOperazione.Aggiorna(0, pDescrizioneAvanzamentoTabella, "")
                                        If pCollectionDaAnalizzrare.Count > 0 Then
                                            For Each pObjectFiglio In pCollectionDaAnalizzrare
                                                indexDaAnalizzare = indexDaAnalizzare + 1
                                                frmProgressoOperazione.Aggiorna(indexDaAnalizzare, pDescrizioneAvanzamentoTabella, "Elaborazione elemento " & indexDaAnalizzare & "/" & nElemeniDaAnalizzare)

                                                ' Each imported element is renumbered and relinked
                                                ' inside its own transaction, which is committed
                                                ' before the next element.
                                                Dim IdTransazione As Integer = MainDB.IniziaTransazione(Nothing)
                                                Dim pNuovoId As Integer
                                                pNuovoId = 0

                                                ' Elements with an equivalent keep their negative id
                                                ' and pNuovoId stays 0. The bulk delete after the
                                                ' loop removes them.
                                                If MainDB.PassaggioConsegne.Importa.EquivalenzeTrovate.Contains(MainDB.PassaggioConsegne.Importa.GetChiaveEquivalenzaTrovata(Math.Abs(pObjectFiglio.Id_Oggetto), pObjectDaAnalizzare.NomeTabella)) = False Then
                                                    ' The new id is the sequence's current value plus
                                                    ' one. For example, with currval 120, the row -37
                                                    ' becomes 121, and the sequence row with id 0 is
                                                    ' then set to 121.
                                                    pNuovoId = MainDB.GetCurrValFromSequence(pObjectDaAnalizzare.NomeSequence) + 1
                                                    pCampiDaAggiornare = "Update " & pObjectDaAnalizzare.NomeTabella & " set id = " & pNuovoId
                                                    pCampiDaAggiornare = pCampiDaAggiornare & " Where id = " & pObjectFiglio.Id_Oggetto

                                                    ' Any failure sets ElementoTrovato, which stops both
                                                    ' loops, marks the import as failed and later
                                                    ' terminates the program.
                                                    If MainDB.EseguiSql(pCampiDaAggiornare, "", True, True, False, Nothing, Nothing, True, "") <> MITDataError.miteOK Then ElementoTrovato = True

                                                    pCampiDaAggiornare = "Update " & pObjectDaAnalizzare.NomeSequence & " set currval = " & pNuovoId & " where id = 0"
                                                    If MainDB.EseguiSql(pCampiDaAggiornare, "", True, True, False, Nothing, Nothing, True, "") <> MITDataError.miteOK Then ElementoTrovato = True
                                                    ' Recorded fields stored inside this element's own
                                                    ' row learn the row's new id. Their WHERE clause
                                                    ' then targets 121 instead of the old -37.
                                                    pListaRecords = MainDB.PassaggioConsegne.Importa.CampiModificati.TrovaCampi(0, "", Math.Abs(pObjectFiglio.Id_Oggetto), pObjectDaAnalizzare.NomeTabella)
                                                    For Each pCampo In pListaRecords
                                                        pCampo.NuovoIdElemento = pNuovoId
                                                    Next
                                                End If

                                                pListaCampiAggiornati = New List(Of CPassaggioConsegne_CampoModificato)
                                                ' These are the recorded fields whose value points
                                                ' to this element. Each one receives either the
                                                ' equivalent's id or the new id.
                                                pListaRecords = MainDB.PassaggioConsegne.Importa.CampiModificati.TrovaCampi(Math.Abs(pObjectFiglio.Id_Oggetto), pObjectDaAnalizzare.NomeTabella, 0, "")
                                                For Each pCampo In pListaRecords
                                                    pCampiDaAggiornare = "Update " & pCampo.TabellaElemento & " set " & pCampo.Campo & " = "
                                                    Dim IdDaUsare As Integer
                                                    If pCampo.IdEquivalente <> 0 Then
                                                        IdDaUsare = pCampo.IdEquivalente
                                                    Else
                                                        IdDaUsare = pNuovoId
                                                    End If
                                                    ' Textual link fields store the id together with the
                                                    ' prototype's class name, for example
                                                    ' "121-CAnagrafica", quoted as an SQL string.
                                                    If pCampo.IsLinkerTestuale = True Then
                                                        pCampiDaAggiornare = pCampiDaAggiornare & MainDB.SqlString(IdDaUsare & "-" & pObjectDaAnalizzare.GetType.Name)
                                                    Else
                                                        pCampiDaAggiornare = pCampiDaAggiornare & IdDaUsare
                                                    End If
                                                    ' For attachments, id_elemento is kept equal to
                                                    ' id_oggetto. Addresses and contacts need no extra
                                                    ' column, and on other tables an id_oggetto
                                                    ' reference only raises a warning box when
                                                    ' IsPCDorrezo is true.
                                                    If pCampo.TabellaElemento.ToLower = "allegati" Then
                                                        If pCampo.Campo.ToLower = "id_oggetto" Then
                                                            pCampiDaAggiornare = pCampiDaAggiornare & ", id_elemento = " & IdDaUsare
                                                        End If
                                                    ElseIf pCampo.TabellaElemento.ToLower = "indirizzi" OrElse pCampo.TabellaElemento.ToLower = "recapiti" Then
                                                    ElseIf pCampo.Campo.ToLower = "id_oggetto" AndAlso MainController.IsPCDorrezo() Then
                                                        MSMsgBox("Classe " & pObjectDaAnalizzare.GetType.Name & " - campo id_oggetto non gestito", "", vbExclamation, Nothing)
                                                    End If
                                                    pCampiDaAggiornare = pCampiDaAggiornare & " where id = "
                                                    ' The owning row is addressed by its new id if it
                                                    ' was already renumbered. Otherwise its original id
                                                    ' is negated, so an IdElemento of 37 gives "where id
                                                    ' = -37".
                                                    If pCampo.NuovoIdElemento <> 0 Then
                                                        pCampiDaAggiornare = pCampiDaAggiornare & pCampo.NuovoIdElemento
                                                    Else
                                                        pCampiDaAggiornare = pCampiDaAggiornare & -pCampo.IdElemento
                                                    End If

                                                    If MainDB.EseguiSql(pCampiDaAggiornare, "", True, True, False, Nothing, Nothing, True, "") <> MITDataError.miteOK Then ElementoTrovato = True
                                                    pListaCampiAggiornati.Add(pCampo)
                                                Next
                                                ' Processed records are removed after the loop, so
                                                ' no later table rewrites the same field again.
                                                For Each pCampo In pListaCampiAggiornati
                                                    MainDB.PassaggioConsegne.Importa.CampiModificati.Remove(pCampo.Identificativo)
                                                Next

                                                ' A failed commit, or any transaction still pending
                                                ' afterwards, counts as a fatal error for the whole
                                                ' import.
                                                If MainDB.ConfermaTransazione(IdTransazione) <> MITDataError.miteOK Then
                                                    ElementoTrovato = True
                                                End If
                                                If MainController.DB_EsistonoTransazioniInSospeso(Nothing) Then
                                                    ElementoTrovato = True
                                                End If
                                                If ElementoTrovato Then Exit For
                                                ' A registry entry that just got a new id is
                                                ' reloaded and saved with UtenteOnline cleared.
                                                If pNuovoId <> 0 AndAlso TypeOf pObjectDaAnalizzare Is CAnagrafica Then
                                                    pAnagraficaEquivalente = MainDB.CaricaOggettoDaCampoNumerico(GetType(CAnagrafica), "id", pNuovoId, True)
                                                    If AssignedAndSet(pAnagraficaEquivalente) = True Then
                                                        pAnagraficaEquivalente.UtenteOnline = ""
                                                        pAnagraficaEquivalente.Persisti(False, True, False, Nothing, False, True, True)
                                                    ElseIf MainController.IsDebugging() Then
                                                        Stop
                                                    End If
                                                End If
                                            Next
                                            ' Rows still negative at this point are the ones that
                                            ' had an equivalent. They are deleted because their
                                            ' references now point to the existing record.
                                            If ElementoTrovato Then Exit For
                                            pCampiDaAggiornare = "Delete from " & pObjectDaAnalizzare.NomeTabella & " Where id < 0"
                                            MainDB.EseguiSql(pCampiDaAggiornare, "", True, True, False, Nothing, Nothing, False, "")
                                        End If
                                    Next

                                    frmProgressoOperazione.Termina()
                                End If
                            End If
                        End If
                    End If

                    ' The temporary prefix is removed from master_guid on positive-id rows of
                    ' every prototype table. The function gets the prefix length plus one, so a
                    ' 4-character prefix yields 5. This step also runs after a handover rollback.
                    pCampiDaAggiornare = MainDB.PassaggioConsegne.GetPrefissoMastegGuid_Temp
                    Dim pNumCharToRemove As Integer = pCampiDaAggiornare.Length + 1

                    For Each pPrototipo As CPerElement In MainDB.ListaPrototipi
                        pStatement = "update " & pPrototipo.NomeTabella & " set master_guid = " & MainDB.SqlSubLeftString() & " (master_guid, " & pNumCharToRemove & ") Where id > 0 and master_guid like " & MainDB.SqlString(pCampiDaAggiornare & "%")
                        If MainDB.EseguiSql(pStatement, "", True, True, False, Nothing, Nothing, False, "") <> MITDataError.miteOK Then
                            Dim NomeIcona As Image = My.Resources.Lvw_Errore16
                            pMessaggio = New CMessaggio(NomeIcona, pStatement, "Rimozione dati temporanei", "", False)
                            ListaMessaggi.Add(pMessaggio)
                            AnomaliaTrovataInUscita = True
                        End If
                    Next
                End If
            End If

            ' A fatal remapping error always counts as a failed import, whatever happened before.
            If ElementoTrovato Then AnomaliaTrovataInUscita = True
            If AnomaliaTrovataInUscita = False Then
                Messaggio.Icona = My.Resources.Lvw_Ok16
            Else
                Messaggio.Icona = My.Resources.Lvw_Errore16
            End If

            ' The overall message goes into the summary list together with the per-statement
            ' messages, with an OK or error icon depending on the outcome.
            LOG_AggiungiMessaggio(ListaMessaggi, Messaggio, 100, StringSplitOptions.RemoveEmptyEntries, 0)

            If pDaPassaggioConsegne Then
                Dim pParam As CParametroSistema
                ' After a handover, this system parameter's date is set to yesterday, and it is
                ' saved only if that assignment changed its state.
                pParam = MainGestoreServizi().GetParametroCondominiAggiornatiFinoal

                pParam.ValoreData = Now.AddDays(-1)
                If pParam.State <> PerState.psNoModificato Then
                    pParam.Persisti(True, True, True, Nothing, False, True, True)
                End If
                ' Under a debugger, any reference records left unprocessed are shown before
                ' execution pauses.
                If MainDB.PassaggioConsegne.Importa.CampiModificati.Count > 0 AndAlso MainController.IsDebugging() Then
                    MainDB.PassaggioConsegne.Importa.CampiModificati.MostraCampi()
                    Stop
                End If
            End If
            Dim frmMessaggio As New frmMessaggio
            ' The summary window lists every collected message, grouped as set above, whatever the
            ' outcome.
            frmMessaggio.Carica(eTipoFrmMessaggio.RIEPILOGO, ListaMessaggi, "RIEPILOGO", "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)

            If AnomaliaTrovataInUscita Then
                Dim msg_anomalia_importazione As String = "Errore nell'importazione dei dati, operazione interrotta."
                ' The backup advice appears only when the archive may already have been modified.
                If InsertASeguire Then
                    msg_anomalia_importazione = msg_anomalia_importazione & vbCrLf & vbCrLf
                    msg_anomalia_importazione = msg_anomalia_importazione & "N.B. Potrebbe essere necessario ripristinare l'archivio utilizzando un file di backup creato prima di effettuare questa importazione di dati."
                End If
                If ElementoTrovato Then
                    msg_anomalia_importazione = msg_anomalia_importazione & vbCrLf & vbCrLf
                    msg_anomalia_importazione = msg_anomalia_importazione & "Il programma sarà chiuso automaticamente"
                End If
                MSMsgBox(msg_anomalia_importazione, Nothing, vbCritical, Nothing)
            Else
                ' A successful run also sets ElementoTrovato, so the restart notice is followed by
                ' termination of the program.
                ElementoTrovato = True
                pDatabaseInfo = "Per completare l'importazione dei dati è necessario riavviare il programma..."
                MSMsgBox(pDatabaseInfo, Nothing, vbInformation, Nothing)
            End If
            ' Either after success or after a fatal remapping error, installer execution is
            ' flagged as cancelled and the process ends here, before the function can return.
            If ElementoTrovato Then
                MainInstaller.EsecuzioneApplicazioneAnnullata = True
                End
            End If
        Else
            ' A cancelled file dialog makes the function return False without touching the
            ' archive.
            AnomaliaTrovataInUscita = True
        End If

        Return Not AnomaliaTrovataInUscita
    End Function


#End Region


End Module
