' Handles main-window menu and button events that open licensed service forms, convert selected
' files, refresh debug settings and show fiscal summaries. Most handlers do little work themselves
' and pass it to shared objects such as MainGestoreServizi, MainGestoreFiscali and MainInstaller,
' often with a service code string. The file handlers reuse the form's dlgOpen dialog, so each one
' sets its own filter, title, file name and multiselect before showing it. Results and errors from
' a run are gathered in a List(Of CMessaggio) and shown together in one frmMessaggio window at the
' end. The fiscal representative combo writes its selection into the global
' gRappresentanteFiscaleDefault, and the debug menu items are brought back in line with
' GlobParametriComuniProgramma through AggiornaMnuStatoDebug.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.ServiceProcess
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Xml
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports iTextSharp.text.pdf
Imports MaxLab.GecoWebScraping
Imports Microsoft.Win32
Imports MSControls
Imports TMaxLab.GecoCodeRepairer
Imports TMaxLab.Tools
Imports TMaxLabCommon
Imports TMaxNP
Imports TMaxNP.tmlib
Imports Ude
Imports Dylog.Common
Imports Newtonsoft.Json.Linq

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so handlers can bind to it; cmdResidui sends its clicks here through
    ''' PerformClick.
    ''' </summary>
    Friend WithEvents mnuResidui As System.Windows.Forms.ToolStripMenuItem

