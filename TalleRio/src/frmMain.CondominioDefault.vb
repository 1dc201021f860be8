' Handles the main form's toolbar, status-bar and menu events that set the default condominium,
' fiscal year and fiscal representative, switch the service back ends between test and production,
' and run imports of invoices, payments and tax data. The selections are kept in the shared
' globals gCondominioDefault, gEsercizioDefault and gRappresentanteFiscaleDefault, which other
' screens read. The import handlers set up a manager object, pick the input file (a fixed path
' when debugging, otherwise a dialog) and pass it to IAF_Scarica or to the manager's own import
' and posting steps. The 770 tax-return flow runs from the menu handlers through
' Importa770DaCassettoFiscale, which downloads the fiscal drawer text, into
' ElaboraTestoCassettoFiscale, which builds, saves and prints the return file.
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Management
Imports Ionic.Zip
Imports TMaxNamedPipes
Imports System.IO
Imports System.IO.Compression
Imports System.xml.serialization
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports Dylog.Zendesk4

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A single open dialog is shared by the menu handlers, so each one sets Filter, Title and
    ''' Multiselect before showing it; any property a handler leaves alone keeps the value from the
    ''' last use.
    ''' </summary>
    Friend WithEvents dlgOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents cmdAnnullaEsercizio As System.Windows.Forms.ToolStripButton


#Region " Dich "

    ''' <summary>
    ''' Lists administrators joined to their registry records, ordered by company name, and loads
    ''' them into the fiscal representative combo; each item keeps the whole CAmministratore so the
    ''' selection can be read back without another query.
    ''' </summary>
    Public Sub CaricaCmbRappresentantiFiscali()
        Dim lista As New CPerCollection(GetType(CAmministratore))
        Dim Item As CCmbItem
        Dim Firma As CAmministratore
        Dim Nome As String

        lista.ListaCondizioni.AggiungiFiltro("anagrafica", "id", " = ", "AnagraficaAmministratori.id_anagrafica")
        lista.ListaOrdinamenti.Add("anagrafica.ragione_sociale")
        lista.Carica()

        Me.cmbRappresentanteFiscale.Items.Clear()
        ' Reloading the list drops any representative chosen earlier, so the default must be
        ' picked again after each call.
        gRappresentanteFiscaleDefault = Nothing

        For Each Firma In lista
            Nome = Firma.LinkAnagrafica.RagioneSociale

            Item = New CCmbItem(Nome, Firma.Id, Firma, False)
            Me.cmbRappresentanteFiscale.Items.Add(Item)
        Next
    End Sub

    ''' <summary>
    ''' Runs on every change to the text, including the empty string set by the reset button; a code
    ''' that matches no record leaves gCondominioDefault as Nothing.
    ''' </summary>
    Private Sub txtCodiceCondominio_TextChanged(sender As Object, e As System.EventArgs) Handles txtCodiceCondominio.TextChanged
        gCondominioDefault = Nothing
        If txtCodiceCondominio.Text <> "" Then
            gCondominioDefault = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", txtCodiceCondominio.Text), CCondominio)
        End If

        ' Both refreshes come after the lookup because the label and the fiscal-year list depend
        ' on the new gCondominioDefault.
        AggiornaLblCondominio()
        CaricaCmbEsercizi()
    End Sub

    Private Sub cmbEsercizi_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' The cancel button is enabled only while a year is selected, and index -1 (set by
    ''' cmdAnnullaEsercizio or by clearing the list) is the only path that clears gEsercizioDefault.
    ''' </summary>
    Private Sub cmbEsercizi_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbEsercizi.SelectedIndexChanged
        Me.cmdAnnullaEsercizio.Enabled = (cmbEsercizi.SelectedIndex <> -1)
        If cmbEsercizi.SelectedIndex = -1 Then
            gEsercizioDefault = Nothing
            Exit Sub
        End If

        ' The combo items are CCmbItem wrappers, so the CEsercizio is read from Oggetto and not
        ' from the item itself.
        gEsercizioDefault = CType(CType(cmbEsercizi.SelectedItem, CCmbItem).Oggetto, CEsercizio)
    End Sub

    Private Sub cmdAnnullaEsercizio_Click(sender As System.Object, e As System.EventArgs) Handles cmdAnnullaEsercizio.Click
        ' Setting the index to -1 fires SelectedIndexChanged, which clears the default year and
        ' disables this button.
        Me.cmbEsercizi.SelectedIndex = -1
    End Sub

    Private Sub mnuCLPC_ImportaFileCSV_Click(sender As System.Object, e As System.EventArgs)
    End Sub

    Private Sub lblBackupOnline_Click(sender As System.Object, e As System.EventArgs) Handles lblBackupOnline.Click
        DoBackup(True)
    End Sub

    Private Sub cmdCondominioDefault_Click(sender As System.Object, e As System.EventArgs) Handles cmdCondominioDefault.Click
        ChiediCondominioDefault()
    End Sub

    Private Sub cmdResetCondominioDefault_Click(sender As System.Object, e As System.EventArgs) Handles cmdResetCondominioDefault.Click
        Me.txtCodiceCondominio.Text = ""
    End Sub

    Private Sub mnuServizioBackupOnline_Click(sender As System.Object, e As System.EventArgs) Handles mnuServizioBackupOnline.Click
        MainGestoreServizi.ApriFormLicenzaServizio("BAK")
    End Sub

    ''' <summary>
    ''' Switches every service back end between test and production servers; outside debug mode a
    ''' password is asked first and compared after ToLower, so case is ignored.
    ''' </summary>
    Private Sub lblGestoreServizi_Click(sender As System.Object, e As System.EventArgs) Handles lblGestoreServizi.Click
        Dim Password As String

        If Not MainController.IsDebugging Then
            Dim Altro As New frmChiediTesto()
            Password = Altro.Mostra("Attivazione versione RELEASE / DEBUG", "Inserire la password", "Password versione RELEASE / DEBUG")
            If Password.ToLower <> "password_placeholder" Then
                MSMsgBox("Password errata: operazione annullata", , MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If

        ' The new flag is saved before the services are reset and their data downloaded again, so
        ' that the reload reads the switched server choice.
        MainGestoreServizi.ServerTest = Not MainGestoreServizi.ServerTest
        MainGestoreServizi.GestisciStatoServerTest(eGestioneParametri.Salva)

        MainGestoreServizi.ResetServizi()
        MainGestoreServizi.ScaricaDati()

        AggiornaControlliLicenza()
        AggiornaStatoServerTestGestori()
    End Sub

    'Marzo 2021: qui faccio tutto quello che mi aspetto quanto si volesse "iniettare" o togliere una versione di geco.
    Public Sub AggiornaStatoServerTestGestori()
        MainGestoreMisterDoc.ServerTest = MainGestoreServizi.ServerTest
        MainGestoreServizi.ScaricaDatiOnline()
        MainGecoonline.ImpostazioniProgramma.URL_Servizio = MainGecoonline.GetURL_Gecoonline(MainGestoreServizi.ServerTest)
        MainGecoonline.ImpostazioniProgramma.URL_Login = MainGecoonline.GetURL_Gecoonline(MainGestoreServizi.ServerTest)
        MainGecoonline.ImpostazioniProgramma.URL_IAF = IAF_GetURL_ServiziGeco(MainGestoreServizi.ServerTest)
        MainGecoonline.ImpostazioniProgramma.Persisti()
        Dim impGen As New CFattureTelematiche_TMAX_Service_ImpostazioniGlobali
        impGen.URL_IAF = IAF_GetURL_ServiziGeco(MainGestoreServizi.ServerTest)
        impGen.Persisti()

        Dim impGenLab As New CFattureTelematiche_TMAX_LAB_ImpostazioniGlobali
        impGenLab.URL_IAF = IAF_GetURL_ServiziGeco(MainGestoreServizi.ServerTest)
        impGenLab.Persisti()


        AggiornaStatusStrip_LblBackupOnline(False)
        AggiornaStatoLblGestoreServizi()
    End Sub

    Private Sub mnuImportaCassettoFiscaleDaAdE_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Builds a 770 return from the drawer text and writes it as a ".770" file; if the text is
    ''' empty or the user cancels the save dialog, no file is written and the model is still
    ''' returned.
    ''' </summary>
    Public Function ElaboraTestoCassettoFiscale(pAnnoFiscale As Integer, ByRef pCassetto As CFiscali_Cassetto, pSalvaAutomaticamenteInQuestaCartella As String, Optional pNomeFile As String = "") As CFiscali_Modello_770
        Dim Modello As New CFiscali_Modello_770
        Dim Msg As String
        Dim Cartella As String
        Dim Nome As String
        Dim Stile As MsgBoxStyle
        Dim Risultato As DialogResult
        Dim Path As String
        Dim ModelloFile As CFiscali_Invio_770
        Dim FileDaCreare As String

        If pCassetto.Testo <> "" Then
            Modello = pCassetto.CreaModello(pAnnoFiscale)

            Cartella = ""
            Nome = ""
            ModelloFile = New CFiscali_Invio_770
            ModelloFile.AnnoFiscale = pAnnoFiscale

            ' Without an explicit name, the condominium's tax code becomes the suggested file
            ' name.
            If pNomeFile = "" Then
                FileDaCreare = pCassetto.LinkCondominio.CodiceFiscale
            Else
                FileDaCreare = pNomeFile
            End If

            ' An empty folder means interactive mode with a save dialog; a folder given by the
            ' caller skips the dialog and counts as OK, as the batch import needs.
            If pSalvaAutomaticamenteInQuestaCartella = "" Then
                Dim savefiledlg As New SaveFileDialog
                savefiledlg.Filter = "File 770|*." & ModelloFile.GetEstensioneFile
                savefiledlg.DefaultExt = ModelloFile.GetEstensioneFile
                savefiledlg.FileName = FileDaCreare

                Risultato = savefiledlg.ShowDialog()
                If Risultato = DialogResult.OK Then
                    Cartella = My.Computer.FileSystem.GetParentPath(savefiledlg.FileName)
                    ' The extension is stripped here because ".770" is added again when the path
                    ' is built.
                    Nome = FILE_GetNomeSenzaEstensione(savefiledlg.FileName)
                End If
            Else
                Cartella = pSalvaAutomaticamenteInQuestaCartella
                Nome = FileDaCreare
                Risultato = DialogResult.OK
            End If

            If Risultato = DialogResult.OK Then
                ModelloFile.Modelli.AggiungiNuovo(Modello)
                ModelloFile.AssegnaDatiPresentazione_CAFGECO()
                Path = Cartella & "\" & Nome & ".770"
                If ModelloFile.CreaFile(Path) Then
                    Msg = Path & ": file creato con successo" & vbNewLine
                    Stile = MsgBoxStyle.Information
                    ' Only the first late-payment row is needed to flag the whole file, so the
                    ' loop stops there and the message turns into a warning.
                    For Each ST As CFiscali_Modello_770_ST In Modello.LinkRecordB.LinkD.ST
                        If ST.Ravvedimento Then
                            Msg = Txt_ConcatenaStringa(Msg, " - sono presenti versamenti in ritardo")
                            Stile = MsgBoxStyle.Exclamation
                            Exit For
                        End If
                    Next

                    ' The two offset notes only add text to the message and leave its style as it
                    ' is.
                    If Modello.GetTipologiaInvio.CreditoUsatoInF24_6782 <> 0 Then
                        Msg = Txt_ConcatenaStringa(Msg, " - sono presenti compensazioni 6782")
                    End If

                    If Modello.GetTipologiaInvio.CreditoUsatoInF24_1628 <> 0 Then
                        Msg = Txt_ConcatenaStringa(Msg, " - sono presenti compensazioni 1628")
                    End If

                    MSMsgBox(Msg, , Stile)

                    ' Printing follows the message box, so the summary is shown before the return
                    ' is printed.
                    ModelloFile.Stampa()
                End If
            End If
        End If

        Return Modello
    End Function

    Private Sub mnuIAF_CAFGECO_F24_Click(sender As System.Object, e As System.EventArgs) Handles mnuIAF_CAFGECO_F24.Click
        Dim Gestore As New CFattureTelematiche_CAF_PagamentiF24
        Dim fileF2438 As String

        ' In debug mode a fixed file is used; otherwise only a non-empty selection is assigned,
        ' and IAF_Scarica is called in both cases.
        Gestore.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24
        If MainController.IsDebugging Then
            Gestore.FileDaImportare = "C:\Progetti\Clienti\renlenix\000702_2019.gecocaf_f24"
        Else
            fileF2438 = Gestore.SelezionaFileFatture("Ritenute versate|*.gecocaf_f24")
            If fileF2438 <> "" Then
                Gestore.FileDaImportare = fileF2438
            End If
        End If
        IAF_Scarica(Gestore)
    End Sub


    Private Sub mnuRendicontazioneRH_Click(sender As System.Object, e As System.EventArgs) Handles mnuRendicontazioneRH.Click

        Dim Item As CFlussiTelematici
        Item = New CFlussiTelematici
        ' The flow window opens already filtered to the last six months and to the RH reporting
        ' source.
        Item.DataInizio = Today.AddMonths(-6)
        Item.Origini.AggiungiNuovo(MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.RendicontazioneRH))
        Item.RichiamaModifica()
    End Sub


    Private Sub lblInformazioni_Click(sender As System.Object, e As System.EventArgs) Handles lblInformazioni.Click
    End Sub


    Private Sub cmdGecoonline_Ricevi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGecoonline_Ricevi.Click
        Me.mnuGecoonline_Ricevi.PerformClick()
    End Sub

    Private Sub mnuGecoonline_Ricevi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGecoonline_Ricevi.Click
        MainGecoonline.ResettaInviaRicevi()
        ' The send/receive state is reset before sync starts, and the interrupt callback lets the
        ' sync be stopped from the UI.
        MainGecoonline.SincronizzaGecoonline(, Me, , AddressOf MainGecoonline.DoInterrompiSincronizzazioneSito)
    End Sub

    Private Sub mnuGecoonline_ImportaNotizieDaVecchioSito_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGecoonline_ImportaNotizieDaVecchioSito.Click
        Dim Chiedi As New frmChiediData
        Dim Msg As String
        Dim DataIniziale As Date

        ' An unset date is Nothing for Date, so the message leaves out the date limit, and that
        ' same value is still passed on to the transfer.
        DataIniziale = Chiedi.Mostra("Importazione notizie da vecchio sito", "Criteri di importazione", "Importare notizie con data superiore o uguale a:")
        Msg = "Si desidera trasferire nel nuovo sito condominiale le notizie presenti sulla vecchia versione del sito"
        If DataIniziale <> Nothing Then
            Msg = Msg & " escludendo le notizie con data precedente al " & FormattaData(DataIniziale)
        End If
        Msg = Msg & "?"
        If MSMsgBox(Msg, , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            MainGecoonline.TravasaNotizieDaVecchioGecoonline(DataIniziale)
        End If

    End Sub

    Private Sub mnuChiudiTutteFinestre_Click(sender As System.Object, e As System.EventArgs) Handles mnuChiudiTutteFinestre.Click
        Dim i As Integer
        Dim Form As Form

        ' The loop runs backwards because each Close takes the form out of OpenForms, which would
        ' shift the indexes of a forward loop; the main form is left open.
        For i = My.Application.OpenForms.Count - 1 To 0 Step -1
            Form = My.Application.OpenForms(i)
            If Not Form Is Me Then
                Form.Close()
            End If
        Next
    End Sub

    Private Sub mnuCertificazioneSpeseStraordinarie_Preventivo_Click(sender As System.Object, e As System.EventArgs) Handles mnuCertificazioneSpeseStraordinarie_Preventivo.Click
        Dim Certificazione As New CCertificazioneSpeseStraordinarie

        ' The preview is shown only if the certification was set up for checking; its records are
        ' merged for electronic submission first.
        If CertificazioneStraordinaria_InizializzaPerVerifica(Me, Certificazione, True) Then
            Certificazione.AccorpaListaRecord1PerInvioTelematico()
            Certificazione.CertificazioneTelematica.MostraPreventivo()
        End If
    End Sub

    Private Sub mnuImportaItaliaPower_Click(sender As System.Object, e As System.EventArgs) Handles mnuImportaItaliaPower.Click
        Dim Gestore As New CFattureTelematiche_ItaliaPower
        Dim fileDaImportare As String

        If MainController.IsDebugging Then
            Gestore.FileDaImportare = "C:\Progetti\Documenti\Tracciati importazione\Italia Power\3_MARIO_BIANCHI.csv"
        Else
            fileDaImportare = Gestore.SelezionaFileFatture("Riepilogo fatture|*.csv")
            If fileDaImportare <> "" Then
                Gestore.FileDaImportare = fileDaImportare
            End If
        End If
        IAF_Scarica(Gestore)
    End Sub

    Private Sub lblStatoLicenza_Click(sender As System.Object, e As System.EventArgs) Handles lblStatoLicenza.Click
        ApriGestioneLicenza()
    End Sub

#End Region


    Private Sub mnuIAF_TMAX_Lab_ImpostazioniGenerali_Click(sender As System.Object, e As System.EventArgs) Handles mnuIAF_TMAX_Lab_ImpostazioniGenerali.Click
        Dim Impostazioni As New CFattureTelematiche_TMAX_LAB_ImpostazioniGlobali

        Impostazioni.RichiamaModificaModale(Me)
    End Sub

    Private Sub mnuImportaHERA_Click(sender As System.Object, e As System.EventArgs) Handles mnuImportaHERA.Click
    End Sub

    ''' <summary>
    ''' The default folder comes from the local "Cartelle/Utenze" parameter, and the import runs
    ''' only when a file was actually chosen.
    ''' </summary>
    Private Sub mnuContabilizzaDP_Click(sender As System.Object, e As System.EventArgs) Handles mnuContabilizzaDP.Click
        Dim gestore As CFattureTelematiche_DocumentiPostali
        Dim p As CParametroSistema

        gestore = IAF_GetGestoreDaElaborare_DocumentiPostali()

        If MainController.IsDebugging Then
            gestore.FileDaImportare = "F:\Clienti\Cento\Fattura_47698_PERSONAL.xml"
        Else
            p = MainInstaller.GetParametroLocale("Cartelle", "Utenze", True)

            Me.dlgOpen.Filter = "Elenco fatture|*.xml"
            Me.dlgOpen.Title = "Selezionare il file con le fatture da importare"
            Me.dlgOpen.InitialDirectory = p.ValorePath
            Me.dlgOpen.Multiselect = False
            If Me.dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
                gestore.FileDaImportare = Me.dlgOpen.FileName
            End If
        End If

        If gestore.FileDaImportare <> "" Then
            IAF_Scarica(gestore)
        End If
    End Sub

    Private Sub ImportaUtenzeAMCasaleseToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ImportaUtenzeAMCasaleseToolStripMenuItem.Click
        Dim FlussoF As CFlussoFatture

        FlussoF = New CFlussoFatture
        FlussoF.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.AMCASALESE
        ' Each step depends on the one before: posting happens only after the supplier's
        ' requirements pass and the file imports successfully.
        If FlussoF.VerificaRequisitiFlusso() Then
            If FlussoF.ImportaFile(Me) Then
                FlussoF.Contabilizza()
            End If
        End If
    End Sub

    Private Sub mnuUtenteCorrente_Click(sender As System.Object, e As System.EventArgs) Handles mnuUtenteCorrente.Click
        Dim Utente As CUtente

        Utente = MainController.LinkUtenteCorrente
        MostraUtente(Utente)
    End Sub

    Private Sub mnuBackupDati_FileTesto_Click(sender As System.Object, e As System.EventArgs) Handles mnuBackupDati_FileTesto.Click
        DoBackup(False)
    End Sub

    Private Sub mnuSchedeLavori_Elenco_Click(sender As System.Object, e As System.EventArgs) Handles mnuSchedeLavori_Elenco.Click
        MostraSchedeLavori()
    End Sub

    Private Sub mnuSchedeLavori_Informazioni_Click(sender As System.Object, e As System.EventArgs) Handles mnuSchedeLavori_Informazioni.Click
        Dim frmInfo As New frmSchedeLavori_Informazioni

        frmInfo.ShowDialog()
    End Sub

    Private Sub mnuSchedeLavori_Servizio_Click(sender As System.Object, e As System.EventArgs) Handles mnuSchedeLavori_Servizio.Click
        MainGestoreServizi.ApriFormLicenzaServizio("SIN")
    End Sub

    ''' <summary>
    ''' An empty folder is passed, so the save dialog is shown for the single return; the form is
    ''' disabled while the download runs and any log is shown afterwards.
    ''' </summary>
    Private Sub mnuImportaCassettoFiscaleDaAdE_Singolo_Click(sender As System.Object, e As System.EventArgs) Handles mnuImportaCassettoFiscaleDaAdE_Singolo.Click
        Dim cf As String
        Dim log As New List(Of CMessaggio)

        cf = InputBox("Codice fiscale condominio", "CASSETTO FISCALE")

        If cf <> "" Then
            Me.Enabled = False
            Importa770DaCassettoFiscale(cf, "", log)
            If log.Count > 0 Then
                Dim frmMsg As New frmMessaggio
                frmMsg.Carica(eTipoFrmMessaggio.Log, log, "RIEPILOGO")
            End If
            Me.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Downloads the fiscal drawer for one tax code and, if text comes back, builds the 770 for the
    ''' previous year; messages from the drawer are also appended to the caller's log so batch runs
    ''' can show a single summary.
    ''' </summary>
    Public Sub Importa770DaCassettoFiscale(pCF As String, pSalvaAutomaticamenteInQuestaCartella As String, pLog As List(Of CMessaggio), Optional pNomeFile As String = "")
        Dim AnnoFiscale As Integer
        Dim Condominio As CCondominio
        Dim Cassetto As CFiscali_Cassetto
        Dim Modello As CFiscali_Modello_770
        Dim Fase As String

        ' The fiscal year is last year: while today's year is 2024, AnnoFiscale is 2023 and the
        ' download covers 01/01/2023 to 31/12/2024.
        AnnoFiscale = Today.Year - 1

        Condominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", pCF), CCondominio)
        ' When no condominium has this tax code, a new CCondominio holding only the code is used
        ' so the drawer can still be read.
        If AssignedAndSet(Condominio) Then

        Else
            Condominio = New CCondominio
            Condominio.CodiceFiscale = pCF
        End If

        Cassetto = New CFiscali_Cassetto
        Cassetto.LinkCondominio = Condominio
        Modello = New CFiscali_Modello_770

        Me.Cursor = Cursors.WaitCursor
        Fase = "CASSETTO FISCALE"

        With Cassetto
            ' The dates are built from day/month/year strings, so CDate reads them with the
            ' current culture's date format.
            If .Download(True, Fase, CDate("01/01/" & AnnoFiscale), CDate("31/12/" & AnnoFiscale + 1)) Then
                If Cassetto.Log.Count > 0 Then
                    Dim frmMsg As New frmMessaggio
                    frmMsg.Carica(eTipoFrmMessaggio.Log, Cassetto.Log, "LETTURA CASSETTO FISCALE")
                End If
                If Cassetto.Testo <> "" Then
                    ' The return value is not used here; the function's effects are the file, the
                    ' message and the printout.
                    ElaboraTestoCassettoFiscale(AnnoFiscale, Cassetto, pSalvaAutomaticamenteInQuestaCartella, pNomeFile)
                    Try
                        'ATTENZIONE: su alcuni sistemi questo comando manda segmentation fault senza lanciare una eccezione
                        Clipboard.SetText(Cassetto.Testo)
                    Catch ex As Exception

                    End Try
                End If
            End If
        End With
        If Cassetto.Log.Count > 0 Then
            LOG_CopiaInAltroLog(Cassetto.Log, pLog)
        End If

        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Batch import from a text file with one condominium per line as "taxcode;reference"; each 770
    ''' is saved in the chosen folder, named after the reference, and all logs are shown together at
    ''' the end.
    ''' </summary>
    Private Sub mnuImportaCassettoFiscaleDaAdE_Multiplo_Click(sender As System.Object, e As System.EventArgs) Handles mnuImportaCassettoFiscaleDaAdE_Multiplo.Click
        Dim col2 As String
        Dim col1 As String
        Dim s As String
        Dim ss() As String
        Dim i As Integer
        Dim n As Integer
        Dim fileCFs As String
        Dim fileOutput As String
        Dim log As New List(Of CMessaggio)
        Dim UltimaRiga As Boolean
        Dim Riferimento As String

        Me.dlgOpen.Filter = "Tutti i file|*.*"
        Me.dlgOpen.Title = "Selezionare il file con i C.F. da importare"
        Me.dlgOpen.FileName = ""
        Me.dlgOpen.Multiselect = False
        If Me.dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
            fileCFs = Me.dlgOpen.FileName

            Me.dlgFolder.Description = "Indicare la cartella dove salvare i file 770"
            If Me.dlgFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
                fileOutput = Me.dlgFolder.SelectedPath
                s = My.Computer.FileSystem.ReadAllText(fileCFs)
                ' Lines are split on CR only; the LF left at the start of the next piece is
                ' removed by Trim on the columns.
                ss = s.Split(vbCr)

                Me.Enabled = False

                n = UBound(ss)
                For i = 0 To n
                    UltimaRiga = False
                    ' For "80012345678;A12" col1 is "80012345678" and col2 "A12"; a line without
                    ' ";" uses the tax code as the reference too.
                    Dim SS2() As String = ss(i).Split(";")
                    col1 = SS2(0).Trim
                    If SS2.Length > 1 Then
                        col2 = SS2(1).Trim
                    Else
                        col2 = col1
                    End If

                    ' The first line whose first column is not numeric, including an empty
                    ' trailing line, ends the whole batch.
                    If Not IsNumeric(col1) Then
                        Exit For
                    End If

                    ' The counter counts every piece from the split, so a trailing empty piece is
                    ' included in the total shown.
                    s = "Condomino " & i + 1 & " / " & n + 1 & vbNewLine & vbNewLine & "Importo il C.F. " & col1
                    If col2 <> "" Then
                        s &= " (riferimento " & col2 & ")"
                    End If
                    s &= "?"
                    ' Answering No skips this line; a second No then stops the batch, while Yes
                    ' goes on to the next line.
                    If MSMsgBox(s, , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                        UltimaRiga = True
                        If MSMsgBox("Proseguo con il resto dei condomini da importare?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                            Exit For
                        End If
                    End If

                    If Not UltimaRiga Then
                        If col2 <> "" Then
                            Riferimento = col2
                        Else
                            Riferimento = col1
                        End If
                        ' The reference becomes the output file name, so a file is written as
                        ' "<folder>\A12.770" and not under the tax code.
                        Importa770DaCassettoFiscale(col1, fileOutput, log, Riferimento)
                    End If
                Next
                Me.Enabled = True

                If log.Count > 0 Then
                    Dim frmMsg As New frmMessaggio
                    frmMsg.Carica(eTipoFrmMessaggio.Log, log, "RIEPILOGO")
                End If
            End If
        End If
    End Sub

    Private Sub mnuCassettoFiscale_AttivaServizio_Click(sender As System.Object, e As System.EventArgs) Handles mnuCassettoFiscale_AttivaServizio.Click
        MainGestoreServizi.ApriFormLicenzaServizio("CAFI")
    End Sub


End Class
