' Partial code of the main form that handles startup, the status strip, menu state, a set of menu
' and toolbar commands, and shutdown. Inizializza hooks unhandled UI-thread exceptions into the
' log, sets the settings and log file locations, and succeeds only when installation completes.
' AggiornaStatusStrip_LblBackupOnline and the two AggiornaStatoMenu methods recompute control
' visibility and state from licences, configuration and local parameters, so they can be called
' again whenever those change. Most Mostra methods load a CPerCollection by element type and title
' and open it through MainController.CreaForm, owned by the first open form. Closing checks for
' running online work, confirms, runs the automatic backup and then ends the process.
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Menu items, separators and status labels declared WithEvents so that Handles clauses can
    ''' bind to them; the methods below change their Visible, Enabled, Text, Image and BackColor.
    ''' </summary>
    Friend WithEvents mnuImportaBuffetti_EsportaSQL As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaGestionaleCondominioCloud As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem19 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuScaricaDaBancoPosta As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFiscali_RiepilogoCrediti As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem42 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSmartSupportDylog_MenuAssistenza As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSmartSupportDylog_MenuProdotto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem46 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblBackupOnline As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblVersione As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuMultidialogo_ListaFlussi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMultidialogo_FlussiWeb As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMultidialogo_NuovoFlusso As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMultidialogo_ImportazioniProgramma As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIAF_Multidialogo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMultidialogo_AccediAlsito As System.Windows.Forms.ToolStripMenuItem

''' <summary>
''' While debugging, execution halts at Stop and the metadata is then rebuilt for a fixed
''' registration model. Otherwise the user must confirm and pick one model, and only that model is
''' rebuilt (blnSingola True, no class or property filter). If the pick returns nothing, no rebuild
''' happens.
''' </summary>
Private Sub mnuFixStruttura_SingolaClasse_Click(sender As System.Object, e As System.EventArgs) Handles mnuFixStruttura_SingolaClasse.Click
    If MainController.IsDebugging Then
        Stop
        Dim mRegistr As New CRegistrazioneContabile
        MainDB.CostruisciMetadati(blnTutti:=False, blnEscludiClassiSenzaTabelle:=False, pStringaNomeClassi:="", pStringaPropertyName:="", blnSingola:=True, pClasse:=Nothing, pModello:=mRegistr)
    Else
        If MsgBoxAggiornaStrutturaDB() = MsgBoxResult.Yes Then

            Dim mObjScelto As CPerElement = MainDB.ScegliSingoloModello
            If Assigned(mObjScelto) Then
                MainDB.CostruisciMetadati(blnTutti:=False, blnEscludiClassiSenzaTabelle:=False, pStringaNomeClassi:="", pStringaPropertyName:="", blnSingola:=True, pClasse:=Nothing, pModello:=mObjScelto)
            End If
        End If
    End If
End Sub

