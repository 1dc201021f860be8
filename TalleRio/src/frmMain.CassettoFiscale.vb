' Handlers behind the main form's menus for downloading fiscal drawer data per condominium,
' importing electronic and CSV invoices, converting P7M files to XML and XML files to PDF, and the
' handover export, import and forms. Most handlers first check a service licence through
' MainGestoreServizi. They then collect input through dialogs such as condominium selection, date
' prompts, folder pickers and file pickers, and pass the work to helper classes. Per-item outcomes
' are gathered as CMessaggio entries and shown together in one frmMessaggio at the end. The
' dlgOpen and dlgFolder dialogs are shared by several handlers, so each handler resets their
' filter, title and file name before showing them.
Imports TMaxNamedPipes
Imports System.Data.SqlClient
Imports TalleRio.COMMESSEEnums
Imports Ionic.Zip
Imports TalleRio.FunzioniCommesse
Imports System.IO.Ports

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "CASSETTO FISCALE"

    ''' <summary>
    ''' Drives the whole download. It checks the service, asks for condominiums, a start date, an
    ''' end date and a target folder, then downloads each condominium's data into that folder. Every
    ''' cancellation point exits without downloading. Messages from each condominium's download log
    ''' are merged into logCassettoFiscale, which is shown at the end only if it holds at least one
    ''' entry.
    ''' </summary>
    Private Sub ScaricaCassettoFiscale(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim dataDal As Date
        Dim dataAl As Date
        ' Collects the messages of all condominiums; each iteration appends that cassett's log
        ' here.
        Dim logCassettoFiscale As New List(Of CMessaggio)
        ' Set only when a download fails and the object reports a serious error. It is never
        ' reset, so one serious error stops every remaining condominium.
        Dim blnErroreGrave As Boolean
        Dim lMsg As CMessaggio

        Dim aziendaDralelin As Boolean = False

        ' In debugging mode, when the installed studio reports IsDralelin, the service checks are
        ' skipped. From here on, aziendaDralelin only means that the download may proceed.
        If MainController.IsDebugging Then
            If MainInstaller.AnagraficaStudio.IsDralelin() Then aziendaDralelin = True
        End If

        If Not aziendaDralelin Then
            ' Online service data is refreshed before the licence checks below, so those checks
            ' read the current activation state.
            MainGestoreServizi.ScaricaDatiOnline()

            ' The download is allowed if the "CAFI" service is usable, or if both "ADE" and
            ' "ADECAFI" are usable together.
            aziendaDralelin = MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "CAFI") OrElse _
                (MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "ADE") AndAlso MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "ADECAFI"))

            If Not aziendaDralelin Then
                MSMsgBox("Per utilizzare questa funzione è necessario richiedere l'attivazione dei servizi di lettura del ""Cassetto Fiscale"", operazione annullata", , MsgBoxStyle.Exclamation)
            End If
        End If


        If aziendaDralelin Then
            Dim condomini As CPerCollection
            ' If the selection is cancelled or returns no condominiums, COLL_IsNotEmpty is false
            ' and nothing else happens except the final log check, which finds an empty log.
            condomini = SelezionaCondomini(Me, Nothing, True, False, , , , eTipoSceltaCollection.Condomini_VisualizzazioneCassettoFiscale, , , True)
            If COLL_IsNotEmpty(condomini) Then
                Dim frmMsg As New frmChiediData
                ' The default start date is January 1 of the previous year. An empty result from
                ' the dialog is treated as a cancel by the check below.
                dataDal = frmMsg.Mostra("CASSETTO FISCALE", "Download cassatto fiscale", "Scarica i dati a partire dal", "01/01/" & Today.Year - 1)

                If dataDal <> Nothing Then
                    Dim frmMsg2 As New frmChiediData
                    ' The end date defaults to today, and the same empty-result check applies.
                    dataAl = frmMsg2.Mostra("CASSETTO FISCALE", "Download cassetto fiscale", "Scarica i dati fino al", Today.Date)

                    If dataAl <> Nothing Then
                        dlgFolder.Description = "Cartella dove salvare i file con i dati del cassetto fiscale"
                        If dlgFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
                            Dim strPercorso As String = dlgFolder.SelectedPath


                            ' The form is disabled while the loop runs so the user cannot start
                            ' other menu actions mid-download. It is re-enabled after the loop,
                            ' including when the loop exits early on a serious error.
                            Enabled = False

                            Dim lObjAttesa As New CProgressoOperazione
                            Dim IndiceCond As Integer = 0

                            ' The progress range runs from 0 to the number of selected
                            ' condominiums, with a step of 1.
                            lObjAttesa.Inizializza(True, 0, condomini.Count, 1)

                            Dim LCondominio As CCondominio

                            '   ciclo per ogni condominio
                            For Each LCondominio In condomini

                                Dim cassett As New CFiscali_Cassetto
                                ' The condominium must be linked before IsServizioUsabile and
                                ' Download run, since both work on the linked condominium.
                                cassett.LinkCondominio = LCondominio

                                '   controllo requisiti
                                If cassett.IsServizioUsabile(True, LCondominio.Nome) Then
                                    Dim dett As CFiscali_Cassetto_Dettaglio

                                    'aggiorno progressobar
                                    IndiceCond = IndiceCond + 1
                                    lObjAttesa.Aggiorna(IndiceCond, "CASSETTO FISCALE", LCondominio.Nome)

                                    ' Files are written under strPercorso for the period dataDal
                                    ' to dataAl. On success, the downloaded payments are available
                                    ' in cassett.Dettagli.
                                    If cassett.Download(True, LCondominio.Nome, dataDal, dataAl, strPercorso) Then

                                        If cassett.Dettagli.Count <> 0 Then
                                            'ok, è andato a buon fine
                                            Dim strDesc As String
                                            Dim curValore As Decimal
                                            Dim img As Image

                                            ' Each payment becomes one message line. For example,
                                            ' a month of 3 gives "Mese 0003", because Format pads
                                            ' to four digits.
                                            For Each dett In cassett.Dettagli
                                                strDesc = "Versamento del " & FormattaData(dett.Data, eTipoFormatoData.eTFD_Italiano)
                                                strDesc = strDesc & " - Tributo " & dett.LinkCodiceTributo.DescrizioneBreve
                                                strDesc = strDesc & " - Mese " & Format(dett.Mese, "0000")
                                                strDesc = strDesc & " - Anno " & dett.Anno

                                                ' The paid amount takes precedence. The offset
                                                ' amount is shown only when the paid amount is zero,
                                                ' and the amount part is left out entirely when both
                                                ' are zero.
                                                curValore = dett.ImportoVersato
                                                If curValore <> 0 Then
                                                    strDesc = strDesc & " - Importo " & FormattaValuta(curValore)
                                                Else
                                                    curValore = dett.ImportoCompensato
                                                    If curValore <> 0 Then
                                                        strDesc = strDesc & " - Importo " & FormattaValuta(curValore)
                                                    End If
                                                End If

                                                img = Nothing
                                                ' The message has no icon. Its source column joins
                                                ' the condominium name and fiscal code with " - ".
                                                lMsg = New CMessaggio(img, strDesc, FunzioniGlobali.Txt_ConcatenaStringa(LCondominio.Nome, LCondominio.CodiceFiscale, " - "))
                                                cassett.Log.Add(lMsg)
                                            Next

                                        End If
                                    Else
                                        blnErroreGrave = cassett.ErroreGraveDownload
                                    End If
                                End If

                                ' The log is copied for every condominium, including ones that
                                ' failed the requirements check or the download, so their messages
                                ' also reach the summary.
                                Call LOG_CopiaInAltroLog(cassett.Log, logCassettoFiscale)
                                ' Stops the loop after merging the failing condominium's log, so
                                ' that log still appears in the summary.
                                If blnErroreGrave Then Exit For
                            Next

                            Enabled = True
                            If Not lObjAttesa Is Nothing Then
                                lObjAttesa.Termina()
                            End If
                            ' Opens the chosen folder so the user sees the downloaded files, even
                            ' if the loop stopped early.
                            MSShell_ApriCartella(strPercorso, AppWinStyle.NormalFocus)
                        End If
                    End If
                End If
            End If
        End If


        If logCassettoFiscale.Count > 0 Then
            Dim fMessaggio As New frmMessaggio
            ' The title describes the requested period built from dataDal and dataAl.
            fMessaggio.Carica(eTipoFrmMessaggio.Info, logCassettoFiscale, _
                    "CASSETTO FISCALE", , "Lettura dati cassetto fiscale " & Data_TestoPeriodo(dataDal, dataAl, "dal ", " al "), _
                    "Dettagli")
        End If
    End Sub

    Private Sub mnuCassettoFiscale_Scarica_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCassettoFiscale_Scarica.Click
        ScaricaCassettoFiscale(sender, e)
    End Sub


    Private Sub mnuCassettoFiscale_Informazioni_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCassettoFiscale_Informazioni.Click

        Dim frmInfo As New frmCassettoFiscale_Informazioni
        frmInfo.Show()

    End Sub

#End Region

#Region "FATTURE TELEMATICHE"

    Private Sub mnuImportaGorlaEnergia_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuImportaGorlaEnergia.Click

        ' In debugging mode the importer is pointed at a fixed sample CSV; otherwise the user
        ' picks the file.
        Dim FGorlaEnergia As New CFattureTelematiche_GorlaEnergia
        Dim strFile As String

        If MainController.IsDebugging Then
            FGorlaEnergia.FileDaImportare = "C:\Progetti\Documenti\Tracciati importazione\Gorla Energia Srl\Esempio_ft_gorla_energia.csv"

        Else
            ' SelezionaFileFatture returns an empty string when nothing is chosen, and
            ' FileDaImportare is then left unset.
            strFile = FGorlaEnergia.SelezionaFileFatture("Riepilogo fatture|*.csv")
            If strFile <> "" Then
                FGorlaEnergia.FileDaImportare = strFile

            End If
        End If


        ' The importer object is handed to the shared IAF_Scarica routine, which performs the
        ' download and import.
        Me.IAF_Scarica(FGorlaEnergia, False, True)
    End Sub


#End Region

    Private Sub mnuModelliF24Telematici_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuModelliF24Telematici.Click

        F24_MostraFileTelematici(Me)

    End Sub

    Private Sub mnuBonificiTelematici_Click(sender As Object, e As EventArgs) Handles mnuBonificiTelematici.Click

        BONIFICI_MostraFileTelematici()

    End Sub

    Private Sub mnuLogDB_Click(sender As Object, e As EventArgs) Handles mnuLogDB.Click
        Dim LogDB As New CLogDB

        ' The database log opens filtered from yesterday onward.
        LogDB.DataInizio = Today.Date.AddDays(-1)
        LogDB.RichiamaModifica()
    End Sub

    Private Sub mnuFatturaElettronica_Informazioni_Click(sender As Object, e As EventArgs) Handles mnuFatturaElettronica_Informazioni.Click
        Dim frm As New frmFatturazioneElettronica_Informazioni
        frm.Show()
    End Sub

    Private Sub mnuFatturaElettronica_AttivaServizio_Click(sender As Object, e As EventArgs) Handles mnuFatturaElettronica_AttivaServizio.Click
        MainGestoreServizi.ApriFormLicenzaServizio("EFATT")
    End Sub

    Private Sub mnuCSV_ImportaIncassi_Click(sender As Object, e As EventArgs)

    End Sub


#Region "FATTURE ELETTRONICHE"

    Private Sub mnuIAF_FattureElettroniche_ImpostazioniGenerali_Click(sender As Object, e As EventArgs) Handles mnuIAF_FattureElettroniche_ImpostazioniGenerali.Click

        Dim iaf As New CFattureTelematiche_FattureElettroniche_ImpostazioniServizio

        ' After the settings dialog closes, AggiornaStatoIAF refreshes the invoice-service state
        ' shown by the main form so that any changed settings take effect.
        iaf.RichiamaModificaModale(Me)

        Call AggiornaStatoIAF()

    End Sub

    ''' <summary>
    ''' Builds an array of invoice file paths and passes it through
    ''' IAF_FatturaElettronica_ImportaFiles to IAF_Scarica. In debugging mode the paths are fixed
    ''' samples chosen by the installed studio; otherwise the user picks them.
    ''' </summary>
    Private Sub mnuIAF_FattureElettroniche_ImportaManuale_Click(sender As Object, e As EventArgs) Handles mnuIAF_FattureElettroniche_ImportaManuale.Click
        Dim files As String()

        If MainController.IsDebugging Then
            ' Stop breaks into the debugger here when one is attached.
            Stop

            If MainInstaller.AnagraficaStudio.IsIxnoto Then
                ReDim files(0)
                files(0) = "C:\Progetti\Clienti\Cliente01\fattura_01.xml"

            ElseIf MainInstaller.AnagraficaStudio.CodiceCliente = "002145" Then
                ReDim files(0)
                files(0) = "F:\Clienti\Cliente02\fattura_02.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsTalraNor Then
                ReDim files(0)
                files(0) = "F:\Clienti\Cliente03\fattura_03.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsBrisarix Then
                ReDim files(0)
                files(0) = "F:\Clienti\Cliente04\fattura_04.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsBralarex Then
                ReDim files(1)
                files(0) = "F:\Clienti\Cliente05\105 - CONGUAGLIO LAVORI - rif n. 3 - File XML.p7m"
                files(1) = "F:\Clienti\Cliente05\105 - CONGUAGLIO LAVORI - rif n. 3 - File XML.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsTornemex Then
                ReDim files(1)
                files(0) = "F:\Clienti\Cliente06\fatture per regola descrizione\fattura_06a.xml"
                files(1) = "F:\Clienti\Cliente06\fatture per regola descrizione\fattura_06b.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsDrasaRo Then
                ReDim files(0)
                files(0) = "F:\Clienti\Cliente07\fattura_07.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsTelleVia Then
                ReDim files(0)
                files(0) = "F:\Clienti\Cliente08\File XML.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsSelveRex Then

            ElseIf MainInstaller.AnagraficaStudio.IsGhirlanda Then
                ReDim files(0)
                files(0) = "F:\Clienti\Cliente09\fattura_09.xml.p7m"

            ElseIf MainInstaller.AnagraficaStudio.IsRalnoro Then
                ReDim files(1)
                files(0) = "F:\Clienti\Cliente10\fatture con sconto\fattura_10.xml"
                files(1) = "F:\Clienti\Cliente10\fatture con sconto\UNIACQUE.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsWelratia Then
                ReDim files(0)
                files(0) = "D:\Clienti\Cliente11\fattura_11.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsArchivioCAF Then
                ReDim files(4)
                files(0) = "F:\Clienti\Archivio CAF\e-fatt\fattura_12a.xml.p7m"
                files(1) = "F:\Clienti\Archivio CAF\e-fatt\fattura_12b.xml"
                files(2) = "F:\Clienti\Archivio CAF\e-fatt\fattura_12c.xml.p7m"
                files(3) = "F:\Clienti\Archivio CAF\e-fatt\fattura_12d.xml"
                files(4) = "F:\Clienti\Archivio CAF\e-fatt\fattura_12e.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsDralelin Then
                ReDim files(2)
                files(0) = "C:\Users\Utente\Documents\000_efatt\fattura_13.xml"
                files(1) = "C:\Users\Utente\Documents\000_efatt\nc_negativa_13.xml"
                files(2) = "C:\Users\Utente\Documents\000_efatt\nc_positiva_13.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsCynoLio Then
                ReDim files(0)
                files(0) = "C:\Progetti\Clienti\Cliente14\fattura_14.xml"

            ElseIf MainInstaller.AnagraficaStudio.Is646 Then
                ReDim files(1)
                files(0) = "F:\Clienti\000646\fattura_15a.xml"
                files(1) = "F:\Clienti\000646\fattura_15b.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsPrineRa Then
                ReDim files(0)
                files(0) = "F:\Clienti\Cliente16\fattura_16.xml"

            ElseIf MainInstaller.AnagraficaStudio.Is149 Then
                '   TEST

            ElseIf MainInstaller.AnagraficaStudio.IsAlvevik Then
                ReDim files(0)
                files(0) = "C:\Progetti\Clienti\Cliente17\fattura_17.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsQuatenex Then
                ReDim files(0)
                files(0) = "D:\Clienti\Cliente18\File XML.p7m"

            ElseIf MainInstaller.AnagraficaStudio.IsZalsazo Then
                ReDim files(0)
                files(0) = "C:\Progetti\Clienti\Cliente19\fattura_19.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsZalvaLio Then
                '   TEST
                ReDim files(1)
                files(0) = "C:\Progetti\Clienti\Cliente20\fattura_20a.xml"
                files(1) = "C:\Progetti\Clienti\Cliente20\fattura_20b.xml.p7m"

            ElseIf MainInstaller.AnagraficaStudio.IsBelvivan Then
                '   TEST
                ReDim files(1)
                files(0) = "C:\Progetti\Clienti\Cliente21\fattura_21a.xml"
                files(1) = "C:\Progetti\Clienti\Cliente21\fattura_21b.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsBridario Then
                '   TEST
                ReDim files(0)
                files(0) = "F:\Clienti\Cliente22\sconti\fattura_22.xml"

            ElseIf MainInstaller.AnagraficaStudio.IsQuadelio Then
                '   TEST
                ReDim files(0)
                files(0) = "d:\clienti\cliente23\fattura_23.xml"

            Else
                ' If no studio branch matches, nothing is imported.
                If MainController.IsDebugging Then Debugger.Break()
                Exit Sub
            End If

            Me.IAF_Scarica(Me.IAF_FatturaElettronica_ImportaFiles(files), False, False)

        Else
            Dim percorso As CParametroSistema

            ' The "Cartelle"/"Utenze" local parameter supplies the folder the file dialog opens
            ' in.
            percorso = MainInstaller.GetParametroLocale("Cartelle", "Utenze", True)

            dlgOpen.Filter = "File fatture|*.xml;*.p7m|Tutti i file|*.*"

            ' Multiple files can be selected only when the "EFATT" or "MDEFATT" service is usable
            ' on this workstation.
            dlgOpen.Multiselect = MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "EFATT") OrElse MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "MDEFATT")

            If dlgOpen.Multiselect Then
                dlgOpen.Title = "Selezionare i file con le fatture da importare"
            Else
                dlgOpen.Title = "Selezionare il file con le fatture da importare"
            End If

            dlgOpen.InitialDirectory = percorso.ValorePath
            dlgOpen.FileName = ""
            If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
                If dlgOpen.Multiselect Then
                    files = dlgOpen.FileNames
                Else
                    ' A single selection is wrapped in a one-element array, so the importer always
                    ' receives an array.
                    ReDim files(0)
                    files(0) = dlgOpen.FileName
                End If

                ' The multiselect flag is passed as IAF_Scarica's third argument, so the import is
                ' told whether a batch of files was chosen.
                Call Me.IAF_Scarica(Me.IAF_FatturaElettronica_ImportaFiles(files), False, dlgOpen.Multiselect)
            End If
        End If
    End Sub