#Region "Menù vari"

    Private Sub mnuBollettiniPostaliPremarcati_Click(sender As Object, e As EventArgs) Handles mnuBollettiniPostaliPremarcati.Click
        ' Opens the telematic flows window starting six months before today, with the premarked
        ' postal slip as its only origin.
        Dim frm As New CFlussiTelematici()
        frm.DataInizio = Today.AddMonths(-6)
        frm.Origini.AggiungiNuovo(MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.BollettinoPostalePremarcato))
        frm.RichiamaModifica()
    End Sub

    ''' <summary>
    ''' Lets the user pick one or more XML invoice files and converts each one to CSV rows through
    ''' ConvertiXML_In_CSV. It joins all the rows under a single header and offers to save them as
    ''' one CSV file. Messages from every file go into the same list.
    ''' </summary>
    Private Sub mnuConvertiBaioXml_Click(sender As Object, e As EventArgs) Handles mnuConvertiBaioXml.Click
        Dim percorsoFile As String

        Dim percorsoFileImport As CParametroSistema
        Dim listaCSV As String
        Dim strCSV As String

        ' The starting folder for the dialog comes from the local "Cartelle"/"Utenze" parameter.
        percorsoFileImport = MainInstaller.GetParametroLocale("Cartelle", "Utenze", True)
        dlgOpen.Filter = "File fatture|*.xml|Tutti i file|*.*"
        dlgOpen.Title = "Selezionare i file con le fatture da importare"
        dlgOpen.InitialDirectory = percorsoFileImport.ValorePath
        dlgOpen.FileName = ""
        ' dlgOpen is shared with other handlers, so multiselect and the other settings are set
        ' again here on every use.
        dlgOpen.Multiselect = True

        If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                Dim FatturaXML As CFattureTelematiche_FatturazioneElettronica
                Dim listaMessaggi As List(Of CMessaggio)

                FatturaXML = New CFattureTelematiche_FatturazioneElettronica()
                listaCSV = ""
                listaMessaggi = New List(Of CMessaggio)

                'Aggiungo l'intestazione 
                listaCSV = "cod cond;CF PERCIPIENTE;Cognome o denominazione;Nome;Sesso M/F;Data nascita GGMMAAAA;Comune nascita;Provincia di nascita;Causale;Lordo corrisposto;Somme non soggette a ritenuta per regime convenzionale;Codice altre somme non soggette;Altre somme non soggette a ritenuta;Imponibile;Ritenute a titolo d'acconto"
                ' The header ends with CRLF. Converted rows are appended straight after it, and no
                ' separator is added between files here.
                listaCSV &= vbCrLf

                For Each percorsoFile In dlgOpen.FileNames
                    ' Only the file name without its folder is passed as the third argument, and
                    ' any messages are appended to listaMessaggi.
                    strCSV = FatturaXML.ConvertiXML_In_CSV(percorsoFile, listaMessaggi, My.Computer.FileSystem.GetName(percorsoFile))

                    ' An empty result adds no rows, so a file that fails adds only the messages it
                    ' produced.
                    If strCSV <> "" Then
                        listaCSV &= strCSV
                    End If
                Next percorsoFile
                ' Messages are shown before the save prompt so the user can judge whether to keep
                ' the output.
                If listaMessaggi.Count > 0 Then
                    Dim frmMsg As New frmMessaggio
                    Call frmMsg.Carica(eTipoFrmMessaggio.Verifica, listaMessaggi, "XML -> CSV")
                End If

                ' listaCSV always holds at least the header by this point, so this test passes
                ' whenever it is reached.
                If listaCSV <> "" Then
                    If listaMessaggi.Count > 0 Then
                        ' When there are any messages, the user must confirm. Any answer other
                        ' than Yes leaves without writing a file.
                        If MSMsgBox("Salvo il file CSV?", Nothing, vbQuestion + vbYesNo) <> MsgBoxResult.Yes Then Exit Sub
                    End If
                    Dim SaveFileDialog = New SaveFileDialog
                    SaveFileDialog.Filter = "File CSV|*.csv"
                    SaveFileDialog.DefaultExt = "csv"

                    If SaveFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                        ' Append is False, so an existing file with that name is overwritten.
                        My.Computer.FileSystem.WriteAllText(SaveFileDialog.FileName, listaCSV, False)
                        Call MSMsgBox("File esportato con successo", Nothing, vbInformation)
                    End If
                End If
            Catch ex As Exception
                ' Any exception from the conversion or from the write is shown as a critical
                ' message, and nothing is saved.
                Call MSMsgBox(ex.Message, Nothing, vbCritical)
            End Try
        End If
    End Sub

#End Region

#Region "Servizi"

#Region "Menu file"

#Region "Menu import dati"

    Private Sub MnuImportaSfera_Click(sender As Object, e As EventArgs) Handles mnuImportaSfera.Click
        ' Passes a new Sfera importer to the generic CSV import window.
        Call ApriImportazioneCSVAvanzati(New CImportaDati_Sfera)
    End Sub
#End Region

    Private Sub MnuDeblattizzazione_Click(sender As Object, e As EventArgs) Handles mnuDeblattizzazione.Click
        Call MainGestoreServizi.ApriFormLicenzaServizio("DEB")
    End Sub

    Private Sub MnuDeformicazione_Click(sender As Object, e As EventArgs) Handles mnuDeformicazione.Click
        Call MainGestoreServizi.ApriFormLicenzaServizio("DEF")
    End Sub

    Private Sub MnuDerattizzazione_Click(sender As Object, e As EventArgs) Handles mnuDerattizzazione.Click
        Call MainGestoreServizi.ApriFormLicenzaServizio("DER")
    End Sub

    Private Sub MnuDisinfestazioneZanzare_Click(sender As Object, e As EventArgs) Handles mnuDisinfestazioneZanzare.Click
        MainGestoreServizi.ApriFormLicenzaServizio("DIS")
    End Sub

    Private Sub MnuConfigurazione_Click(sender As Object, e As EventArgs) Handles mnuConfigurazione.Click
        ' A click on the configuration menu refreshes which additional-service menu items are
        ' available.
        Call AggiornaStatoMenuServiziAggiuntivi()
    End Sub

    Private Sub MnuServiziAggiuntivi_Listino_Click(sender As Object, e As EventArgs) Handles mnuServiziAggiuntivi_Listino.Click
        Dim listaSigleServiziDaVisualizzareInListino As List(Of String)

        ' The four service codes are added in a fixed order, and the price-list site receives them
        ' in that order.
        listaSigleServiziDaVisualizzareInListino = New List(Of String)
        listaSigleServiziDaVisualizzareInListino.Add("DEB")
        listaSigleServiziDaVisualizzareInListino.Add("DER")
        listaSigleServiziDaVisualizzareInListino.Add("DEF")
        listaSigleServiziDaVisualizzareInListino.Add("DIS")

        MainGestoreServizi.ApriSitoListino(listaSigleServiziDaVisualizzareInListino)
    End Sub
#End Region

#End Region

#Region "Rappresentante fiscale"

    Private Sub CmdAnnullaRappresentanteFiscale_Click(sender As Object, e As EventArgs) Handles cmdAnnullaRappresentanteFiscale.Click
        ' Setting the index to -1 raises SelectedIndexChanged, which also clears the global
        ' default.
        cmbRappresentanteFiscale.SelectedIndex = -1
    End Sub

    Private Sub CmbRappresentanteFiscale_Click(sender As Object, e As EventArgs) Handles cmbRappresentanteFiscale.Click

    End Sub

    Private Sub cmbRappresentanteFiscale_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRappresentanteFiscale.SelectedIndexChanged
        ' The cancel button is enabled only while an item is selected. The global default becomes
        ' the Oggetto of the selected CCmbItem, or Nothing when there is no selection.
        cmdAnnullaRappresentanteFiscale.Enabled = (cmbRappresentanteFiscale.SelectedIndex <> -1)
        If cmbRappresentanteFiscale.SelectedIndex = -1 Then
            gRappresentanteFiscaleDefault = Nothing
        Else
            gRappresentanteFiscaleDefault = CType(cmbRappresentanteFiscale.SelectedItem, CCmbItem).Oggetto
        End If
    End Sub

#End Region

#Region "SDI"

    Private Sub mnuVisualizzaSDI_Click(sender As Object, e As EventArgs) Handles mnuVisualizzaSDI.Click
        ' Shows the value returned by GetSDI, together with the application name.
        MSMsgBox("Il codice SDI da comunicare ai fornitori per poter importare automaticamente le fatture elettroniche tramite il servizio fornito da " & MainInstaller.Applicazione_GetNome & " è il seguente:" & vbNewLine & vbNewLine & GetSDI, Nothing, vbInformation)
    End Sub

    Private Sub mnuCopiaCodiceSDI_Click(sender As Object, e As EventArgs) Handles mnuCopiaCodiceSDI.Click
        ' Copies the same GetSDI value that mnuVisualizzaSDI shows.
        MSClipboard_SetText(GetSDI)
        MSMsgBox("Il codice SDI è stato copiato nella clipboard, è ora possibile incollarlo in un documento di vostra scelta", Nothing, vbInformation)
    End Sub

#End Region

#Region "Debug"

    Private Sub mnuStatoDebug_Click(sender As Object, e As EventArgs) Handles mnuStatoDebug.Click
        ' Passes the opposite of the current check state, together with
        ' MainController.IsDebugging(), to SettaModalitàDebug.
        SettaModalitàDebug(Not mnuStatoDebug.Checked, MainController.IsDebugging())
    End Sub

    ''' <summary>
    ''' Syncs the check marks with the global parameters. The write-log item is enabled only when
    ''' log caching is on and MainGarbage.LogDaScrivere holds at least one entry.
    ''' </summary>
    Public Sub AggiornaMnuStatoDebug()
        mnuStatoDebug.Checked = GlobParametriComuniProgramma.AbilitaDebug
        mnuStatoLogCache.Checked = GlobParametriComuniProgramma.AbilitaLogCache
        mnuScriviLogCache.Enabled = GlobParametriComuniProgramma.AbilitaLogCache AndAlso MainGarbage.LogDaScrivere.Count > 0
    End Sub

    Private Sub mnuFixPatch_Click(sender As Object, e As EventArgs) Handles mnuFixPatch.Click
        ' A click on mnuFixPatch refreshes the debug items so they reflect the current settings.
        Call AggiornaMnuStatoDebug()
    End Sub

    Private Sub mnuStatoLogCache_Click(sender As Object, e As EventArgs) Handles mnuStatoLogCache.Click
        Dim parametro As CParametroSistema
        Dim LogCache As Boolean

        ' The check state is read before anything changes, and the parameter is set to its
        ' opposite.
        LogCache = mnuStatoLogCache.Checked
        parametro = MainInstaller.GetParametroLocale("Debug", "LogCache", True)
        parametro.ValoreBooleano = Not LogCache

        ' The parameter is saved only if its value really changed, and a return of 0 from Persisti
        ' is taken as success. The global flag is then read back from the stored parameter instead
        ' of being copied from the local variable.
        If parametro.State <> PerState.psNoModificato Then
            If parametro.Persisti(True) = 0 Then

                GlobParametriComuniProgramma.AbilitaLogCache = MainInstaller.GetParametroLocale("Debug", "LogCache", True).ValoreBooleano

            End If
        End If
        ' This runs whether or not saving succeeded, so after a failed save the check mark goes
        ' back to match the unchanged global value.
        Call AggiornaMnuStatoDebug()
    End Sub

    Private Sub mnuScriviLogCache_Click(sender As Object, e As EventArgs) Handles mnuScriviLogCache.Click
        MainGarbage.ScriviLog()
    End Sub

#End Region

#Region "Servizio telematico"

    Private Sub mnuServizioTelematicoCU_Click(sender As Object, e As EventArgs) Handles mnuServizioTelematicoCU.Click
        Call MainGestoreServizi.ApriFormLicenzaServizio("CU")
    End Sub

    Private Sub mnuServizioTelematico770_Click(sender As Object, e As EventArgs) Handles mnuServizioTelematico770.Click
        Call MainGestoreServizi.ApriFormLicenzaServizio("770")
    End Sub

    Private Sub mnuCLPC_ServizioTelematico_Click(sender As Object, e As EventArgs) Handles mnuCLPC_ServizioTelematico.Click
        Call MainGestoreServizi.ApriFormLicenzaServizio("CS")
    End Sub

    Private Sub mnuCIR_Comunicazioni_Click(sender As Object, e As EventArgs) Handles mnuCIR_Comunicazioni.Click

        Dim frm As New CCIR_Comunicazioni
        ' The communications form always opens for fiscal year 2024.
        frm.AnnoFiscale = 2024
        frm.RichiamaModifica()

    End Sub

    Private Sub mnuCIR_ServizioTelematico_Click(sender As Object, e As EventArgs) Handles mnuCIR_ServizioTelematico.Click
        Call MainGestoreServizi.ApriFormLicenzaServizio("CIR")
    End Sub

    ''' <summary>
    ''' Converts one or more CIR files to JSON, but only after checking that the CIR service can be
    ''' used on this workstation.
    ''' </summary>
    Private Sub mnuConvertiCIRInJSON_Click(sender As Object, e As EventArgs) Handles mnuConvertiCIRInJSON.Click

        Dim azione As String
        Dim percorsoFileCIR As String
        Dim risultatoConversione As String
        Dim ListaMessaggi As List(Of CMessaggio)
        Dim fileJson As String

        ' Passing False to UTF8Encoding writes the JSON without a byte order mark.
        Dim utf8 = New System.Text.UTF8Encoding(False)
        Dim messaggio As CMessaggio
        Dim CIR As CFiscali_Tracciato_CIR
        Dim ServizioCIR As CFiscali_Invio_CIR
        Dim Condominio As CCondominio



        azione = "Conversione file CIR in JSON"

        ' Condominio is still Nothing when passed. The dialog opens only when the check returns
        ' True.
        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "CIR", True, False, Condominio, True, azione.ToUpper) = True Then
            ServizioCIR = New CFiscali_Invio_CIR
            ' The file filter uses the extension supplied by the CIR send service class.
            dlgOpen.Filter = "File CIR|*." & ServizioCIR.GetEstensioneFile
            dlgOpen.Multiselect = True
            dlgOpen.Title = "Selezionare i file CIR da convertire"
            dlgOpen.FileName = ""
            If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then

                ListaMessaggi = New List(Of CMessaggio)
                ' The message is cleared before the loop. When a conversion comes back empty, the
                ' message handed to TrasformaInJSON is tagged with the action name and logged.
                messaggio = Nothing
                For Each percorsoFileCIR In dlgOpen.FileNames
                    CIR = New CFiscali_Tracciato_CIR()
                    risultatoConversione = CIR.TrasformaInJSON(FILE_ReadAllText(percorsoFileCIR, True), messaggio)
                    ' The output path is the input path returned by FILE_GetNomeSenzaEstensione
                    ' with ".json" added.
                    fileJson = FILE_GetNomeSenzaEstensione(percorsoFileCIR) & ".json"
                    If risultatoConversione <> "" Then
                        ' Write errors are added to ListaMessaggi by FILE_WriteAllText. A success
                        ' message is added only when the write returns True.
                        If FILE_WriteAllText(fileJson, risultatoConversione, False, , utf8, ListaMessaggi, azione) Then
                            messaggio = New CMessaggio(My.Resources.Lvw_Ok16, "File converto con successo in " & fileJson, azione)
                            LOG_AggiungiMessaggio(ListaMessaggi, messaggio)
                        End If
                    Else
                        messaggio.Gruppo = azione
                        LOG_AggiungiMessaggio(ListaMessaggi, messaggio)
                    End If
                Next percorsoFileCIR
                ' The summary window opens only when there is at least one message.
                If ListaMessaggi.Count > 0 Then
                    Dim frmMsg As New frmMessaggio
                    Call frmMsg.Carica(eTipoFrmMessaggio.Verifica, ListaMessaggi, azione)
                End If

            End If
        End If

    End Sub

#Region "Pannello Online"
    ''' <summary>
    ''' Demo licences are stopped with a notice. When the configured version differs from the brand
    ''' compared here, the client panel opens directly. Otherwise the user chooses between the
    ''' current panel and the historical one.
    ''' </summary>
    Private Sub mnuPannelloServiziOnline_Click(sender As Object, e As EventArgs) Handles mnuPannelloServiziOnline.Click
        Dim vecchiaLicenza As CCmbItem
        Dim listaLicenze As List(Of CCmbItem)
        Dim linkFiscali2020 As String
        Dim url As String
        Dim frm As frmChiediConCombo
        Dim parametriLink As String
        Dim listaMessaggi As List(Of CMessaggio)
        Dim licenza As CCmbItem

        If MainInstaller.AnagraficaStudio.IsDemo Then
            Call MainInstaller.AnagraficaStudio.MostraAvvisoNoOperazioneConLicenzaDemo()
            Exit Sub
        End If

        If gConfigurazioneVersione.File.Versione <> eBrand.GeCoMAX Then
            MainGestoreServizi.ApriPannelloCliente()
            Exit Sub
        End If


        listaLicenze = New List(Of CCmbItem)
        licenza = New CCmbItem("Anno fiscale 2020 o superiore", "attuale")
        listaLicenze.Add(licenza)
        licenza = New CCmbItem("Storico anni precedenti", "storico")
        listaLicenze.Add(licenza)

        frm = New frmChiediConCombo()
        ' "attuale" is the preselected key. Cancelling returns Nothing, and then nothing is
        ' opened.
        vecchiaLicenza = frm.Mostra("PORTALE ONLINE", "", "Indicare il periodo da visualizzare", listaLicenze, "attuale")
        If Not vecchiaLicenza Is Nothing Then
            If vecchiaLicenza.Chiave = "attuale" Then
                Call MainGestoreServizi.ApriPannelloCliente()
            Else

                ' The historical link is the old online URL plus "/login.php", with the client
                ' code and the online control code added as query parameters.
                linkFiscali2020 = MainInstaller.Applicazione_GetURLOldFiscaliOnline(True) & "/login.php"
                parametriLink = "?cod_cliente=" & MainInstaller.AnagraficaStudio.CodiceCliente & "&pwd=" & MainInstaller.AnagraficaStudio.CodiceControlloOnline

                url = linkFiscali2020 & parametriLink

                ' No message list is supplied to Web_OpenURL, so any messages it produces are not
                ' collected here.
                listaMessaggi = Nothing
                Call Web_OpenURL(url, listaMessaggi)

            End If
        End If
    End Sub

    Private Sub mnuLicenzaPannelloOnline_Click(sender As Object, e As EventArgs) Handles mnuLicenzaPannelloOnline.Click
        MainGestoreServizi.ApriPannelloCliente()
    End Sub

