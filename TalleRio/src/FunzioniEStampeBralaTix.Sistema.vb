' Shared helpers for the condominium program: they toggle debug mode, trace the call stack, rename
' a distribution-rule flow code across many rules, warn about out-of-support Windows, turn
' launcher outcomes into messages, prepare named-pipe messages, wire a CSV import folder, and map
' PagoPA states to icons, text and allowed actions. The flow-code rename runs as one guided
' dialog: it picks the old code from a query, asks for the new one, lets the user pick rules, then
' saves them and shows a summary. The launcher helpers build on each other: the tree walk uses the
' message converter, which uses the text and icon builders. The PagoPA helpers share one enum, and
' the image list keys match the icon function's output for each listed state.
Imports MessaggiTrayGeco
Imports TMaxCommon

Partial Public Module FunzioniEStampeBralaTix

   ''' <summary>
   ''' The in-memory flag is set first, so the change applies to this session even when it is not
   ''' persisted. With pPersistente, the local "Debug/Abilita" parameter also gets the value. The
   ''' main form's debug menu is refreshed on both paths.
   ''' </summary>
   Public Sub SettaModalitàDebug(pValore As Boolean, pPersistente As Boolean)

      GlobParametriComuniProgramma.AbilitaDebug = pValore
      If pPersistente = True Then
         Dim iParam As CParametroSistema = MainInstaller().GetParametroLocale("Debug", "Abilita")
         iParam.ValoreBooleano = pValore
         ' Saving only when the state is no longer "not modified" avoids a write when the stored
         ' value already equals pValore.
         If iParam.State <> PerState.psNoModificato Then
            Call iParam.Persisti(True, True)
         End If
      End If
      MainController.MainForm().AggiornaMnuStatoDebug()
   End Sub

   ''' <summary>
   ''' Builds a text of the current call stack, one line per frame joined with CR/LF, each naming
   ''' the method and its declaring type. The first frame is this function itself, followed by its
   ''' callers outward.
   ''' </summary>
   Function RecuperaSequenzaChiamate() As String
      Dim rTesto As String = ""
      Dim st As StackTrace = New StackTrace()

      For Each sf As StackFrame In st.GetFrames()

         Dim mi As System.Reflection.MethodBase = sf.GetMethod()
         rTesto = Txt_ConcatenaStringa(rTesto, String.Format("Metodo: {0}, Classe: {1}", mi.Name, mi.DeclaringType.FullName), vbCrLf)
      Next
      Return rTesto
   End Function

   ''' <summary>
   ''' Renames a flow code interactively in several steps. The user picks one existing code, types a
   ''' new one, and then picks which rules carrying the old code to change. After a confirmation
   ''' each chosen rule is saved and a summary is shown. Only rules of active exercises of active,
   ''' non-ceded condominiums are considered, optionally narrowed by a code substring and by
   ''' pEsercizi.
   ''' </summary>
   Public Sub RegoleRipartizione_ModificaCodiceFlusso(pFormChiamante As Form,
                                                      Optional pCodiceFlusso As String = "",
                                                      Optional pEsercizi As CPerCollection = Nothing)
      Dim iRegola As CRegolaDiRipartizione
      Dim iScelta As CScelta
      Dim iCollRegoleDaTrovare As New CPerCollection(GetType(CScelta))

      ' Grouping by codice_flusso yields one row per distinct code. The aliases testo and Gruppo
      ' let CaricaDaQuery fill CScelta items, and every row gets the same group label.
      Dim iSQL As String
      iSQL = "Select RegoleDiRipartizione.codice_flusso as testo,"
      iSQL = iSQL & " 'Codici flusso disponibili' as Gruppo"
      iSQL = iSQL & " From RegoleDiRipartizione, "
      iSQL = iSQL & " esercizi,"
      iSQL = iSQL & " condomini"
      iSQL = iSQL & " where (RegoleDiRipartizione.codice_flusso is not null)"
      iSQL = iSQL & " and (RegoleDiRipartizione.id_esercizio = esercizi.id)"
      iSQL = iSQL & " and (esercizi.id_condominio = condomini.id)"
      iSQL = iSQL & " and (esercizi.attivo = 'S')"
      iSQL = iSQL & " and (condomini.attivo = 'S')"
      iSQL = iSQL & " and (condomini.ceduto = 'N')"
      ' The substring match ignores case because both the column (through the database lower
      ' function) and the typed text are lowercased. The % wildcards on both sides make "abc"
      ' match a stored "XABCY".
      If pCodiceFlusso <> "" Then
         iSQL = iSQL & " and (" & MainDB.SqlLower & " (RegoleDiRipartizione.codice_flusso) Like " & MainDB.SqlString("%" & pCodiceFlusso.ToLower & "%") & ")"
      End If
      ' Restricts the search to rules of the given exercises, using their Id values as the IN
      ' list.
      If COLL_IsNotEmpty(pEsercizi) Then
         iSQL = iSQL & " and (RegoleDiRipartizione.id_esercizio in (" & pEsercizi.ListaValoriSeparati("Id") & "))"
      End If
      iSQL = iSQL & " group by RegoleDiRipartizione.codice_flusso"
      iSQL = iSQL & " order by RegoleDiRipartizione.codice_flusso"
      iCollRegoleDaTrovare.CaricaDaQuery(iSQL, , MainDB, GetType(CScelta))

      ' With no matching code the user is warned; cancelling the choice instead just returns with
      ' nothing changed.
      If iCollRegoleDaTrovare.Count > 0 Then
         iCollRegoleDaTrovare.StatoDiRicerca = True
         iCollRegoleDaTrovare.MultiSelezione = False
         iCollRegoleDaTrovare.TipoScelta = eTipoSceltaCollection.Regole_CambioCodiceFlusso_VecchioCodice
         iScelta = iCollRegoleDaTrovare.SceglineUno(pFormChiamante, , , , , pFormChiamante)
         If Not iScelta Is Nothing Then
            Dim iVecchioCodiceFlusso As String = iScelta.Testo
            ' InputBox returns an empty string both on Cancel and on blank input, and either one
            ' ends the procedure without changes.
            Dim iNuovoCodiceFlusso As String = InputBox("Nuovo codice flusso", "Vecchio codice flusso: " & iVecchioCodiceFlusso)
            If iNuovoCodiceFlusso <> "" Then
               Dim iColl As New CPerCollection(GetType(CRegolaDiRipartizione))
               ' The second search matches the chosen code exactly but case-insensitively. It
               ' repeats the exercise filter and the active/non-ceded conditions of the first
               ' query, so the rules offered come from the same scope as the code list.
               iColl.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(codice_flusso)", " = ", MainDB.SqlString(iVecchioCodiceFlusso.ToLower))
               If COLL_IsNotEmpty(pEsercizi) Then
                  iColl.ListaCondizioni.AggiungiFiltro("", "id_esercizio", " in ", "(" & pEsercizi.ListaValoriSeparati("Id") & ")")
               End If
               ' Filters whose value is another table's column act as join conditions, linking
               ' each rule to its exercise and each exercise to its condominium.
               iColl.ListaCondizioni.AggiungiFiltro("esercizi", "id", " = ", "regolediripartizione.id_esercizio")
               iColl.ListaCondizioni.AggiungiFiltro("esercizi", "attivo", " = ", "'S'")
               iColl.ListaCondizioni.AggiungiFiltro("condomini", "id", " = ", "esercizi.id_condominio")
               iColl.ListaCondizioni.AggiungiFiltro("condomini", "attivo", " = ", "'S'")
               iColl.ListaCondizioni.AggiungiFiltro("condomini", "ceduto", " = ", "'N'")

               ' The sort gives the order of the multi-selection list: condominium position and
               ' name, then the most recent exercise first, then the rule name.
               iColl.ListaOrdinamenti.Add("condomini.posizione")
               iColl.ListaOrdinamenti.Add("condomini.nome")
               iColl.ListaOrdinamenti.Add("esercizi.data_inizio desc")
               iColl.ListaOrdinamenti.Add("esercizi.nome")
               iColl.ListaOrdinamenti.Add("regolediripartizione.nome")
               iColl.Carica()

               ' The choice collection is rebuilt. Each rule becomes a choice whose group is the
               ' condominium name plus the exercise's extended name and whose text is the rule
               ' name. LinkOggetto keeps the rule so each selected choice can be mapped back to
               ' it.
               iCollRegoleDaTrovare = New CPerCollection(GetType(CScelta))
               For Each iRegola In iColl
                  iScelta = iCollRegoleDaTrovare.AggiungiNuovo()
                  iScelta.Gruppo = iRegola.LinkEsercizio.LinkCondominio.Nome & " - " & iRegola.LinkEsercizio.NomeEsteso
                  iScelta.Testo = iRegola.Nome
                  iScelta.LinkOggetto = iRegola
               Next
               iCollRegoleDaTrovare.StatoDiRicerca = True
               iCollRegoleDaTrovare.MultiSelezione = True
               iCollRegoleDaTrovare.TipoScelta = eTipoSceltaCollection.Regole_CambioCodiceFlusso_DaAggiornare
               Dim iSelezione As CPerCollection = iCollRegoleDaTrovare.SceglineMolti(pFormChiamante, , My.Forms.frmMain, , pFormChiamante, pFormChiamante)
               If COLL_IsNotEmpty(iSelezione) Then
                  Dim iMsg As String = "Si desidera modificare " & Txt_SingolarePlurale(iSelezione.Count, "regola", "regole") & " aggiornando il codice flusso"
                  iMsg = iMsg & " da """ & iVecchioCodiceFlusso & """ a """ & iNuovoCodiceFlusso & """?"
                  ' Only a Yes answer performs updates; No leaves every rule untouched.
                  If MSMsgBox(iMsg, , vbQuestion + vbYesNo) = vbYes Then
                     Dim iListaMsg As New List(Of CMessaggio)
                     Dim iNumOk As Integer = 0
                     Dim iNumKo As Integer = 0
                     ' The wait form stays open during the loop and shows the condominium/exercise
                     ' group of the rule being processed.
                     Dim iFormAttesa As New frmAttesa
                     iFormAttesa.Mostra("", "Aggiornamento codice flusso in corso...")
                     Dim iMsgPerLog As CMessaggio
                     For Each iScelta In iSelezione
                        iRegola = iScelta.LinkOggetto
                        iFormAttesa.Mostra(iScelta.Gruppo, "Aggiornamento codice flusso in corso...")
                        iRegola.CodiceFlusso = iNuovoCodiceFlusso
                        ' A rule is saved only if assigning the code changed its state. A rule
                        ' left unmodified counts neither as ok nor as error, so the totals can add
                        ' up to fewer than the selection. For example, with 5 selected, 1
                        ' unchanged and 1 failing save, the summary shows 3 ok and 1 error.
                        If iRegola.State <> PerState.psNoModificato Then
                           If iRegola.Persisti(True, True) <> eTMaxEsito.eTME_OK Then
                              ' Each failed save logs the rule name under its condominium/exercise
                              ' group, so the summary shows exactly which rules were not updated.
                              iMsgPerLog = New CMessaggio(My.Resources.Lvw_Errore16, "Errore aggiornamento regola " & iRegola.Nome,
                                                          iScelta.Gruppo)
                              LOG_AggiungiMessaggio(iListaMsg, iMsgPerLog)
                              iNumKo += 1
                           Else
                              iNumOk += 1
                           End If
                        End If
                     Next
                     iFormAttesa.Close()
                     iFormAttesa = Nothing
                     ' The ok count is always added to the "Riepilogo" group, even when it is
                     ' zero; the error count is added only when at least one save failed.
                     iMsgPerLog = New CMessaggio(My.Resources.Lvw_Info16, "Regole aggiornate correttamente: " & iNumOk,
                                                 "Riepilogo", "", False)
                     LOG_AggiungiMessaggio(iListaMsg, iMsgPerLog,
                                           , , 0)
                     If iNumKo > 0 Then
                        iMsgPerLog = New CMessaggio(My.Resources.Lvw_Errore16, "Regole con errori: " & iNumKo, "Riepilogo", "", False)
                        LOG_AggiungiMessaggio(iListaMsg, iMsgPerLog, , , 1)
                     End If

                     Dim iFrmMessaggio As New frmMessaggio()
                     ' The header repeats the old and new codes so the summary is
                     ' self-explanatory; Exit Sub then ends the procedure.
                     iFrmMessaggio.Carica(0, iListaMsg, "RIEPILOGO", "REGOLE DI RIPARTIZIONE",
                                          "Aggiornamento codice flusso (da """ & iVecchioCodiceFlusso & """ a """ & iNuovoCodiceFlusso & """)")
                     Exit Sub
                  End If
               End If
            End If
         End If
      Else
         MSMsgBox("Nessuna regola trovata con questo ""codice flusso""", , vbExclamation)
      End If

   End Sub

   ''' <summary>
   ''' Pairs an OS name fragment with its end-of-support date; passing Nothing leaves the date at
   ''' its default, which the caller reads as "no end date".
   ''' </summary>
   Public Function CheckWindowVersion_CreaDato(pNomeSO As String, pDataFineSupporto As Date) As CheckWindowsVersionStruct
      Dim iItem As New CheckWindowsVersionStruct()
      iItem.Nome = pNomeSO
      iItem.DataFineSupporto = pDataFineSupporto
      Return iItem
   End Function

   ''' <summary>
   ''' Returns False only when the running OS has passed its end-of-support date and the user does
   ''' not answer Yes to the warning; in every other case it returns True. It also sets
   ''' MainController.IsWin11 when the OS description contains the Windows 11 name.
   ''' </summary>
   Public Function CheckWindowVersion() As Boolean
      Dim rOK As Boolean

      ' Entries are matched as lowercase substrings of the full OS description. The variants with
      ' and without the ® and ™ marks cover both ways the system may spell the name. The loop
      ' stops only when a warning is shown, so matching entries without an expired date do not end
      ' the scan.
      Dim iLista As New List(Of CheckWindowsVersionStruct)
      iLista.Add(CheckWindowVersion_CreaDato("Microsoft Windows XP", New Date(2014, 4, 8)))
      iLista.Add(CheckWindowVersion_CreaDato("Microsoft Windows Vista", New Date(2017, 4, 10)))
      iLista.Add(CheckWindowVersion_CreaDato("Microsoft® Windows Vista™", New Date(2017, 4, 10)))
      iLista.Add(CheckWindowVersion_CreaDato("Microsoft Windows 7", New Date(2020, 1, 14)))
      iLista.Add(CheckWindowVersion_CreaDato("Microsoft Windows 8", New Date(2023, 1, 10)))
      iLista.Add(CheckWindowVersion_CreaDato("Microsoft Windows 10", New Date(2025, 10, 14)))
      Dim iWin11 As String = "Microsoft Windows 11"
      ' Nothing sets a Date to its default value, so the check below skips the warning for Windows
      ' 11.
      iLista.Add(CheckWindowVersion_CreaDato(iWin11, Nothing))
      iLista.Add(CheckWindowVersion_CreaDato("Microsoft Windows Server 2008", New Date(2020, 1, 14)))
      iLista.Add(CheckWindowVersion_CreaDato("Microsoft® Windows Server® 2008", New Date(2020, 1, 14)))
      iLista.Add(CheckWindowVersion_CreaDato("Microsoft Windows Server 2012", New Date(2023, 10, 10)))

      ' If reading OS information fails, GetOSFullName returns "n.d.". That text matches no entry,
      ' so the function returns True.
      Dim iStr As String = GetOSFullName.ToLower
      For Each iItem As CheckWindowsVersionStruct In iLista
         If iStr.Contains(iItem.Nome.ToLower) Then
            If iItem.Nome = iWin11 Then
               MainController.IsWin11 = True
            End If
            If iItem.DataFineSupporto <> Nothing Then
               ' The comparison is strict: on the end date itself no warning appears, and it
               ' starts the next day.
               If iItem.DataFineSupporto < Today.Date Then
                  ' The message quotes the whole lowercased description, including version and
                  ' platform, and formats the end date in Italian style.
                  rOK = MSMsgBox("Su questo PC è installato " & iStr & "." & vbCrLf &
                                 "Il supporto per questo sistema operativo è terminato il " & FormattaData(iItem.DataFineSupporto, eTipoFormatoData.eTFD_Italiano) & vbCrLf & vbCrLf &
                                 "Non si garantisce il corretto funzionamento di " & MainInstaller().Applicazione_GetNome() & " dopo questa data (si consiglia di aggiornare il sistema operativo ad una versione attualmente supportata)" & vbCrLf & vbCrLf &
                                 "Premere ""SI"" per dichiarare di aver letto e compreso questo avviso e per continuare con l'uso del programma",
                                 , vbQuestion + vbYesNo) = vbYes
                  Return rOK
               End If
            End If
         End If
      Next

      Return True
   End Function

   ''' <summary>
   ''' Joins OS name, version and platform with " - ". Any exception while reading them yields
   ''' "n.d." instead.
   ''' </summary>
   Public Function GetOSFullName() As String
      Dim rStr As String = ""

      Try
         rStr = My.Computer.Info.OSFullName & " - " & My.Computer.Info.OSVersion & " - " & My.Computer.Info.OSPlatform
      Catch ex As Exception
         rStr = "n.d."
      End Try
      Return rStr
   End Function

   ''' <summary>
   ''' When an error code is present it is placed in parentheses before the description, joined with
   ''' " - ", giving a text of the form "(code) - description".
   ''' </summary>
   Public Function Launcher_GetTestoEsito(ByRef pEsito As CEsitoOperazione) As String
      Dim rTesto As String

      If pEsito.codiceErrore <> TipoErroreEnum.Nessuno Then
         rTesto = "(" & pEsito.codiceErrore & ")"
      End If
      rTesto = Txt_ConcatenaStringa(rTesto, pEsito.descrizione, " - ")
      Return rTesto
   End Function

   ''' <summary>
   ''' Reports one launcher outcome either into pLog, when a list is given, or as a message box. A
   ''' Nothing outcome becomes a critical "no response" text naming the launcher. An ok outcome is
   ''' dropped entirely when pLoggaSoloSeErrore is set. Warnings and other states keep the
   ''' information style.
   ''' </summary>
   Public Sub Launcher_MostraEsitoGlobale_Old(ByRef pEsito As CEsitoOperazione,
                                              Optional pTitolo As String = "",
                                              Optional ByRef pLog As List(Of CMessaggio) = Nothing,
                                              Optional pGruppoLog As String = "",
                                              Optional pLoggaSoloSeErrore As Boolean = True)
      Dim iTipoMsg As MsgBoxStyle = vbInformation
      Dim iTesto As String = ""
      If pEsito Is Nothing Then
         iTipoMsg = vbCritical
         iTesto = "Nessuna risposta da " & gConfigurazioneVersione.File.NomeLauncher
      Else
         iTesto = Launcher_GetTestoEsito(pEsito)
         If pEsito.IsErrore Then
            iTipoMsg = vbCritical
         ElseIf pEsito.IsOk Then
            If pLoggaSoloSeErrore Then
               Exit Sub
            End If
         End If
      End If
      If Not pLog Is Nothing Then
         ' A Nothing outcome gets the error icon directly, because the icon lookup reads the
         ' outcome's state.
         Dim iMsg As New CMessaggio(If(pEsito Is Nothing, My.Resources.Lvw_Errore16, Launcher_GetIconaDaEsito(pEsito)), iTesto, pGruppoLog)
         pLog.Add(iMsg)
      Else
         MSMsgBox(iTesto, , iTipoMsg, pTitolo)
      End If
   End Sub

   ''' <summary>
   ''' Walks an outcome tree depth-first. Each node is logged unless it is ok and pIgnoraOK is set,
   ''' and then its sub-outcomes are processed the same way. So errors nested under an ok parent are
   ''' still logged: an ok parent with one failing child logs only the child.
   ''' </summary>
   Public Sub Launcher_GestisciEsiti(ByRef pEsito As CEsitoOperazione,
                                     ByRef pLog As List(Of CMessaggio),
                                     pGruppoLog As String, Optional pIgnoraOK As Boolean = True)
      Dim iMsg As CMessaggio

      If pIgnoraOK = False OrElse Not pEsito.IsOk Then
         ' pIgnoraOK is passed as pLoggaSoloSeErrore, so the converter applies the same rule and
         ' always returns a message on this path.
         iMsg = Launcher_EsitoToCMessaggio(pEsito, pGruppoLog, pIgnoraOK)
         LOG_AggiungiMessaggio(pLog, iMsg)
      End If
      For Each iEsito As CEsitoOperazione In pEsito.listaSottoEsiti
         Launcher_GestisciEsiti(iEsito, pLog, pGruppoLog, pIgnoraOK)
      Next
   End Sub

   ''' <summary>
   ''' Returns Nothing for an ok outcome when pLoggaSoloSeErrore is set. Otherwise it returns a
   ''' message with the state's icon, the text from Launcher_GetTestoEsito, the given log group and
   ''' the optional linked object.
   ''' </summary>
   Public Function Launcher_EsitoToCMessaggio(ByRef pEsito As CEsitoOperazione, Optional pGruppoLog As String = "",
                                              Optional pLoggaSoloSeErrore As Boolean = True,
                                              Optional pOggetto As CPerElement = Nothing) As CMessaggio
      Dim rMsg As CMessaggio

      If pEsito.IsOk AndAlso pLoggaSoloSeErrore Then
         rMsg = Nothing
      Else
         Dim iTesto As String = Launcher_GetTestoEsito(pEsito)
         rMsg = New CMessaggio(Launcher_GetIconaDaEsito(pEsito), iTesto, pGruppoLog)
         rMsg.Oggetto = pOggetto
      End If
      Return rMsg
   End Function

   ''' <summary>
   ''' Warning, Errore and Ok map to their list icons; any other state yields Nothing, so the
   ''' message then has no icon.
   ''' </summary>
   Public Function Launcher_GetIconaDaEsito(ByRef pEsito As CEsitoOperazione) As Image
      Dim rImg As Image

      If pEsito.esito = EsitoOperazioneEnum.Warning Then
         rImg = My.Resources.Lvw_Warning16
      ElseIf pEsito.esito = EsitoOperazioneEnum.Errore Then
         rImg = My.Resources.Lvw_Errore16
      ElseIf pEsito.esito = EsitoOperazioneEnum.Ok Then
         rImg = My.Resources.Lvw_Ok16
      Else
         rImg = Nothing
      End If
      Return rImg
   End Function

   ''' <summary>
   ''' Creates a named-pipe message of type T with its parameterless constructor and fills the
   ''' common fields. The studio's client code is the user, its online control code the password,
   ''' and the services manager decides the test-environment flag. Callers then add request-specific
   ''' data.
   ''' </summary>
   Public Function Launcher_InizializzaMessaggio(Of T As {New, CMessaggioNamedPipesBase})() As T
      Dim rMsg As New T
      rMsg.Utente = MainInstaller().AnagraficaStudio.CodiceCliente
      rMsg.Password = MainInstaller().AnagraficaStudio.CodiceControlloOnline
      rMsg.UsaAmbienteTest = MainGestoreServizi.ServerTest
      Return rMsg
   End Function

   ''' <summary>
   ''' While debugging the answer is always True; otherwise the current workstation's licence
   ''' decides, through PuòUsareQuestaFunzione with argument 0.
   ''' </summary>
   Public Function PuòImportareDaAltriSoftware() As Boolean
      Dim iOK As Boolean

      If MainController.IsDebugging Then
         iOK = True
      Else
         iOK = MainGestoreServizi.GetLicenzaGeCo().GetPostazioneAttuale().PuòUsareQuestaFunzione(0)
      End If
      Return iOK
   End Function

   ''' <summary>
   ''' Runs only when importing is permitted. It uses pCartella when given; otherwise it asks for a
   ''' folder through a browser titled with the importer's title. Cancelling the dialog does
   ''' nothing.
   ''' </summary>
   Public Sub ApriImportazioneCSVAvanzati(pGestoreImportaDati As FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati,
                                          Optional pCartella As String = "")
      If FunzioniEStampeBralaTix.PuòImportareDaAltriSoftware Then
         If pCartella <> "" Then
            FunzioniEStampeBralaTix.ApriImportazioneCSVAvanzati(pCartella, pGestoreImportaDati)
         Else
            Dim f As New FolderBrowserDialog()
            f.Description = pGestoreImportaDati.GetTitolo
            If f.ShowDialog = DialogResult.OK Then
               FunzioniEStampeBralaTix.ApriImportazioneCSVAvanzati(f.SelectedPath, pGestoreImportaDati)
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Each fixed file name found in the folder is assigned to the matching importer property; a
   ''' missing file leaves that property as it was. RichiamaModifica is called even when the folder
   ''' does not exist, with whatever files were set before.
   ''' </summary>
   Public Sub ApriImportazioneCSVAvanzati(pCartella As String, pGestoreImportaDati As FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati)
      If My.Computer.FileSystem.DirectoryExists(pCartella) Then
         ' Names are appended after a backslash, so folder X gives X\Condomini.csv.
         Dim iFile As String = pCartella & "\" & "Condomini.csv"
         If My.Computer.FileSystem.FileExists(iFile) Then
            pGestoreImportaDati.FileCondomini = iFile
         End If
         iFile = pCartella & "\" & "Nominativi.csv"
         If My.Computer.FileSystem.FileExists(iFile) Then
            pGestoreImportaDati.FileNominativi = iFile
         End If
         iFile = pCartella & "\" & "Ui.csv"
         If My.Computer.FileSystem.FileExists(iFile) Then
            pGestoreImportaDati.FileUI = iFile
         End If
         iFile = pCartella & "\" & "Esercizi.csv"
         If My.Computer.FileSystem.FileExists(iFile) Then
            pGestoreImportaDati.FileEsercizi = iFile
         End If
         iFile = pCartella & "\" & "Tabelle_millesimali.csv"
         If My.Computer.FileSystem.FileExists(iFile) Then
            pGestoreImportaDati.FileMillesimi = iFile
         End If
         iFile = pCartella & "\" & "Piano_dei_conti.csv"
         If My.Computer.FileSystem.FileExists(iFile) Then
            pGestoreImportaDati.FilePianoDeiConti = iFile
         End If
      End If

      pGestoreImportaDati.RichiamaModifica()

   End Sub

   ''' <summary>
   ''' As written this always grants the premium features.
   ''' </summary>
   Public Function AbilitaCondominiPremium() As Boolean
      Return True
   End Function

   ''' <summary>
   ''' Adds one image per listed state, keyed "k" plus the enum's numeric value; for example, a
   ''' state whose value is 3 has key "k3". Lists can look up a row's icon by building the same key.
   ''' Sconosciuta is not added.
   ''' </summary>
   Public Sub PagoPA_CaricaImageList(pImageList As ImageList)
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Inviata, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Inviata))
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_InvioInCorso, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_InvioInCorso))
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pubblicata, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pubblicata))
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_NonValida, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_NonValida))
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pagata, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pagata))
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_DaVersareOspite, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_DaVersareOspite))
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_DaVersareEnte, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_DaVersareEnte))
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_InVersamento, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_InVersamento))
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Versata, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Versata))
      pImageList.Images.Add("k" & eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Eliminata, PagoPA_GetIconaStato(eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Eliminata))
   End Sub

   ''' <summary>
   ''' Relies on the enum's numeric order: every state declared with a value lower than Pagata can
   ''' be deleted, and Pagata and higher cannot.
   ''' </summary>
   Public Function PagoPA_PuòEssereCancellata(pStato As eFlussoTelematicoStatoDisposizionePagoPA) As Boolean
      Return pStato < eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pagata
   End Function

   ''' <summary>
   ''' Only a published notice, one available for payment, can be printed.
   ''' </summary>
   Public Function PagoPA_PuòEssereStampata(pStato As eFlussoTelematicoStatoDisposizionePagoPA) As Boolean
      Return pStato = eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pubblicata
   End Function

   ''' <summary>
   ''' Eliminata, Versata and NonValida are final states; every other value, including unlisted
   ''' ones, may still change.
   ''' </summary>
   Public Function PagoPA_PuòCambiareStato(pStato As eFlussoTelematicoStatoDisposizionePagoPA) As Boolean
      Dim rOK As Boolean
      If pStato = eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Eliminata Then
         rOK = False
      ElseIf pStato = eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Versata Then
         rOK = False
      ElseIf pStato = eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_NonValida Then
         rOK = False
      Else
         rOK = True
      End If
      Return rOK
   End Function

   ''' <summary>
   ''' The three paid states share one icon. An unlisted value halts in the debugger during
   ''' debugging and otherwise yields no image.
   ''' </summary>
   Public Function PagoPA_GetIconaStato(pStato As eFlussoTelematicoStatoDisposizionePagoPA) As Image
      Dim rImm As Image

      Select Case pStato
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_Sconosciuta
            rImm = Nothing
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Inviata
            rImm = My.Resources.Lvw_Attesa16
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_InvioInCorso
            rImm = My.Resources.Lvw_Attesa1_16
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pubblicata
            rImm = My.Resources.Info1_16
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_NonValida
            rImm = My.Resources.Lvw_Errore16
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pagata
            rImm = My.Resources.OkBlu16
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_DaVersareOspite
            rImm = My.Resources.OkBlu16
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_DaVersareEnte
            rImm = My.Resources.OkBlu16
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_InVersamento
            rImm = My.Resources.Movimento16
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Versata
            rImm = My.Resources.Lvw_OkParziale16
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Eliminata
            rImm = My.Resources.Elimina16
         Case Else
            If MainController.IsDebugging Then
               Stop
            End If
            rImm = Nothing
      End Select
      Return rImm
   End Function

   ''' <summary>
   ''' Returns the user-facing text for a state. With pIncludiCodiceStato the numeric code is put
   ''' first in parentheses, so Eliminata gives "(n) Cancellato" where n is its value. An unlisted
   ''' value returns Nothing early, skipping the prefix, while Sconosciuta returns "n.d." with the
   ''' prefix.
   ''' </summary>
   Public Function PagoPA_GetTestoStato(pStato As eFlussoTelematicoStatoDisposizionePagoPA,
                                        Optional pIncludiCodiceStato As Boolean = True) As String
      Dim rTesto As String = ""

      Select Case pStato
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_Sconosciuta
            rTesto = "n.d."
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Inviata
            rTesto = "In attesa di essere elaborato"
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_InvioInCorso
            rTesto = "In elaborazione"
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pubblicata
            rTesto = "Disponibile per il pagamento"
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_NonValida
            rTesto = "Non valido"
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Pagata
            rTesto = "Pagato, in attesa di versamento sul c/c condominiale"
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_DaVersareOspite
            rTesto = "Pagato, in attesa di versamento sul c/c condominiale"
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_DaVersareEnte
            rTesto = "Pagato, in attesa di versamento sul c/c condominiale"
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_InVersamento
            rTesto = "In corso di versamento sul conto del condomino"
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Versata
            rTesto = "Versato sul conto del condomino"
         Case eFlussoTelematicoStatoDisposizionePagoPA.eFT_Disp_PagoPA_Eliminata
            rTesto = "Cancellato"
         Case Else
            If MainController.IsDebugging Then
               Stop
            End If
            Return Nothing
      End Select
      If rTesto <> "" Then
         If pIncludiCodiceStato Then
            rTesto = "(" & pStato & ") " & rTesto
         End If
      End If
      Return rTesto
   End Function

End Module
