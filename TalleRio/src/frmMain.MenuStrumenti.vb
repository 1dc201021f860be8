' Runs the main form's tools-menu commands. These cover file imports of condominiums, invoices and
' supplier utility flows; database structure and XML transfer tasks; agenda, licence and
' online-service settings; the withholding/F24 check before the 770 model; and online account
' synchronisation. Most handlers create a business object, sometimes load it, and open its editor
' through RichiamaModifica or RichiamaModificaModale, so the real work happens inside those
' classes. Every supplier invoice import uses the same sequence: set the supplier code, check
' requirements, import a file, and post entries with Contabilizza only if the import succeeded.
' Several handlers branch on MainController().IsDebugging to preselect folders or sample files,
' and AggiornaControlliLicenza refreshes licence-dependent controls after service data is
' downloaded.
Imports TalleRio.FunzioniGlobali
Imports System.IO
Imports TalleRio.FunzioniEStampeBralaTix
Imports TalleRio.FunzioneRelazioneC
Imports System.Xml
Imports TalleRio.FunzioniFrameWorkMS
Imports System.Diagnostics
Imports GecoEstensioneProc
Imports Amministratore


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Besides being a menu item, its Text is quoted in the F24 verification message to tell the
    ''' user the menu path of the fiscal model check.
    ''' </summary>
    Friend WithEvents Modello770TelematicoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Its Text completes the menu path quoted in the F24 verification message, after mnuFiscali
    ''' and Modello770TelematicoToolStripMenuItem.
    ''' </summary>
    Friend WithEvents mnuVerificaCU770Telematico As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Declared WithEvents so that the Handles clause of mnuCSV_ImportaCondomini_Click can bind to
    ''' its Click event. The item is also passed to SelezionaAmministratore.
    ''' </summary>
    Friend WithEvents mnuCSV_ImportaCondomini As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Passed to DefaultPromemoria_MostraLista as well as handled, so the list is opened with
    ''' reference to this menu item.
    ''' </summary>
    Friend WithEvents mnuAgendaImpostazioniScadenze As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Target of PerformClick from cmdGeCoonline_InviaRicevi, so the toolbar button and the menu
    ''' share one synchronisation path.
    ''' </summary>
    Friend WithEvents mnuGecoonline_InviaRicevi As System.Windows.Forms.ToolStripMenuItem