#End Region

#End Region

#Region "Gestione residui"

    Private Sub cmdResidui_Click(sender As Object, e As EventArgs) Handles cmdResidui.Click
        ' Routing through PerformClick makes the button run the same handlers as the menu item.
        mnuResidui.PerformClick()
    End Sub

#End Region

#Region "Fiscali"

    Private Sub mnuRiepilogoInviiCLPC_Click(sender As Object, e As EventArgs) Handles mnuRiepilogoInviiCLPC.Click

        Dim frm As CFiscali_RiepilogoInvii_CLPC
        Dim Condominio As CCondominio

        frm = New CFiscali_RiepilogoInvii_CLPC
        ' The workstation check uses the service's own LinkTipo code. The form opens, for fiscal
        ' year 2024, only when at least one condominium has the service active with sending.
        ' Otherwise a warning is shown.
        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, frm.GetServizio.LinkTipo.Valore, True, False, Condominio, False) = True Then
            If frm.GetServizio.GetServiziCondominiAttiviConInvio.Count > 0 Then
                frm.AnnoFiscale = 2024
                frm.RichiamaModifica()
            Else
                MSMsgBox("Questa funzione è riservata ai clienti che inviano i file telematici tramite il CAF " & MainInstaller.Applicazione_GetNome, Nothing, MsgBoxStyle.Exclamation)
            End If
        End If

    End Sub

    Private Sub mnuRiepilogoInviiCU_Click(sender As Object, e As EventArgs) Handles mnuRiepilogoInviiCU.Click

        Dim frm As CFiscali_RiepilogoInvii_CU
        Dim Condominio As CCondominio

        frm = New CFiscali_RiepilogoInvii_CU
        ' This follows the same rules as the CLPC summary, applied to the CU service.
        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, frm.GetServizio.LinkTipo.Valore, True, False, Condominio, False) = True Then
            If frm.GetServizio.GetServiziCondominiAttiviConInvio.Count > 0 Then
                frm.AnnoFiscale = 2024
                frm.RichiamaModifica()
            Else
                MSMsgBox("Questa funzione è riservata ai clienti che inviano i file telematici tramite il CAF " & MainInstaller.Applicazione_GetNome, Nothing, MsgBoxStyle.Exclamation)
            End If
        End If

    End Sub

    Private Sub mnuCFOmocodici_Click(sender As Object, e As EventArgs) Handles mnuCFOmocodici.Click
        Dim percorsoFile As String
        Dim testo As String

        ' An empty path means there is no shared folder, and the user is warned. If the file
        ' exists it is opened; if not, it is first created with instruction lines.
        percorsoFile = MainGestoreFiscali.GetPercorsoFileCFOmocodici(True)
        If percorsoFile <> "" Then
            If My.Computer.FileSystem.FileExists(percorsoFile) Then
                Call MSShell_ApriFile(percorsoFile)
            Else
                ' Although the variable is named utf8, the header is written with ASCII encoding.
                ' With append True on a missing file, the file is created.
                Dim utf8 = New System.Text.ASCIIEncoding()

                testo = "\\ Il file deve contenere la lista dei codici fiscali omocodici da considerare validi" & vbNewLine
                testo &= "\\ Per aggiungere un elemento a questo elenco inserire il codice fiscale e premere ""invio"" per terminare la riga" & vbNewLine
                testo &= "\\ Dopo aver effettuato variazioni a questo file, riavviare il programma per rendere effettive le modifiche." & vbNewLine
                testo &= "\\" & vbNewLine
                testo &= "\\ Esempio:" & vbNewLine
                testo &= "\\ XXXXXXXXXXXXXXXX" & vbNewLine
                testo &= "\\" & vbNewLine
                testo &= "\\ Inserire i codici fiscali omocodici qui di seguito:" & vbNewLine
                My.Computer.FileSystem.WriteAllText(percorsoFile, testo, True, utf8)

                ' The file is opened only if it now exists and is not empty.
                If FILE_EsisteNonVuoto(percorsoFile) Then
                    Call MSShell_ApriFile(percorsoFile)
                End If

            End If
        Else
            Call MsgBox_AvvisoNessunaCartellaCondivisa()
        End If

    End Sub