#End Region



    Private Sub mnuImportaPIGC_Click(sender As Object, e As EventArgs) Handles mnuImportaPIGC.Click
        ' Both import forms open as MDI children, and only when PuòImportareDaAltriSoftware allows
        ' importing from other software.
        If PuòImportareDaAltriSoftware() Then
            Dim frm As New frmImportaDatiPIGC

            frm.MdiParent = Me
            frm.Show()
        End If
    End Sub

    Private Sub mnuImportaMunifex_Click(sender As Object, e As EventArgs) Handles mnuImportaMunifex.Click
        If PuòImportareDaAltriSoftware() Then
            Dim frm As New frmImportaDatiMunifex

            frm.MdiParent = Me
            frm.Show()
        End If
    End Sub


    Private Sub mnuIAF_FattureElettroniche_CollegatiAlSito_Click(sender As Object, e As EventArgs) Handles mnuIAF_FattureElettroniche_CollegatiAlSito.Click
        MainGestoreServizi.ApriPannelloCliente()
    End Sub


    Private Sub mnuCreazioneAutomaticaSpese_Click(sender As Object, e As EventArgs) Handles mnuCreazioneAutomaticaSpese.Click

        Dim RegC As New CFattureTelematiche_RegistrazioniManuali

        RegC.ApriSelezioneFattureDaElaborare()

    End Sub

    Private Sub mnuConvertiP7M_Xml_Click(sender As Object, e As EventArgs) Handles mnuConvertiP7M_Xml.Click
        ' Converts each selected P7M file into an XML file with the same name. Results are listed
        ' per file in one summary.
        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(True, "EFATT", True, , , True) Then
            Dim FileP7M As String()
            Dim lista As New List(Of CMessaggio)
            Dim lMsg As CMessaggio
            Dim strErrore As String = ""

            dlgOpen.Filter = "File p7m|*.p7m"
            dlgOpen.Multiselect = True
            dlgOpen.Title = "Selezionare i file P7M da convertire"
            dlgOpen.FileName = ""

            If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
                FileP7M = dlgOpen.FileNames()

                Dim img As Image
                Dim strOldFile As String
                Dim strNewFile As String = ""
                Dim strCaller As String = "Conversione P7M - Xml"

                For Each strOldFile In FileP7M
                    ' The output keeps the input path and changes only the extension, so
                    ' "a.xml.p7m" becomes "a.xml.xml" and "a.p7m" becomes "a.xml".
                    strNewFile = FILE_SostituisciEstensione(strOldFile, "xml")

                    ' Each file's entry starts with the error icon and is switched to the OK icon
                    ' only after a successful decode. Files whose target could not be deleted, or
                    ' whose decode failed, therefore keep the error icon.
                    img = My.Resources.Lvw_Errore16
                    lMsg = New CMessaggio(img, strOldFile, strCaller)
                    lista.Add(lMsg)

                    ' An existing output file is removed first. If that removal fails, decoding is
                    ' skipped, and FILE_Delete is given the message list and caller name.
                    If FILE_Delete(strNewFile, , lista, strCaller) Then
                        If Not OPENSSL_Decodifica(strOldFile, strNewFile, strErrore, True) Then
                            If strErrore <> "" Then
                                ' The decode error text is added as a separate indented line under
                                ' the file's entry.
                                lMsg = New CMessaggio(Nothing, " - " & strErrore, strCaller)
                                lista.Add(lMsg)
                            End If
                        Else
                            lMsg.Icona = My.Resources.Lvw_Ok16
                        End If
                    End If
                Next

                ' Every selected file adds an entry, so the summary appears whenever at least one
                ' file was chosen.
                If lista.Count > 0 Then
                    Dim fMsg As New frmMessaggio

                    fMsg.Carica(eTipoFrmMessaggio.Info, lista, _
                            "CONVERSIONE P7M - XML", , "Risultato operazione", _
                            "Dettagli")
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Renders each selected XML file to PDF through XML_To_PDF and shows a wait window with a
    ''' counter while it works.
    ''' </summary>
    Private Sub mnuCreaPDFdaXml_Click(sender As Object, e As EventArgs) Handles mnuCreaPDFdaXml.Click
        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(True, "EFATT", True, , , True) Then
            Dim FileXml As String()
            Dim lista As New List(Of CMessaggio)
            Dim lMsg As CMessaggio

            dlgOpen.Filter = "File xml|*.xml"
            dlgOpen.Multiselect = True
            dlgOpen.Title = "Selezionare i file XML da trasformare in PDF"
            dlgOpen.FileName = ""

            If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
                FileXml = dlgOpen.FileNames()

                Dim strCaller As String = "Conversione XML - PDF"

                Dim frmAtt As New frmAttesa
                Dim strOldFile As String
                Dim strNewFile As String
                Dim img As Image
                Dim TotFile As Integer
                Dim cont As Integer = 0

                ' UBound gives the last index, so three selected files give TotFile 3 and messages
                ' from "Elaborazione file 1/3" to "3/3".
                TotFile = UBound(FileXml) + 1

                For Each strOldFile In FileXml
                    cont = cont + 1
                    frmAtt.Mostra("Elaborazione file " & cont & "/" & TotFile, "")
                    strNewFile = FILE_SostituisciEstensione(strOldFile, "pdf")

                    ' The entry starts with the error icon and becomes OK only when XML_To_PDF
                    ' returns true. XML_To_PDF also receives the message list and caller name.
                    img = My.Resources.Lvw_Errore16
                    lMsg = New CMessaggio(img, strOldFile, strCaller)
                    lista.Add(lMsg)

                    If XML_To_PDF(strOldFile, , , lista, strCaller) Then
                        lMsg.Icona = My.Resources.Lvw_Ok16
                    End If
                Next

                ' The wait window is closed before the summary so it does not cover it.
                frmAtt.Close()

                If lista.Count > 0 Then
                    Dim fMsg As New frmMessaggio

                    fMsg.Carica(eTipoFrmMessaggio.Info, lista, _
                            "CONVERSIONE XML - PDF", , "Risultato operazione", _
                            "Dettagli")
                End If
            End If
        End If
    End Sub