#Region "FROM_PARTIAL"
    ''' <summary>
    ''' Importazione da altri software
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuCSV_ImportaCondomini_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCSV_ImportaCondomini.Click

        ' Returns before any dialog opens when PuòImportareDaAltriSoftware is False, so the user
        ' is asked for neither a file nor an administrator.
        If Not PuòImportareDaAltriSoftware() Then
            Exit Sub
        End If

        ' In debugging the dialog starts in a fixed project folder; otherwise it starts in the
        ' user's documents folder from GetCartellaMyDocument.
        If MainController().IsDebugging Then
            Me.dlgOpen.InitialDirectory = "C:\Progetti\Documenti\Tracciati Importazione"
        Else
            Me.dlgOpen.InitialDirectory = GetCartellaMyDocument()
        End If
        Me.dlgOpen.Title = "Selezionare il file con i condomini"
        Me.dlgOpen.Filter = "File CSV|*.csv|Tutti i files|*.*"
        Me.dlgOpen.DefaultExt = ".csv"
        ' dlgOpen is shared with the invoice import handler, so the file name is cleared and the
        ' title, filter and multiselect are reset each time. This keeps one handler's earlier
        ' settings from carrying over.
        Me.dlgOpen.FileName = ""
        Me.dlgOpen.Multiselect = False
        If Me.dlgOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim sFileName As String = Me.dlgOpen.FileName
            ' The administrator is chosen after the file. CSV_ImportaCondomini runs only if
            ' AssignedAndSet accepts the returned object; otherwise nothing is imported.
            Dim ris As Object = SelezionaAmministratore(Me, mnuCSV_ImportaCondomini, eTipoSceltaCollection.NonDefinito, Nothing)
            If AssignedAndSet(ris) Then
                CSV_ImportaCondomini(sFileName, ris, True)
            End If
        End If

    End Sub
    Private Sub mnuCSV_ImportaFatture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCSV_ImportaFatture.Click

        If Not PuòImportareDaAltriSoftware() Then
            Exit Sub
        End If

        If MainController().IsDebugging Then
            Me.dlgOpen.InitialDirectory = "C:\Progetti\Documenti\Tracciati Importazione"
        Else
            Me.dlgOpen.InitialDirectory = GetCartellaMyDocument()
        End If
        Me.dlgOpen.Title = "Selezionare il file con le fatture"
        Me.dlgOpen.Filter = "File CSV|*.csv|Tutti i files|*.*"
        Me.dlgOpen.DefaultExt = ".csv"
        Me.dlgOpen.FileName = ""
        Me.dlgOpen.Multiselect = False
        Dim NomeFile As String
        If Me.dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
            NomeFile = Me.dlgOpen.FileName
            ' Unlike the condominium import, no administrator is chosen here; the chosen path goes
            ' straight to CSV_ImportaFatture with both flags set to True.
            CSV_ImportaFatture(NomeFile, True, True)
        End If

    End Sub

    Private Sub mnuFix_PannelloControllo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFix_PannelloControllo.Click

        Dim f As New frmFix
        f.Show()

    End Sub

    Private Sub mnuFixStruttura_TutteLeClassi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFixStruttura_TutteLeClassi.Click

        ' Only a Yes answer starts EseguiAggiornamentoDb; any other result falls through the
        ' Select without action.
        Select Case MsgBoxAggiornaStrutturaDB()
            Case MsgBoxResult.Yes
                MainInstaller.EseguiAggiornamentoDb(Nothing, True)
        End Select

    End Sub

    Private Sub mnuDB_EsportaXML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDB_EsportaXML.Click

        ' Creates the XML for logical data transfer; the Nothing and True arguments are passed
        ' unchanged to MainElaboratoreDati.
        MainElaboratoreDati.CreaXML_PerTrasferimentoLogicoDati(Nothing, True)

    End Sub

    Private Sub mnuDB_ImportaXML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDB_ImportaXML.Click

        ' Only users whose link reports IsAdmin can import; everyone else gets an exclamation
        ' message and nothing is read. Clones are checked with mode
        ' TipoControlloCloni.GUID_E_PRIMARY.
        If MainController.LinkUtenteCorrente.IsAdmin Then
            MainElaboratoreDati.ImportaSingoloFileXml("", TipoControlloCloni.GUID_E_PRIMARY, "")
        Else
            MSMsgBox("Operazione disponibile solo per l'utente con permessi di ""Amministratore di sistema""", Me, MsgBoxStyle.Exclamation, Nothing)
        End If

    End Sub

    Private Sub mnuUtenti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUtenti.Click

        MostraUtenti()

    End Sub

    Private Sub mnuGruppi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGruppi.Click

        MostraGruppi()

    End Sub

    Private Sub mnuAgenda_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAgenda.Click

        MostraAgenda()

    End Sub

    Private Sub mnuArxivar_Impostazioni_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArxivar_Impostazioni.Click

        ' Loads the settings with immediate child loading before opening the modal editor, so the
        ' editor starts from freshly loaded values.
        MainArxivar().Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
        MainArxivar().RichiamaModificaModale(Me, Nothing)

    End Sub

    Private Sub mnuFlussoFattureGenerico_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFlussoFattureGenerico.Click

        ' Generic single-supplier flow. Contabilizza runs only when both VerificaRequisitiFlusso
        ' and ImportaFile return True, so a failed check or import posts nothing.
        Dim flusso As New CFlussoFatture
        flusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.SingoloFornitore
        If flusso.VerificaRequisitiFlusso() Then
            If flusso.ImportaFile(Me, "") Then
                flusso.Contabilizza()
            End If
        End If

    End Sub

    Private Sub mnuAgenda_ImpostazioniUtente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAgenda_ImpostazioniUtente.Click

        ' The reminder timer is reapplied only when the modal edit returns True; a cancelled edit
        ' keeps the current timer settings.
        If MainAgenda.ImpostazioniUtente.RichiamaModificaModale(Nothing, Nothing) Then
            MainAgenda.ApplicaImpostazioniPromemoriaTimer()
        End If

    End Sub

    Sub AggiornaStatoGestoreAgenda()

    End Sub
    Private Sub lblPromemoriaAgenda_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPromemoriaAgenda.Click

        ' Clicking the reminder label searches again for expired reminders instead of showing only
        ' what was last found.
        MainAgenda.CercaPromemoriaScaduti()

    End Sub

    Private Sub mnuAgendaImpostazioniScadenze_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAgendaImpostazioniScadenze.Click

        MainAgenda.DefaultPromemoria_MostraLista(False, Me, mnuAgendaImpostazioniScadenze, True)

    End Sub

    Private Sub mnuCertificazioneRitenutaAcconto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCertificazioneRitenutaAcconto.Click

        Dim Certificazione As New CRitenuteOperate
        ' Defaults the fiscal year to the year before the current one, the year normally
        ' certified.
        Certificazione.AnnoFiscale = DateAndTime.Today.Year - 1
        ' A new, empty CCondominio is added to the Condomini collection before the editor opens.
        Certificazione.Condomini.AggiungiNuovo(New CCondominio, -1, Nothing, True, Nothing, True)

        Certificazione.RichiamaModifica(Me, Nothing)

    End Sub

    Private Sub mnuImportaENEL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImportaENEL.Click

        Dim flusso As New CFlussoFatture
        ' Same check, import and post sequence as the generic flow, using the ENEL supplier code.
        flusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ENEL
        If flusso.VerificaRequisitiFlusso() Then
            If flusso.ImportaFile(Me, "") Then
                flusso.Contabilizza()
            End If
        End If

    End Sub

    Private Sub mnuImpostazioniFlussiUtenze_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImpostazioniFlussiUtenze.Click

        Dim Impostazioni As New CFlussoFatture_ImpostazioniGlobali
        ' The clicked menu item (sender) is passed as the owner instead of the form.
        Impostazioni.RichiamaModifica(sender, Nothing)

    End Sub

    Private Sub mnuMultidialogo_ImportazioniProgramma_Click(sender As Object, e As EventArgs) Handles mnuMultidialogo_ImportazioniProgramma.Click

        ' Loads the program settings with immediate children first, then opens the non-modal
        ' editor on them.
        MainPostalizzazione.ImpostazioniProgramma.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
        MainPostalizzazione.ImpostazioniProgramma.RichiamaModifica(Me, Nothing)

    End Sub

    Private Sub mnuGecoonline_OpzioniProgramma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGecoonline_OpzioniProgramma.Click

        Me.MostraOpzioniGecoonline()

    End Sub

    Private Sub mnuGecoonline_Informazioni_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGecoonline_Informazioni.Click

        ' Shown modally, so the handler returns only after the information dialog closes.
        Dim f As New frmGecoonline_Informazioni
        f.ShowDialog()

    End Sub

    Private Sub mnuStatoServiziTalleRio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStatoServiziTalleRio.Click

        ' The log is emptied first so the status view lists only messages from this download.
        ' Controls are refreshed and the log shown only when ScaricaDatiOnline returns True.
        MainGestoreServizi.LOG.Clear()
        If MainGestoreServizi.ScaricaDatiOnline(True) Then
            AggiornaControlliLicenza()
            MainGestoreServizi.MostraLogStatoServizi(MainGestoreServizi.Servizi, Nothing, True)
        End If

    End Sub

    Sub AggiornaControlliLicenza()

        MainGestoreServizi.GetLicenzaGeCo.IsLicenzaDemo()

        ' Each call refreshes one licence-dependent area in turn: mailing menus, online backup
        ' label, services label, online state, additional services menu, IAF state and the window
        ' title.
        AggiornaStatoMenuPostalizzazione()
        AggiornaStatusStrip_LblBackupOnline(False)
        AggiornaStatoLblGestoreServizi()
        AggiornaStatoGecoonline()
        AggiornaStatoMenuServiziAggiuntivi()
        AggiornaStatoIAF()
        AggiornaTitoloFormMain()

        ' Smart card support entries are shown when the company code is 11, when debugging, or
        ' when the studio's client code is 2143. A missing Società skips only the first test.
        Dim mostraSmartCard As Boolean = False
        If MainGestoreServizi.Società IsNot Nothing Then
            mostraSmartCard = (MainGestoreServizi.Società.Codice = 11)
        End If
        mostraSmartCard = mostraSmartCard OrElse (MainController().IsDebugging OrElse (MainInstaller.AnagraficaStudio.CodiceCliente = 2143))

        mnuSmartSupportDylog_MenuAssistenza.Visible = mostraSmartCard
        mnuAssistenzaSep1.Visible = mostraSmartCard

        ' The product-menu smart support entry is hidden whatever the result above.
        mnuSmartSupportDylog_MenuProdotto.Visible = False

    End Sub

    Private Sub mnuGecoonline_Licenza_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGecoonline_Licenza.Click

        MainGestoreServizi.ApriFormLicenzaServizio("ONL")

    End Sub

    Private Sub mnuFiscali_GestisciF24_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFiscali_GestisciF24.Click

        Dim Messaggio As String

        ' The explanation is built in pieces with the application name inserted, and vbCrLf pairs
        ' separate paragraphs.
        Messaggio = "In caso alcune ritenute d'acconto siano state versate con modelli F24 **NON** fatti con il programma (ad esempio presentati dal precedente amministratore o generati manualmente"
        Messaggio &= " dal sito della banca senza averli generati / stampati con " & MainInstaller.Applicazione_GetNome() & "), prima di poter inviare il"
        Messaggio &= " modello 770 è necessario fornire alcune informazioni aggiuntive."
        Messaggio &= vbCrLf & vbCrLf

        Messaggio &= "N.B." & vbCrLf
        Messaggio &= "E' necessario effettuare questo controllo prima di inviare i modelli 770: le Certificazioni Uniche possono essere inviate anche senza effettuare la verifica dei modelli F24 (si"
        Messaggio &= " consiglia però di procedere con l'accoppiamento ritenute / modelli F24 già nel momento di invio delle C.U. così da arrivare all'invio del modello 770 con i dati già verificati)"
        Messaggio &= vbCrLf & vbCrLf

        Messaggio &= "Si desidera effettuare ora questa verifica?"
        If MSMsgBox(Messaggio, Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
            Dim scelta As String
            ' The prompt proposes the previous year, and a non-numeric answer ends the handler
            ' without a message. IsNumeric also accepts decimals, which CInt rounds to even on .5,
            ' so 2023.6 becomes 2024 and 2023.5 becomes 2024.
            scelta = InputBox("Anno fiscale da verificare per la generazione del modello 770", "Verifica fiscale", DateAndTime.Today.Year - 1)
            If IsNumeric(scelta) Then
                'qui lanceremo il processo di verifica ritenute senza F24 associato e poi tenteremo di associarli con gli F24 del tipo giusto

                Dim frm As New frmAttesa
                ' The wait form covers only the loading and filtering below and is closed before
                ' any question is asked.
                frm.Mostra("Verifica modelli F24: potrebbero volerci alcuni minuti...", "")

                'vediamo quali sono le ritenute non ancora associate e proviamo ad associarle
                Dim Ritenute As New CRitenutePagate
                Ritenute.AnnoFiscale = CInt(scelta)
                ' Details must be loaded, ordered by condominium, before GetDettagliSenzaF24 can
                ' pick the payments that have no F24 attached.
                Ritenute.GetDettagli(False, eTipoOrdinamento.eTO_Condominio)
                Dim Senza770 As CPerCollection = Ritenute.GetDettagliSenzaF24(True, True)
                frm.Close()

                ' An empty result skips all further questions and only reports that every
                ' withholding is already associated.
                If Senza770.Count > 0 Then
                    Messaggio = "Esistono alcuni pagamenti di ritenuta d'acconto non associati ai corrispondenti modelli F24, si desidera procedere con l'inserimento di queste informazioni mancanti?"
                    If MSMsgBox(Messaggio, Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
                        Messaggio = "Prima di effettuare questa operazione è necessario che siano stati corretti gli errori evidenziati dalla procedura di controllo dei modelli fiscali (menu"
                        Messaggio = Messaggio & " " & mnuFiscali.Text & " - " & Modello770TelematicoToolStripMenuItem.Text & " - " & mnuVerificaCU770Telematico.Text & ")." & vbCrLf & vbCrLf
                        Messaggio = Messaggio & "Si desidera procedere con l'operazione e si conferma che tutti gli errori evidenziati dalla procedura di verifica dei modelli fiscali sono stati corretti?"
                        ' DefaultButton2 makes No the default answer for confirming that the
                        ' fiscal model errors have been corrected.
                        If MSMsgBox(Messaggio, Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, Nothing) = MsgBoxResult.Yes Then
                            'si può proseguire con la creazione dei modelli F24
                            Dim crea770 As New CCreaF24Per770
                            ' crea770 gets the same CRitenutePagate, and with it the same fiscal
                            ' year. Each unassociated detail is then added to its selection.
                            crea770.LinkRitenutePagate = Ritenute
                            For Each Ritenuta As CRitenutePagate_Dettaglio In Senza770
                                crea770.RitenuteSelezionate().AggiungiNuovo(Ritenuta, -1, Nothing, True, Nothing, True)
                            Next

                            Messaggio = "Le ritenute versate sono state selezionate: per procedere con l'associazione al modello F24 corrispondente, selezionare il tipo di modello che è stato presentato ed il criterio di"
                            Messaggio &= " di compilazione della sezione Erario (per ulteriori informazioni utilizzare i pulsanti con la ""i"" di ""Informazione"" posti a destra delle opzioni del modello F24 presenti nella schermata che si aprirà successivamente)"
                            MSMsgBox(Messaggio, Nothing, MsgBoxStyle.Information, Nothing)

                            ' The modal editor is where the user picks the F24 model type and the
                            ' Erario section criterion explained in the message above.
                            crea770.RichiamaModificaModale(Me, Nothing)
                        End If

                    End If
                Else
                    Messaggio = "Tutte le ritenute risultano associate ai corrispondenti modelli F24"
                    MSMsgBox(Messaggio, Nothing, MsgBoxStyle.Information, Nothing)
                End If
            End If
        End If

    End Sub

    Private Sub mnuImportaEON_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImportaEON.Click

        Dim flusso As New CFlussoFatture
        flusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.EON
        If flusso.VerificaRequisitiFlusso() Then
            ' In debugging a fixed sample CSV path is passed to ImportaFile; otherwise an empty
            ' string is passed.
            If flusso.ImportaFile(Me, IIf(MainController().IsDebugging, "C:\Progetti\Documenti\Tracciati Importazione\Eon\renlenix\Gestionali_Condomi_20150925-091312.csv", "")) Then
                flusso.Contabilizza()
            End If
        End If

    End Sub

    Private Sub mnuFreccia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFreccia.Click

        Dim flussoTelematico As New CFlussiTelematici
        ' Only the Freccia origin is added, and the search window starts six months before today.
        flussoTelematico.Origini.AggiungiNuovo(MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.Freccia), -1, Nothing, True, Nothing, True)

        flussoTelematico.DataInizio = Today.AddMonths(-6)
        flussoTelematico.RichiamaModifica(Nothing, Nothing)

    End Sub

    Private Sub mnuMisterDoc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMisterDoc.Click

        ' The ServerTest setting is copied from the services manager before frmMisterDoc is
        ' created, so both use the same server choice.
        MainGestoreMisterDoc.ServerTest = MainGestoreServizi.ServerTest
        Dim f As New frmMisterDoc
        ' Opened as an MDI child of the main form and shown non-modally.
        f.MdiParent = Me
        f.Show()

    End Sub

    Private Sub mnuImportaUnogas_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImportaUnogas.Click

        Dim flusso As New CFlussoFatture
        ' Same check, import and post sequence, using the UNOGAS supplier code.
        flusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.UNOGAS
        If flusso.VerificaRequisitiFlusso() Then
            If flusso.ImportaFile(Me, "") Then
                flusso.Contabilizza()
            End If
        End If

    End Sub

    Private Sub mnuEccezioni_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEccezioni.Click

        Dim Eccezioni As New CEccezioni
        Eccezioni.RichiamaModifica(Me, Nothing)

    End Sub

    Private Sub mnuImportaERRECI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImportaERRECI.Click

        Dim flusso As New CFlussoFatture
        ' Same sequence for ERRECI; in debugging a fixed test CSV path is passed to ImportaFile.
        flusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ERRECI
        If flusso.VerificaRequisitiFlusso() Then
            If flusso.ImportaFile(Me, IIf(MainController().IsDebugging, "C:\Progetti\Clienti\Zalsazo\Erreci\fatture_con_kw_test.csv", "")) Then
                flusso.Contabilizza()
            End If
        End If

    End Sub

    Private Sub mnuComuniStatiUfficiali_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuComuniStatiUfficiali.Click

        ' The list of municipality codes is looked for in the executable's folder. If it is
        ' missing, the warning shows the full path that was tried.
        Dim Nomefile As String = My.Application.Info.DirectoryPath & "\770_codici_comuni.txt"
        If My.Computer.FileSystem.FileExists(Nomefile) Then
            MSShell_ApriFile(Nomefile, AppWinStyle.NormalFocus)
        Else
            MSMsgBox("Impossibile trovare il file con la lista dei comuni (" & Nomefile & ")", Nothing, MsgBoxStyle.Exclamation, Nothing)
        End If

    End Sub

    Private Sub mnuBeniComuni_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBeniComuni.Click

        Dim Beni As New CBeniComuni
        Beni.RichiamaModifica(Nothing, Nothing)

    End Sub
    Private Sub mnuDatiMancanti_Click(sender As Object, e As EventArgs) Handles mnuDatiMancanti.Click

        Dim Dati As New CDatiMancanti
        Dati.RichiamaModifica(Nothing, Nothing)

    End Sub

    Sub ContablizizzaDP(ByRef pFatturaXML As XmlNode)

    End Sub

    Sub TestIndici()

        Dim ListaErrori As New List(Of CMessaggio)
        Dim Err As CMessaggio
        Dim Trovato As Boolean
        ' Virtual tables are skipped. For each real table the inner loop stops at the first index
        ' with the primary key option, and a warning message is recorded when none is found.
        For Each Tab As CPerElement In MainDB.ListaPrototipi
            If Not Tab.VirtualDB Then
                Trovato = False
                For Each Indice As CPerIndice In Tab.ElencoIndici
                    If Indice.Opzione = eIndexOptions.chiavePrimaria Then
                        Trovato = True
                        Exit For
                    End If
                Next
                If Not Trovato Then
                    Err = New CMessaggio(My.Resources.Lvw_Warning16, Tab.NomeTabella, "Chiave primaria non presente", "", False)
                    ListaErrori.Add(Err)
                End If
            End If
        Next
        ' The message list is loaded only when at least one table lacks a primary key; otherwise
        ' the check ends silently.
        If ListaErrori.Count > 0 Then
            Dim frm As New frmMessaggio
            frm.Carica(eTipoFrmMessaggio.ListaMessaggi, ListaErrori, "VERIFICA INDICI", "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End If

    End Sub
    Sub ResettaIndici()

        Dim Progresso As New CProgressoOperazione
        Const ITERAZIONE_DI_RESTRIZIONE As Integer = 1
        ' Progress runs from 0 to the number of prototypes, with the restriction iteration fixed
        ' at 1.
        Progresso.Inizializza(True, 0, MainDB.ListaPrototipi.Count, ITERAZIONE_DI_RESTRIZIONE, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
        Dim Iterazione As Integer = 0
        Dim schema As DataTable
        For Each Tab As CPerElement In MainDB.ListaPrototipi
            If Not Tab.VirtualDB Then
                ' Order matters: indexes are dropped in the database and the cached list is
                ' cleared before being rebuilt from the live schema, so the list is built from the
                ' database state after the drop.
                MainDB.DropTuttiGliIndici(Tab.NomeTabella)
                Tab.ElencoIndici = Nothing
                ' The restriction array filters the Indexes schema collection by table name in its
                ' third slot, leaving the other restrictions open.
                schema = MainDB.Connection.GetSchema("Indexes", {Nothing, Nothing, Tab.NomeTabella, Nothing})
                Tab.ElencoIndici.ControllaECostruisci(schema, Nothing, Nothing)
            End If
            ' The counter also advances for virtual tables, so progress reaches the prototype
            ' count exactly once the loop ends.
            Iterazione += 1
            Progresso.Aggiorna(Iterazione, "Aggiornamento indici", "Tabella " & Iterazione)
        Next
        Progresso.Termina()

    End Sub
    Sub FixDrataza()
    End Sub
    Private Sub cmdTest2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTest2.Click

        ' Does anything only when debugging; in other runs the button click has no effect.
        If MainController().IsDebugging Then
            Dim Registrazione As CRegistrazioneContabile
            Registrazione = MainDB.CaricaOggettoDaCampoNumerico(GetType(CRegistrazioneContabile), "id", 30701, True)
            AssignedAndSet(Registrazione)
        End If
    End Sub

    Private Sub cmdGeCoonline_InviaRicevi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGeCoonline_InviaRicevi.Click
        ' Delegates to the menu item's click handler rather than repeating the checks and
        ' synchronisation.
        mnuGecoonline_InviaRicevi.PerformClick()
    End Sub

    Private Sub mnuProdotto_Facebook_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProdotto_Facebook.Click

        ' The address comes from the version configuration file with the https scheme prefixed,
        ' and Process.Start opens it in the default browser.
        Process.Start("https://" & FunzioniGlobali.gConfigurazioneVersione.File.URL_Facebook)

    End Sub


    Private Sub mnuGecoonline_InviaRicevi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGecoonline_InviaRicevi.Click

        'questa parte è eseguita qui, perchò l'aggiornamento deve essere effettuato PRIMA di sbloccare l'utenza online
        MainGecoonline().ResettaInviaRicevi()
        'dobbiamo qui 'verificare' che NON ci siano più utenze online di condomini che non possono usare l'accesso online

        'NO: PUò AVERE UNITA' IMMOBILIARI  DEDICATE AL DEPOSITO SENZA AVER NOMINI IN CORSO
        If MainGecoonline.ImpostazioniProgramma.DisabilitaNominativiSenzaUI Then
            'NOTA CHE IL CONTROLLO (IN CONTRASTO CON QUANTO DETTO PRIMA) QUI si basa sull'utenza degli AMMINISTRATORI
            Dim ElencoAnag As CPerCollection = GetAnagraficheNonUsateInUI(True, True, MainGecoonline().ImpostazioniProgramma.DisabilitaNominativiSenzaUISenzaPercentualeBilancio)

            ' The disabling step runs only when the settings flag is on and
            ' GetAnagraficheNonUsateInUI returns a non-empty collection.
            If COLL_IsNotEmpty(ElencoAnag) Then
                Dim Titolo As String = "Errore nella disattivazione dell'accesso online"
                Dim Attesa As frmAttesa = Nothing
                ' A wait form appears only for more than 10 names: 11 names show it, 10 do not.
                If ElencoAnag.Count > 10 Then
                    Attesa = New frmAttesa
                    Attesa.Mostra("Verifica accesso online (nominativi)", "")
                End If

                Dim ElencoMsgErr As New List(Of CMessaggio)
                ' DisattivaAccessoOnline collects errors into ElencoMsgErr instead of stopping, so
                ' all names are processed before any report.
                DisattivaAccessoOnline(ElencoAnag, ElencoMsgErr, Titolo)

                ' The wait form is closed before the error list is loaded so it does not stay over
                ' the results.
                If Attesa IsNot Nothing Then
                    Attesa.Close()
                    Attesa = Nothing
                End If

                ' Errors are listed only if at least one name failed; otherwise the check gives no
                ' message.
                If ElencoMsgErr.Count > 0 Then
                    Dim frm As New frmMessaggio
                    frm.Carica(eTipoFrmMessaggio.ListaMessaggi, ElencoMsgErr, Me.Text, "Disattivazione nominativi non più presenti nelle U.I.", Titolo, "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
                End If

            End If
        End If

        'sincronizzazione effettiva
        MainGecoonline().SincronizzaGecoonline(True, Me, True, AddressOf MainGecoonline().DoInterrompiSincronizzazioneSito, Nothing)

    End Sub

    ''' <summary>
    ''' mostra un menu a scelta degli amministratori con accesso online attivo e poi apre la modifica nel caso ne venga scelto uno
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuGecoonline_AccountOnline_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGecoonline_AccountOnline.Click

        Dim AccountOnline As New CGecoonline_AnagraficheAbilitate
        AccountOnline.RichiamaModifica(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' simile a: CAmministratore.PulsanteAggiuntivo_Click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuGecoonline_EntraComeAmministratore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGecoonline_EntraComeAmministratore.Click

        ' Delayed child loading keeps the query light. Rows are joined to Anagrafica on
        ' id_anagrafica, and only records with Amministratore_Online equal to 'S' are kept.
        Dim Elenco As New CPerCollection(True, Me, MainDB)
        Elenco.CaricaElementi(GetType(CAmministratore), "Elenco amministratori", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        Elenco.ListaCondizioni.AggiungiFiltro("Anagrafica", "Id", " = ", "anagraficaamministratori.id_anagrafica", "", True, " AND ", "", "", Nothing, Nothing)
        Elenco.ListaCondizioni.AggiungiFiltro("Anagrafica", "Amministratore_Online", " = ", MainDB.SqlString("S"), "", True, " AND ", "", "", Nothing, Nothing)
        Elenco.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        Elenco.StatoDiRicerca = True

        Dim Amm As CAmministratore
        ' With exactly one enabled administrator the chooser is skipped. Zero or several open a
        ' selection form from CreaForm, owned by the first open form.
        If Elenco.Count = 1 Then
            Amm = Elenco.Item(0)
        Else
            Amm = MainController.CreaForm(Elenco, Nothing, Nothing, System.Windows.Forms.Application.OpenForms(0), Nothing, Me, Nothing, True, True, False)
        End If

        ' Login runs only if AssignedAndSet accepts the chosen administrator, so a cancelled
        ' choice logs nobody in.
        If AssignedAndSet(Amm) Then

            MainGecoonline.DoLogin(Amm.LinkAnagrafica, True)

        End If

    End Sub

    ''' <summary>
    ''' Ripulire completamente le informazioni relative al servizio TalleRio
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mnuResettaStatoServiziTalleRio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuResettaStatoServiziTalleRio.Click

        Dim ris As MsgBoxResult = MSMsgBox("Il programma annullerà tutte le personalizzazioni relative ai codici di abilitazione del servizi e cercherà di scaricare nuovamente" &
                                           " tutte le informazioni relative alla licenza d'uso del programma." & vbCrLf & vbCrLf &
                                           "Si desidera procedere con l'operazione?",
                                           Nothing, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Nothing)
        If ris = MsgBoxResult.Yes Then

            ' After ResetServizi the user is told that a restart is needed.
            MainGestoreServizi.ResetServizi()
            MSMsgBox("Operazione effettuata con successo: è necessario riavviare il programma per applicare le modifiche richieste...",
                                               Nothing, MsgBoxStyle.Information, Nothing)
            ' EsecuzioneApplicazioneAnnullata is set before MainForm.Close, so the flag is already
            ' in place while the main form closes.
            MainInstaller.EsecuzioneApplicazioneAnnullata = True
            MainController.MainForm.Close()

        End If

    End Sub

    Private Sub mnuSmartcard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSmartcard.Click

        Dim SmartCards As New CSmartCards
        SmartCards.RichiamaModifica(Nothing, Nothing)

    End Sub

    Private Sub mnuIAF_ImpostazioniGenerali_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuIAF_ImpostazioniGenerali.Click

        ' Opened non-modally, whereas the mailing invoice settings below use the modal editor.
        Dim Impostazioni As New CFattureTelematiche_ImpostazioniGlobali
        Impostazioni.RichiamaModifica(Me, Nothing)

    End Sub

    Private Sub mnuIAF_Multidialogo_Impostazioni_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuIAF_Multidialogo_Impostazioni.Click

        Dim Impostazioni As New CFattureTelematiche_Multidialogo_ImpostazioniGlobali
        Impostazioni.RichiamaModificaModale(Me, Nothing)

    End Sub

    Sub MostraOpzioniGecoonline()

        ' Loads the settings with immediate children before the modal editor, the same order as
        ' the mailing program settings.
        MainGecoonline().ImpostazioniProgramma.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
        MainGecoonline().ImpostazioniProgramma.RichiamaModificaModale(Me, Nothing)

    End Sub


    ''' <summary>
    ''' Wraps a single manager in a CGestoreFattureTelematiche collection and calls the IAF_Scarica
    ''' overload that takes a CPerCollection. When pGestore is Nothing, Nothing is passed on instead
    ''' of an empty collection.
    ''' </summary>
    Function IAF_Scarica(ByVal pGestore As CGestoreFattureTelematiche, Optional ByVal pIgnoraLogSeNessunDocumento As Boolean = False, Optional ByVal pVerificaServizio As Boolean = True) As Boolean

        Dim Elenco As CPerCollection = Nothing

        If pGestore IsNot Nothing Then
            Elenco = New CPerCollection(True, Me, MainDB)
            Elenco.CaricaElementi(GetType(CGestoreFattureTelematiche), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            Elenco.AggiungiNuovo(pGestore, -1, Nothing, True, Nothing, True)
        End If

        Return IAF_Scarica(Elenco, pIgnoraLogSeNessunDocumento, pVerificaServizio)

    End Function

#End Region
End Class