#End Region

#Region "Verifica privacy"

#End Region

#Region "VMeet"
    Private Sub mnuServizioVMeet_Click(sender As Object, e As EventArgs) Handles mnuServizioVMeet.Click
        Call MainGestoreServizi.ApriFormLicenzaServizio("VMEET")
    End Sub

#End Region

#Region "Scarica lista C.F. errati"
    ''' <summary>
    ''' Downloads the list to a temporary path built with the "tmp_" argument and then imports it.
    ''' The success message is added only when both steps succeed, and otherwise an error message
    ''' follows whatever the steps logged. The message window is always shown.
    ''' </summary>
    Private Sub mnuScaricaListaCFErrati_Click(sender As Object, e As EventArgs) Handles mnuScaricaListaCFErrati.Click
        Dim listaMessaggi As List(Of CMessaggio)
        Dim messaggio As CMessaggio
        Dim azione As String
        Dim fileDati As String
        Dim ok As Boolean

        listaMessaggi = New List(Of CMessaggio)
        azione = "AGGIORNAMENTO ELENCO C.F. ERRATI"
        ok = False
        fileDati = MainGestoreFiscali.GetPercorsoFileCFErrati("tmp_")
        If MainGestoreFiscali.ScaricaCFErrati(fileDati, listaMessaggi, azione) Then
            If MainGestoreFiscali.ImportaFileCFErrati(fileDati, listaMessaggi, azione, True) Then
                messaggio = New CMessaggio(My.Resources.Lvw_Ok16, "Dati aggiornati con successo", azione)
                listaMessaggi.Add(messaggio)
                ok = True
            End If
        End If
        If ok = False Then
            messaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nell'aggiornamento dei C.F. errati", azione)
            listaMessaggi.Add(messaggio)
        End If

        Dim frm As New frmMessaggio
        Call frm.Carica(eTipoFrmMessaggio.Verifica, listaMessaggi, azione)

    End Sub
#End Region
#Region "Stato modelli fiscali creati/stampati,generati"

    ''' <summary>
    ''' Offers four fiscal models plus an "all" choice. Each model item carries its main service in
    ''' Oggetto, and the "all" item carries the collection holding all four. It then gathers the
    ''' condominiums with an active service, lets the user narrow them down, and shows the status of
    ''' the chosen models.
    ''' </summary>
    Private Sub mnuStatoModelliFiscaliCreatiStampati_Click(sender As Object, e As EventArgs) Handles mnuStatoModelliFiscaliCreatiStampati.Click
        Dim tutti As CCmbItem
        Dim listaTipo As List(Of CCmbItem)
        Dim tipoScelta As CCmbItem
        Dim condomini As CPerCollection
        Dim servizio As CGestoreServizi_Fiscale
        Dim tipi As CPerCollection
        Dim amm As CAmministratore
        Dim condominiXModelli As CPerCollection

        listaTipo = New List(Of CCmbItem)
        tipi = New CPerCollection(GetType(CGestoreServizi_Fiscale))

        tipoScelta = New CCmbItem("Modello 770", "770")
        servizio = MainGestoreServizi.GetServizioPrincipale("770")
        tipi.AggiungiNuovo(servizio)
        tipoScelta.Oggetto = servizio
        listaTipo.Add(tipoScelta)

        tipoScelta = New CCmbItem("Modello CIR", "CIR")
        servizio = MainGestoreServizi.GetServizioPrincipale("CIR")
        tipi.AggiungiNuovo(servizio)
        tipoScelta.Oggetto = servizio
        listaTipo.Add(tipoScelta)

        tipoScelta = New CCmbItem("Modello CLPC", "CLPC")
        servizio = MainGestoreServizi.GetServizioPrincipale("CS")
        tipi.AggiungiNuovo(servizio)
        tipoScelta.Oggetto = servizio
        listaTipo.Add(tipoScelta)

        tipoScelta = New CCmbItem("Modello CU", "CU")
        servizio = MainGestoreServizi.GetServizioPrincipale("CU")
        tipi.AggiungiNuovo(servizio)
        tipoScelta.Oggetto = servizio
        listaTipo.Add(tipoScelta)

        tutti = New CCmbItem("Tutti i modelli", "tutti")
        tutti.Oggetto = tipi
        listaTipo.Add(tutti)

        Dim frm As New frmChiediConCombo
        tipoScelta = frm.Mostra("STATO MODELLI FISCALI", "Verifica dello stato dei modelli fiscali", "Selezionare il tipo di modello da verificare", listaTipo, "", False, Nothing, Me.Name() & "_StatoModelliFiscali")

        If Not tipoScelta Is Nothing Then
            If tipoScelta.Chiave = "tutti" Then
                ' The "tutti" Oggetto is the same tipi collection built above, so tipi does not
                ' change.
                tipi = tipoScelta.Oggetto
            Else
                ' For a single model the collection is emptied and refilled with that one service.
                ' tutti.Oggetto points to this same collection, so it changes as well; the list is
                ' not shown again afterwards.
                tipi.Clear()
                tipi.AggiungiNuovo(tipoScelta.Oggetto)
            End If

            amm = Nothing

            condominiXModelli = New CPerCollection(GetType(CCondominio))
            ' Each service adds its condominiums as a sub-collection. Choosing "tutti" adds four
            ' sub-collections, and choosing one model adds one.
            For Each servizio In tipi
                condominiXModelli.AggiungiSottoCollezione(servizio.GetCondominiConServizioAttivo)
            Next servizio

            condomini = SelezionaCondomini(Me, , , False, condominiXModelli, , , eTipoSceltaCollection.CondominiPerStatoModelloFiscali, , , , amm)

            ' The status view opens only if the user selected at least one condominium.
            If COLL_IsNotEmpty(condomini) Then
                Call MainGestoreFiscali.MostraStatoModelliFiscali(condomini, tipi)
            End If
        End If
    End Sub

#End Region

#Region "DURC"

    Private Sub mnuFiscali_DURC_Click(sender As Object, e As EventArgs) Handles mnuFiscali_DURC.Click

    End Sub

    Private Sub mnuServizioTBoard_Click(sender As Object, e As EventArgs) Handles mnuServizioTBoard.Click
        ' Opens the licence form for the "TBRD" service code.
        Call MainGestoreServizi.ApriFormLicenzaServizio("TBRD")
    End Sub

    Private Sub mnuFiscali_DURC_Servizio_Click(sender As Object, e As EventArgs) Handles mnuFiscali_DURC_Servizio.Click
        ' Opens the licence form for the "DURC" service code.
        Call MainGestoreServizi.ApriFormLicenzaServizio("DURC")
    End Sub

#End Region

#Region "Patrimoniali"

    ''' <summary>
    ''' After a permission check, the user selects financial years. For each year the handler
    ''' computes the balance of its CPatrimoniale and adds one message. A zero balance gets the OK
    ''' icon and any other balance the warning icon, and all results are shown together at the end.
    ''' </summary>
    Private Sub mnuElencoPatrimoniali_Click(sender As Object, e As EventArgs) Handles mnuElencoPatrimoniali.Click
        Dim listaEserciziSelezionati As CPerCollection
        Dim esercizio As CEsercizio
        Dim Messaggio As CMessaggio
        Dim listaMessaggi As List(Of CMessaggio)
        Dim pat As CPatrimoniale
        Dim frmMsg As frmMessaggio
        Dim progresso As CProgressoOperazione
        Dim saldoConsuntivo As Decimal

        'PERMESSI
        If MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale.PuòUsareQuestaFunzione(2021, True, "Elenco patrimoniali") = False Then Exit Sub

        listaEserciziSelezionati = SelezionaEsercizi(Me, , , False, , , , False, eTipoSceltaCollection.EserciziPerElencoPatrimoniali)
        If COLL_IsNotEmpty(listaEserciziSelezionati) Then
            listaMessaggi = New List(Of CMessaggio)
            progresso = New CProgressoOperazione()

            ' The progress range runs from 0 to the number of selected years.
            progresso.Inizializza(True, 0, listaEserciziSelezionati.Count)

            For Each esercizio In listaEserciziSelezionati

                ' The position uses listaMessaggi.Count, which equals the number of years already
                ' processed because each pass adds exactly one message. For example, while the
                ' third year is processed the position is 2.
                progresso.Aggiorna(listaMessaggi.Count, esercizio.LinkCondominio.Nome, esercizio.NomeEsteso)

                Messaggio = New CMessaggio()

                pat = New CPatrimoniale()
                pat.LinkEsercizio = esercizio

                ' AggiornaDati(False) is called before the balance is read.
                pat.AggiornaDati(False)
                saldoConsuntivo = pat.SaldoConsuntivo()

                If saldoConsuntivo = 0 Then
                    Messaggio.Icona = My.Resources.Lvw_Ok16
                Else
                    Messaggio.Icona = My.Resources.Lvw_Warning16
                End If

                Messaggio.Importo = saldoConsuntivo
                Messaggio.Gruppo = esercizio.LinkCondominio.Nome
                ' The text is the formatted balance, then " - ", then the year's extended name.
                ' Messages are grouped under the condominium name.
                Messaggio.Testo = FormattaValuta(saldoConsuntivo) & " - " & esercizio.NomeEsteso

                listaMessaggi.Add(Messaggio)

            Next esercizio

            ' The progress display is closed before the summary window opens.
            progresso.Termina()

            frmMsg = New frmMessaggio
            Call frmMsg.Carica(eTipoFrmMessaggio.Verifica, listaMessaggi, "RIEPILOGO", "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, True)

        End If
    End Sub

#End Region

#Region "Catasto Impianti"

#End Region

#Region "Consultazione"

#End Region

End Class