#Region "PASSAGGIO di CONSEGNE"

    Private Sub mnuPassaggioConsegne_Esporta_Click(sender As Object, e As EventArgs) Handles mnuPassaggioConsegne_Esporta.Click
        PassaggioConsegne_ApriEsportazione()
    End Sub

    Private Sub mnuPassaggioConsegne_Importa_Click(sender As Object, e As EventArgs) Handles mnuPassaggioConsegne_Importa.Click

        ' Importing a handover requires every other window to be closed. ChiudiFormSuperflui
        ' closes what it can, and the import stops if any window besides the main form is still
        ' open.
        ChiudiFormSuperflui()

        If My.Application.OpenForms.Count > 1 Then
            MSMsgBox("Per poter importare i dati di un passaggio di consegne è necessario che tutte le schermate del programma siano chiuse", , MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "GECOCAN", True, , , True, "PASSAGGIO DI CONSEGNE") Then


            ' The import object is attached to a CPassaggioConsegne, and that object is set on
            ' MainDB before the modal import editor opens.
            Dim obj As New CPassaggioConsegne()
            Dim objImporta As New CPassaggioConsegne_Importa

            obj.Importa = objImporta

            MainDB.PassaggioConsegne = obj
            objImporta.RichiamaModificaModale()

        End If

    End Sub

    Private Sub mnuPassaggioConsegne_ModuloCessione_Click(sender As Object, e As EventArgs) Handles mnuPassaggioConsegne_ModuloCessione.Click
        Dim Condomini As CPerCollection

        ' The cessione and acquisizione forms share the same flow: the user selects condominiums
        ' with a purpose-specific selection type, and the print runs only when at least one is
        ' chosen.
        Condomini = SelezionaCondomini(Me, Nothing, , , , , , eTipoSceltaCollection.PassaggioConsegne_Cessione, , , True)

        If COLL_IsNotEmpty(Condomini) Then
            MainGestoreServizi.StampaPassaggioConsegne(eGS_TipoOrdine.eGS_StampaModuloCessione, Condomini)
        End If

    End Sub

    Private Sub mnuPassaggioConsegne_ModuloAcquisizione_Click(sender As Object, e As EventArgs) Handles mnuPassaggioConsegne_ModuloAcquisizione.Click
        Dim Condomini As CPerCollection

        Condomini = SelezionaCondomini(Me, Nothing, , , , , , eTipoSceltaCollection.PassaggioConsegne_Acquisizione, , , True)

        If COLL_IsNotEmpty(Condomini) Then
            MainGestoreServizi.StampaPassaggioConsegne(eGS_TipoOrdine.eGS_StampaModuloAcquisizione, Condomini)
        End If
    End Sub

#End Region


    Private Sub mnuImportaGEONORDEST_Click(sender As Object, e As EventArgs) Handles mnuImportaGEONORDEST.Click
        Dim flussoGeo As New CFlussoFatture

        flussoGeo.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.GEONORDEST
        ' The three steps run in order, and each runs only if the previous one succeeded. Posting
        ' to the accounts runs only after a successful file import.
        If flussoGeo.VerificaRequisitiFlusso Then
            If flussoGeo.ImportaFile(Me) Then
                flussoGeo.Contabilizza()
            End If
        End If
    End Sub

    Private Sub mnuIAF_FattureElettroniche_ImpostazioniPC_Click(sender As Object, e As EventArgs) Handles mnuIAF_FattureElettroniche_ImpostazioniPC.Click

        Dim iaf As New CFattureTelematiche_FattureElettroniche_ImpostazioniServizio_PC

        ' This dialog receives the clicked menu item as its owner. AggiornaStatoIAF then refreshes
        ' the service state, as it does after the general settings.
        iaf.RichiamaModificaModale(sender)
        Call AggiornaStatoIAF()

    End Sub


End Class