#Region "FUNZIONI PER DETERMINARE I TEMPI DI SCRITTURA DI UN TESTO RICEVUTO IN INPUT (IN MODO DA FAR COINCIDERE I TEMPI DI SCRITTURA DELL'AUDIO)"

    Public Function getParagraphByCoOrdinate() As String
        Exit Function

    End Function

    Public Shared Function GetTextFromPDF(PdfFileName As String, pPagina As Integer, pDistanzaDaSinistra As Double, pDistanzaDalfondo As Double, pLarghezza As Double, pAltezza As Double) As String

    End Function

    ''' <summary>
    ''' Prints two fixed test lines on one page. Each line's Y is the top margin plus rowCount times
    ''' the font height, so with a margin of 100 and a height of 16 the lines land at 100 and 116.
    ''' </summary>
    Private Sub pd_PrintPage(ByVal sender As System.Object, ByVal ev As System.Drawing.Printing.PrintPageEventArgs)

        Dim printFont As Font
        Dim YPos As Single = 0
        Dim rowCount As Integer = 0
        Dim leftMargin As Single = ev.MarginBounds.Left
        Dim TopMargin As Single = ev.MarginBounds.Top
        Dim num As String
        Dim mFormato As New StringFormat

        printFont = New Font("Arial", 10)

        num = "test stampa riga 1"
        YPos = TopMargin + (rowCount * printFont.GetHeight(ev.Graphics))
        ev.Graphics.DrawString(num, printFont, Brushes.Black, leftMargin, YPos, mFormato)
        rowCount = rowCount + 1

        num = "test stampa riga 2"
        YPos = TopMargin + (rowCount * printFont.GetHeight(ev.Graphics))
        ev.Graphics.DrawString(num, printFont, Brushes.Black, leftMargin, YPos, mFormato)

        ' Setting HasMorePages to False ends the job after this page. The font and format are
        ' created on each call, so they are disposed here.
        ev.HasMorePages = False
        mFormato.Dispose()
        printFont.Dispose()
    End Sub

    ''' <summary>
    ''' Acts only while debugging, where it simulates a click on the manual e-invoice import menu
    ''' item so that item's handler runs.
    ''' </summary>
    Private Sub cmdTest_Click(sender As System.Object, e As System.EventArgs) Handles cmdTest.Click


        If MainController.IsDebugging = True Then

            mnuIAF_FattureElettroniche_ImportaManuale.PerformClick()
        End If

    End Sub

#End Region


    Private Sub mnuFattureFornitori_Click(sender As System.Object, e As System.EventArgs) Handles mnuFattureFornitori.Click
        FunzioniEStampeBralaTix.MostraFattureFornitori(Me)
    End Sub

    Private Sub mnuInteressiDiMora_Click(sender As System.Object, e As System.EventArgs) Handles mnuInteressiDiMora.Click
        Dim mObj As New CInteressiDiMora
        mObj.RichiamaModifica()
    End Sub

    Private Sub ToolStripButton4_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripButton4.Click
        MostraAnagrafiche()
    End Sub

    ''' <summary>
    ''' Assigns a name value before GetDettagli, which is called with ordering by condominium. The
    ''' name is then cleared, so the editor opens with an empty name.
    ''' </summary>
    Private Sub MostraAnagrafiche()
        Dim mObj As New CAnagrafiche
        mObj.Nominativo = "dsfgoierotot"

        mObj.GetDettagli(True, FunzioniEStampeBralaTix.eTipoOrdinamento.eTO_Condominio)
        mObj.Nominativo = ""
        mObj.RichiamaModifica()
    End Sub

    Private Sub MostraCondomini()
        Dim mObj As New CCondomini
        mObj.RichiamaModifica()
    End Sub

    ''' <summary>
    ''' Same list pattern as the other Mostra methods: a collection loaded by type and title, shown
    ''' by CreaForm with Application.OpenForms(0) as the owner, which requires at least one open
    ''' form.
    ''' </summary>
    Private Sub MostraEsercizi()
        Dim mColl As New CPerCollection(True)
        mColl.CaricaElementi(GetType(CEsercizio), "Elenco Esercizi")
        MainController.CreaForm(mColl, , , Application.OpenForms(0))
    End Sub

#Region "INIZIALIZZAZIONI"
    ''' <summary>
    ''' Registered in Inizializza for Application.ThreadException. It writes unhandled UI-thread
    ''' exceptions to the log as errors, with source, message and stack trace. Because the event is
    ''' handled, Windows Forms shows no default error dialog and the message loop goes on.
    ''' </summary>
    Public Sub OnException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)

        MainController.ScriviLog(pTipoLog:=TipoLog.Errore, pDescrizione:="NON GESTITO: chiamato da " & e.Exception.Source.ToString, pErrore:=e.Exception.Message, pDumpErrore:=e.Exception.StackTrace)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Hooks the exception handler before anything else, so later failures are logged. The settings
    ''' path and the two XML file names are assigned before XMLLogFile is read. Returns False if
    ''' that file is Nothing or if CompletaInstallazione fails, and True only after installation
    ''' completes.
    ''' </summary>
    Public Function Inizializza() As Boolean

        AddHandler Application.ThreadException, AddressOf Me.OnException

        MainController.PathXMLIni = Application.StartupPath
        MainController.NomeFileXMLIni = "MSInfoXMLIni.xml"
        MainController.NomeFileXMLLog = "MSInfoXMLLog.xml"

        MainController.SplashForm = GetType(frmSplashELogIn)
        MainDB.ProvaACorreggereErrori = True

        Dim mNomeBackup As String = MainController.XMLLogFile

        If MainController.XMLLogFile Is Nothing Then
            If MainController.IsDebugging Then Stop
            Return False
        End If

        If MainInstaller.CompletaInstallazione() Then

            ' The version label is written only when the status strip has items. It shows the
            ' archive version stored in the database next to the executable version.
            If StatusStrip.Items.Count > 0 Then
                lblVersione.Text = "Archivio (" & MainInstaller.ParametriDiVersione.VersioneAttualeNelDB & ") - Programma (" & MainInstaller.ParametriDiVersione.VersioneEseguibile & ")"
            End If

            Return True
        End If

        Return False

    End Function


    ''' <summary>
    ''' Computes the label in two stages. Visibility requires the configuration flag, a non-demo
    ''' licence, a backup service object and no named server service usable today. Text and icon
    ''' then come either from the service status, when this workstation's licence check fails, or
    ''' from the age of the last remote backup.
    ''' </summary>
    Public Sub AggiornaStatusStrip_LblBackupOnline(ByVal pVerificaLicenzaOnline As Boolean)
        Dim mMSG As String

        Dim mGestoreBackup As CGestoreBackup = MainController.GetGestoreBackup()

        Dim mCondiviServizio As CGestoreServizi_Principale = mGestoreBackup.GetServizio()
        Dim mEseguiBackupOnline As Boolean = gConfigurazioneVersione.IsBackupOnlineVisibile

        If MainGestoreServizi.GetLicenzaGeCo().IsLicenzaDemo = True Then mEseguiBackupOnline = False

        If mEseguiBackupOnline = True Then
            mEseguiBackupOnline = mEseguiBackupOnline And mCondiviServizio IsNot Nothing
        End If

        If mEseguiBackupOnline = True Then
            ' When this named service exists and is usable on today's date, the remote-backup
            ' label is hidden.
            Dim mServizioServerTBox As CGestoreServizi_Principale = MainGestoreServizi.GetServizioPrincipale("TBOX", False, False)
            If mServizioServerTBox IsNot Nothing Then
                If mServizioServerTBox.IsUsabile(pData:=Today.Date) = True Then
                    mEseguiBackupOnline = False
                End If
            End If
        End If
        lblBackupOnline.Visible = mEseguiBackupOnline


        Dim mNumeroGiorni As Integer


        'gestione licenze backup
        Dim mGestoreServizi As CGestoreServizi = MainGestoreServizi()

        ' Licence check for the backup service's type on this workstation; a failure shows the
        ' service's own status description and icon instead of a backup date.
        Dim mOkLicenza As Boolean = mGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, mCondiviServizio.LinkTipo.Valore, False, False, Nothing, False, "", False, False)
        If Not mOkLicenza Then

            Dim mStatoServizio As Struct_InfoStatoServizio = mCondiviServizio.GetStatoServizio(True)

            mMSG = mStatoServizio.Descrizione

            lblBackupOnline.Image = mStatoServizio.Icona
            lblBackupOnline.BackColor = Color.Transparent
        Else
            Dim mDataUltimoBackupOnline As Date = mGestoreBackup.GetDataUltimoBackupOnlineGlobale

            mMSG = "Ultimo ""Backup remoto"":"

            ' Date.MinValue stands for a remote backup that never ran, shown with the error icon
            ' on a yellow background.
            If mDataUltimoBackupOnline = Date.MinValue Then
                mMSG &= " mai eseguito!"

                lblBackupOnline.Image = My.Resources.Lvw_Errore16
                lblBackupOnline.BackColor = Color.Yellow
            Else
                ' Number of days N, read from the local Backup parameters, against which the age
                ' of the last backup is measured.
                mNumeroGiorni = MainInstaller.GetParametroLocale("Backup", "GiorniOnline").ValoreNumerico

                mMSG &= " " & FormattaData(mDataUltimoBackupOnline, eTipoFormatoData.eTFD_ItalianoCortoDataOra)

                Dim mDaData As DateTime = mDataUltimoBackupOnline
                ' Counts calendar-day boundaries between the backup date and today, ignoring the
                ' time of day.
                Dim mNumGG As Integer = DateDiff(Microsoft.VisualBasic.DateInterval.Day, mDaData, Date.Today)
                ' With N = 3: if online backup is off or N is 0, the normal icon is shown. An age
                ' of 7 days or more, that is at least 2N+1, shows the error icon. An age of 5 or 6
                ' days, over N+1, shows the warning icon. From 0 to 4 days the normal icon stays.
                If MainInstaller.GetParametroLocale("Backup", "AttivoOnline").ValoreBooleano = False OrElse mNumeroGiorni = 0 Then
                    lblBackupOnline.Image = My.Resources.DatabaseBackup16
                    lblBackupOnline.BackColor = Color.Transparent
                ElseIf mNumGG >= (mNumeroGiorni * 2) + 1 Then
                    lblBackupOnline.Image = My.Resources.Lvw_Errore16
                    lblBackupOnline.BackColor = Color.Yellow
                ElseIf mNumGG > mNumeroGiorni + 1 Then
                    lblBackupOnline.Image = My.Resources.Lvw_Warning16
                    lblBackupOnline.BackColor = Color.Yellow
                Else
                    lblBackupOnline.Image = My.Resources.DatabaseBackup16
                    lblBackupOnline.BackColor = Color.Transparent
                End If


            End If
        End If

        lblBackupOnline.Text = mMSG


    End Sub


    ''' <summary>
    ''' The two items are shown only when the licence is not a demo, the province of the studio's
    ''' first address is "ms" or "sp" (case-insensitive), and the configured brand matches. The flag
    ''' is assigned directly to Visible.
    ''' </summary>
    Public Sub AggiornaStatoMenuServiziAggiuntivi()

        Dim mNasconderePiu As Boolean

        mNasconderePiu = False
        Dim mIndirizzoStudio As New CIndirizzo
        ' With no addresses, an empty new CIndirizzo remains, so the province test fails and the
        ' items stay hidden.
        If MainInstaller.AnagraficaStudio.Indirizzi.Count > 0 Then
            mIndirizzoStudio = CType(MainInstaller.AnagraficaStudio.Indirizzi(0), CIndirizzo)
        End If
        If MainGestoreServizi.GetLicenzaGeCo.IsLicenzaDemo = False Then
            If mIndirizzoStudio.Provincia <> "" Then
                Select Case mIndirizzoStudio.Provincia.ToLower
                    Case "ms"
                        mNasconderePiu = True
                    Case "sp"
                        mNasconderePiu = True
                End Select
            End If
        End If
        mNasconderePiu = mNasconderePiu AndAlso gConfigurazioneVersione.File.Versione = eBrand.GeCoMAX

        mnuServiziAggiuntivi.Visible = mNasconderePiu
        ToolStripMenuItem66.Visible = mNasconderePiu
    End Sub


    ''' <summary>
    ''' The main items are enabled only when at least one supplier catalogue is available and at
    ''' least one licence exists after reloading. The web-flows item, separator and parent menu also
    ''' need the configuration flag. The accounting items also need the documents service to be
    ''' usable and licences from its supplier.
    ''' </summary>
    Public Sub AggiornaStatoMenuPostalizzazione()
        Dim mListaCCF As CPerCollection = MainPostalizzazione.GetCataloghiFornitoriServizioDisponibili

        ' Licences are reloaded before counting, so the result reflects their current state.
        MainPostalizzazione.Licenze.Carica(True)
        Dim mContieneLicenzaMD As Boolean = MainPostalizzazione.Licenze.Count > 0
        Dim mTeSt As Boolean = (mListaCCF.Count > 0) AndAlso mContieneLicenzaMD

        mnuMultidialogo_AccediAlsito.Enabled = mTeSt
        mnuMultidialogo_ListaFlussi.Enabled = mTeSt
        mnuMultidialogo_ImportazioniProgramma.Enabled = mTeSt
        mnuMultidialogo_NuovoFlusso.Enabled = mTeSt

        Dim mAbilitaPostalizzazione As Boolean = mTeSt AndAlso gConfigurazioneVersione.IsPostalizzazioneMDVisibile
        mnuMultidialogo_FlussiWeb.Visible = mAbilitaPostalizzazione AndAlso mTeSt
        gConfigurazioneVersione.IsPostalizzazioneMDVisibile()
        ToolStripSeparator7.Visible = mAbilitaPostalizzazione AndAlso mTeSt
        mnuIAF_Multidialogo.Visible = mAbilitaPostalizzazione AndAlso mTeSt

        Dim mEsisteServizioDP As Boolean
        mEsisteServizioDP = mTeSt AndAlso MainPostalizzazione.IsServizioDocumentiPostaliUsabile
        mEsisteServizioDP = mEsisteServizioDP AndAlso MainPostalizzazione.EsistonoLicenzeForniteDa(MainPostalizzazione.GetCatalogoFornitoreServizioDP)

        mnuContabilizzaDP.Visible = mEsisteServizioDP AndAlso mTeSt
        ToolStripMenuItem12.Visible = mEsisteServizioDP AndAlso mTeSt

    End Sub

    Public Sub MostraBanche()
        Dim mColl As New CPerCollection(True)
        mColl.CaricaElementi(GetType(CBanca), "Elenco Banche", True)
        MainController.CreaForm(mColl, , , Application.OpenForms(0))
    End Sub

    Private Sub ToolStripButton6_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripButton6.Click
        MostraTabelleMillesimali()
    End Sub

    ''' <summary>
    ''' Result limiting is turned off before loading, unlike lists such as Esercizi that keep the
    ''' default.
    ''' </summary>
    Public Sub MostraTabelleMillesimali()
        Dim mColl As New CPerCollection(True)
        mColl.LimitaRecordRisultati = False
        mColl.CaricaElementi(GetType(CTabellaMillesimale), "Elenco Tabelle")
        MainController.CreaForm(mColl, , , Application.OpenForms(0))
    End Sub

    Public Sub MostraAssemblee()
        Dim mColl As New CPerCollection(True)
        mColl.CaricaElementi(GetType(CAssemblea), "Elenco assemblee")
        MainController.CreaForm(mColl, , , Application.OpenForms(0))
    End Sub

    ''' <summary>
    ''' A new empty CCondominio is added to the Condomini collection before the editor opens.
    ''' </summary>
    Public Sub MostraUnitàImmobiliari()
        Dim mObjUI As New CUnitàImmobiliari
        mObjUI.Condomini.AggiungiNuovo(New CCondominio)

        mObjUI.RichiamaModifica()
    End Sub

    Private Sub ToolStripButton8_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripButton8.Click

        MostraUnitàImmobiliari()

    End Sub

    Private Sub ToolStripButton9_Click(sender As System.Object, e As System.EventArgs) Handles ToolStripButton9.Click
        MostraPianoDeiConti(sender)
    End Sub

    ''' <summary>
    ''' Opens the chart-of-accounts editor; the sender and the optional condominium code and year id
    ''' are not passed on.
    ''' </summary>
    Public Sub MostraPianoDeiConti(ByVal pSender As Object, Optional ByVal pCodCond As String = "", Optional ByVal pIdEsercizio As Integer = 0)
        Dim mObj As New CPianoDeiConti
        mObj.RichiamaModifica()
    End Sub
#End Region

    ''' <summary>
    ''' Returns silently when the current user fails the permission check. The sort order,
    ''' deactivation date descending then username, is added after CaricaElementi, and Carica is
    ''' then called so the rows load with it.
    ''' </summary>
    Public Sub MostraUtenti()

        If MainController.LinkUtenteCorrente().PuòGestireUtenti(True, False) = False Then Exit Sub
        Dim mColl As New CPerCollection(True)
        mColl.CaricaElementi(GetType(CUtente), "Utenti")
        mColl.ListaOrdinamenti.Add("Data_Disattivazione DESC")
        mColl.ListaOrdinamenti.Add("Username_")
        mColl.Carica()
        MainController.CreaForm(mColl, , , Application.OpenForms(0))

    End Sub

    ''' <summary>
    ''' Same permission gate as MostraUtenti but with True as the second argument, then opens the
    ''' given user's editor.
    ''' </summary>
    Public Sub MostraUtente(ByRef pUtente As CUtente)

        If MainController.LinkUtenteCorrente().PuòGestireUtenti(True, True) = False Then Exit Sub

        pUtente.RichiamaModifica()

    End Sub

    Public Sub MostraGruppi()
        If MainController.LinkUtenteCorrente().PuòGestireUtenti(True, False) = False Then Exit Sub
        Dim mColl As New CPerCollection(True)
        mColl.CaricaElementi(GetType(CGruppoUtente), "Gruppi Utenti", True)
        MainController.CreaForm(mColl, , , Application.OpenForms(0))
    End Sub

    ''' <summary>
    ''' Unlike most lists here, the collection receives the form as a second constructor argument,
    ''' and the sender is passed to CreaForm.
    ''' </summary>
    Public Sub MostraCatalogoTesti(ByVal sender As Object)
        Dim mColl As New CPerCollection(True, Me)

        mColl.CaricaElementi(GetType(CCatalogoTesti), "Catalogo dei Testi", True)
        MainController.CreaForm(mColl, , sender, Application.OpenForms(0))

    End Sub

    Public Sub MostraGruppiRate()
        Dim mObj As New CGruppiRate
        mObj.RichiamaModifica()
    End Sub

    Public Sub MostraRegoleDiRipartizione()
        Dim mColl As New CPerCollection(True)
        mColl.LimitaRecordRisultati = False
        mColl.CaricaElementi(GetType(CRegolaDiRipartizione), "Elenco regole di ripartizione")
        MainController.CreaForm(mColl, , , Application.OpenForms(0))
    End Sub

    Private Sub cmdGruppiRate_Click(sender As System.Object, e As System.EventArgs) Handles cmdGruppiRate.Click
        MostraGruppiRate()
    End Sub

    Private Sub cmdConsuntivo_Click(sender As System.Object, e As System.EventArgs) Handles cmdConsuntivo.Click
        MostraRegistrazioniDettagli(sender)
    End Sub

    Public Sub MostraSituazioneMorosi()
        Dim mColl As New CPerCollection(True)

        mColl.LimitaRecordRisultati = False
        mColl.CaricaElementi(GetType(CMoroso), "Lista morosi")
        MainController.CreaForm(mColl, , , Application.OpenForms(0))

    End Sub

    ''' <summary>
    ''' CreaForm receives a CAddebitaUtenza object directly instead of a loaded collection.
    ''' </summary>
    Public Sub MostraAddebitaUtenza()
        Dim mFormAddebUtenza As New CAddebitaUtenza
        MainController.CreaForm(mFormAddebUtenza, , , Application.OpenForms(0))
    End Sub


    Public Sub MostraRegistrazioniDettagli(ByVal sender As Object)
        Dim mColl As New CPerCollection(True, Me)

        mColl.LimitaRecordRisultati = False
        mColl.CaricaElementi(GetType(CRegistrazioneContabile_Dettaglio), "Registrazioni dettagli")
        MainController.CreaForm(mColl, , sender, Application.OpenForms(0))

    End Sub

    ''' <summary>
    ''' As in MostraUnitàImmobiliari, an empty condominium is added first; the editor receives the
    ''' sender and this form.
    ''' </summary>
    Public Sub MostraRegistrazioniRendiconto(ByVal sender As Object)
        Dim mRendiconto As New CRendiconto

        mRendiconto.Condomini.AggiungiNuovo(New CCondominio)

        mRendiconto.RichiamaModifica(sender, Me)
    End Sub


    ''' <summary>
    ''' Environment.Exit ends the whole process with the current exit code, including other threads
    ''' and forms still open. Any exception it raises is ignored.
    ''' </summary>
    Private Sub frmMain_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            Environment.Exit(Environment.ExitCode)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Order of steps: if an online send or sync is running, No (the default button) cancels
    ''' closing. Otherwise closing is logged when a settings path exists. When the installer has not
    ''' cancelled the run, the workstation is updated on the web, and without pending DB
    ''' transactions the optional confirmation and the automatic backup follow.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        If gOnlineInvioInCorso OrElse MainGecoonline.SincronizzazioneInCorso Then
            If MSMsgBox("E' in corso un'operazione di comunicazione con i siti condominiali: chiudendo ora il programma i dati sul sito potrebbero risultare incomoleti, si desidera" &
                        " chiudere ugualmente il programma?",, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                'ok
            Else
                e.Cancel = True
                Exit Sub
            End If
        End If

        Try
            If MainController.PathXMLIni IsNot Nothing Then
                MainController.ScriviLog(TipoLog.Notifica, "Chiusura programma", "")
            End If

            If MainInstaller.EsecuzioneApplicazioneAnnullata = False Then

                'se vengo chiamato dall'Installer (all'atto di installazione di una nuova versione) non devo accedere al DB.
                ' 'qundi non devo far gestire il backup automatico e non devo chiedere il nome del file al gestore del DB.

                MainGestoreServizi.GetLicenzaGeCo().GetPostazioneAttuale().AggiornaPostazioneSuWeb(False, False)

                Dim mBTemp As Boolean = False
                ' With transactions pending, both the close confirmation and the automatic backup
                ' are skipped.
                If MainController.DB_EsistonoTransazioniInSospeso Then
                    mBTemp = True
                End If

                If mBTemp = False Then
                    ' The confirmation appears only when this local interface parameter is true;
                    ' any answer but Yes keeps the program open.
                    If MainInstaller.GetParametroLocale("Interfaccia", "AvvisoChiusuraProgramma").ValoreBooleano Then
                        If MSMsgBox("Si conferma la chiusura del programma?",, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                            e.Cancel = True
                            Exit Sub
                        End If
                    End If

                    Try

                        EseguiIBackUpSeNecessario(Nothing)

                    Catch ex As Exception
                        ' A failed backup does not stop closing. It is logged and shown to the
                        ' user, and both database objects are closed on this path only.
                        MainController.ScriviLog(pTipoLog:=TipoLog.Errore, pDescrizione:="Backup automatico in chiusura non riuscito", pErrore:=ex.Message, pDumpErrore:=ex.StackTrace)
                        MSMsgBox("Il backup automatico non è stato eseguito: " & ex.Message,, MsgBoxStyle.Exclamation)
                        MainDB.Close()
                        MSDB.Close()
                    End Try
                End If


            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
