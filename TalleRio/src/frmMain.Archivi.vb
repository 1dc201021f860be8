' Routes the main form's menu and toolbar clicks to the program's archive, accounting, tax and
' maintenance windows. Most list windows are built the same way: a CPerCollection bound to MainDB
' is typed with CaricaElementi, sometimes narrowed with AggiungiFiltro and sort keys, and then
' handed to MainController.CreaForm along with the first entry of Application.OpenForms. The other
' windows open through a business object's RichiamaModifica or RichiamaModificaModale. Restore and
' service-pack updates first close notification and log windows with ChiudiFormSuperflui, then
' refuse to go on while more than one form is open. Backup runs a local copy before an optional
' online upload, and wiping the database takes two confirmations.
Imports System.IO
Imports System.Data.OleDb


Partial Public Class frmMain
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' DoBackup passes this menu item to MainController.DoBackup, and DoRestore passes
	''' mnuRipristinoDati to the backup manager's modal window.
	''' </summary>
	Friend WithEvents mnuBackupDati As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuRipristinoDati As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents lblGestoreServizi As System.Windows.Forms.ToolStripStatusLabel


	''' <summary>
	''' Sets the status-bar label from MainGestoreServizi.ServerTest: True shows the DEBUG text and
	''' False shows RELEASE. MostraOpzioniProgramma does not call this method.
	''' </summary>
	Public Sub AggiornaStatoLblGestoreServizi()
        If MainGestoreServizi.ServerTest Then
            lblGestoreServizi.Text = "Servizi versione ""DEBUG"""
        Else
            lblGestoreServizi.Text = "Servizi versione ""RELEASE"""
        End If
	End Sub

	''' <summary>
	''' Opens the meter-readings list, with its children loaded through a delegate.
	''' </summary>
	Private Sub MostraContatori()
        Dim lRiferimento As New CPerCollection(True, Nothing, MainDB)
        lRiferimento.CaricaElementi(GetType(CContatore_Lettura), "Elenco contatori", False, TipoCaricamentoFigli.Delegato)
        ' "FiltroInutile" (id = 0) is a placeholder: it does not enter the query, so the list shows every reading.
        lRiferimento.ListaCondizioni.AggiungiFiltro("", "id", " = ", "0", "", True, , , "FiltroInutile")
        ' The form returned by CreaForm is kept in a local variable that is never read, so nothing
        ' here holds on to the window.
        Dim lForm As Form = MainController.CreaForm(lRiferimento, Nothing, Me, Application.OpenForms.Item(0))
	End Sub

	''' <summary>
	''' The window starts on the previous fiscal year; for example, when today falls in year Y,
	''' AnnoFiscale is Y - 1.
	''' </summary>
	Public Sub MostraFatturePerDitta()
		Dim VLBro As New CFattureAC
		VLBro.AnnoFiscale = Today.Year - 1
		VLBro.RichiamaModifica(Me, Me)
	End Sub

	Private Sub MostraSchedeLavori()
        Dim lRiferimento As New CSchedeLavori
        lRiferimento.RichiamaModifica(Nothing)
	End Sub

	''' <summary>
	''' Empties the archive after two Yes/No prompts. DefaultButton2 makes No the default, so
	''' pressing Enter at either prompt leaves the data untouched.
	''' </summary>
	Public Sub RipulisciDB(Optional ByVal vAncheTabelleSistema As Boolean = False)
		Dim vStr As String
        ' VLBro is created but never used in this method.
        Dim VLBro As New CPerProcedureList
		If (vAncheTabelleSistema) Then
			vStr = "Attenzione: tutti i dati presenti in archivio verranno eliminati, si desidera procedere con l'operazione?"
		Else
			vStr = "Attenzione: i dati presenti in archivio (tranne le tabelle di sistema) verranno eliminati, si desidera procedere con l'operazione?"
		End If
		If (MSMsgBox(vStr, , MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes) Then
			vStr = "Si conferma di voler procedere con la pulizia dell'archivio?"
			If (MSMsgBox(vStr, , MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes) Then
				' The protected mode is the default. Only when vAncheTabelleSistema is True is it
				' switched to Completo, so a call with no argument keeps the system tables.
				Dim vEliminaDatiSistema As TipoSvuotamentoDB = TipoSvuotamentoDB.ProteggiDatiSistema
				If (vAncheTabelleSistema) Then
					vEliminaDatiSistema = TipoSvuotamentoDB.Completo
				End If
				MainDB.SvuotaDB(vEliminaDatiSistema)
			End If
		End If
	End Sub

	''' <summary>
	''' The residuals button is visible unless the local parameter
	''' Interfaccia/NascondiPulsanteResiduiBarraPrincipale is True, so a False value shows the
	''' button.
	''' </summary>
	Public Sub AggiornaStatoPulsantiOpzionali()
		Dim VLBro As CParametroSistema
		VLBro = MainInstaller.GetParametroLocale("Interfaccia", "NascondiPulsanteResiduiBarraPrincipale")
		cmdResidui.Visible = Not VLBro.ValoreBooleano
	End Sub

	''' <summary>
	''' ShowDialog blocks until the options window closes. The refresh calls that follow therefore
	''' see whatever the user just saved.
	''' </summary>
	Public Sub MostraOpzioniProgramma()
	Dim VLBro As New frmOpzioniProgramma

		VLBro.ShowDialog()
		VLBro.Close()

		' Each call updates one part of the main form from the options that may have changed; the
		' shared-folder path check runs last.
		Call AggiornaStatoGecoonline()
        Call AggiornaStatoServerTestGestori()
		Call AggiornaMnuStatoDebug()
		Call AggiornaStatoPulsantiOpzionali()

		CartellaCondivisa_CheckPercorso()

	End Sub

	Private Sub mnuCondomini_Click(sender As Object, e As System.EventArgs) Handles mnuCondomini.Click
		MostraCondomini()
	End Sub

	Private Sub tbrCondomini_Click(sender As Object, e As System.EventArgs) Handles tbrCondomini.Click
		MostraCondomini()
	End Sub

    Private Sub mnuBanche_Click(sender As System.Object, e As System.EventArgs) Handles mnuBanche.Click
        MostraBanche()
    End Sub

    Private Sub mnuAnagrafiche_Click(sender As Object, e As System.EventArgs) Handles mnuAnagrafiche.Click
        MostraAnagrafiche()
    End Sub

	Private Sub mnuUnitàImmobiliari_Click(sender As Object, e As System.EventArgs) Handles mnuUnitàImmobiliari.Click
		MostraUnitàImmobiliari()
	End Sub

    Private Sub mnuEsercizi_Click(sender As Object, e As System.EventArgs) Handles mnuEsercizi.Click
        MostraEsercizi()
    End Sub

    Private Sub mnuOperazioni_Click(sender As Object, e As System.EventArgs) Handles mnuOperazioni.Click
        ' The menu item and the toolbar button tbrRegistrazioniContabiliRendiconto both open the
        ' same statement-entries window and pass the sender along.
        MostraRegistrazioniRendiconto(sender)
    End Sub

    Private Sub mnuRate_Click(sender As Object, e As System.EventArgs) Handles mnuRate.Click
        MostraGruppiRate()
    End Sub
    Private Sub mnuTabelleMillesimali_Click(sender As Object, e As System.EventArgs) Handles mnuTabelleMillesimali.Click
        MostraTabelleMillesimali()
    End Sub

    Private Sub tbrSchedeLavori_Click(sender As Object, e As System.EventArgs) Handles tbrSchedeLavori.Click
        MostraSchedeLavori()
    End Sub

    Private Sub mnuAssemblee_Click(sender As Object, e As System.EventArgs) Handles mnuAssemblee.Click
        MostraAssemblee()
    End Sub

    Private Sub LetturaContatoriToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles LetturaContatoriToolStripMenuItem.Click
        MostraContatori()
    End Sub

    Private Sub SegnalazioniESchedeLavoriToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub cmdCatalogoTesti_Click(sender As Object, e As System.EventArgs) Handles cmdCatalogoTesti.Click
        MostraCatalogoTesti(sender)
    End Sub

    ''' <summary>
    ''' This toolbar button opens the same financial-years list as mnuEsercizi.
    ''' </summary>
    Private Sub ToolStripButton1_Click_2(sender As System.Object, e As System.EventArgs) Handles ToolStripButton1.Click
        MostraEsercizi()
    End Sub

    Private Sub cmdSituazioneMorosi_Click(sender As System.Object, e As System.EventArgs) Handles cmdSituazioneMorosi.Click
        MostraSituazioneMorosi()
    End Sub

    ''' <summary>
    ''' Opens the catalogue editor over every row, because LimitaRecordRisultati is False and no
    ''' result cap applies.
    ''' </summary>
    Private Sub cmdCatalogo_Click(sender As System.Object, e As System.EventArgs) Handles cmdCatalogo.Click
        Dim VRigaDiRip As CPerCollection
        VRigaDiRip = New CPerCollection(True, Me, MainDB)
        VRigaDiRip.LimitaRecordRisultati = False

        ' Users who are not developers get three Sotto_Dominio <> filters. These hide the rows
        ' that describe the catalogue's own domain and sub-domain types, while developers see
        ' every row.
        If MainController.LinkUtenteCorrente.IsDeveloper = False Then
            ' The compared values are written as SQL string literals already in single quotes.
            VRigaDiRip.ListaCondizioni.AggiungiFiltro("", "Sotto_Dominio", "<>", "'Tipi_Dominio'", "", False)
            VRigaDiRip.ListaCondizioni.AggiungiFiltro("", "Sotto_Dominio", "<>", "'Tipi_Sotto_Dominio'", "", False)
            VRigaDiRip.ListaCondizioni.AggiungiFiltro("", "Sotto_Dominio", "<>", "'Tipi_Sotto_Dominio_Testo'", "", False)
        End If

        VRigaDiRip.CaricaElementi(GetType(CCatalogo), "Dati di Catalogo", True)
        Dim VForm As Form = MainController.CreaForm(VRigaDiRip, Nothing, sender, Application.OpenForms.Item(0))

    End Sub

	''' <summary>
	''' After the backup, the online-backup label in the status strip is refreshed by passing True.
	''' </summary>
	Public Sub DoBackup(ByVal pNuovaVersione As Boolean)
		MainController.DoBackup(Nothing, pNuovaVersione, Me.mnuBackupDati)
		AggiornaStatusStrip_LblBackupOnline(True)
	End Sub

	''' <summary>
	''' With pNuovaVersione True, the restore goes through the backup manager's modal window.
	''' Otherwise it imports from a text file, and that path needs the main form to be the only open
	''' window.
	''' </summary>
	Public Sub DoRestore(ByVal pNuovaVersione As Boolean)
		' Notification and log windows are closed first so that they do not count against the
		' single-form check below.
		Call ChiudiFormSuperflui()
		If (pNuovaVersione) Then
			MainController.GetGestoreBackup.RichiamaModificaModale(Me, Me.mnuRipristinoDati)
		Else
			' A count of 1 means only one form, the main one, is still open after
			' ChiudiFormSuperflui.
			If (Application.OpenForms.Count = 1) Then
				If (MainDB.RestoreDBDaFileDiTesto("", False, True)) Then
					' A successful text import marks the run as cancelled and closes the main
					' form, so the program does not keep working on the data it had loaded before
					' the import.
					MainInstaller.EsecuzioneApplicazioneAnnullata = True
					Me.Close()
				End If
			Else
				MSMsgBox("Prima di poter proseguire con l'importazione dei dati è necessario che tutte le schermate del programma siano chiuse", , MsgBoxStyle.Exclamation)
			End If
		End If
	End Sub

	''' <summary>
	''' Runs the local backup and then the online one, each only when the manager says it is due.
	''' Returns False as soon as a step fails, and True when nothing was due.
	''' </summary>
	Public Function EseguiIBackUpSeNecessario(ByVal pGestore As CGestoreBackup) As Boolean
		Dim mRis As Boolean = True
		Dim vGestore As CGestoreBackup
		' When a manager is passed in, it is used as is. Otherwise the shared one from
		' MainController is taken and flagged as a backup operation.
		If (Assigned(pGestore)) Then
			vGestore = pGestore
		Else
			vGestore = MainController.GetGestoreBackup
			vGestore.OperazioneBackUp = True
		End If
		vGestore.ParametroBackup_Verboso = True
		If (vGestore.IsBackUpDaEseguire(CGestoreBackup.eTipoBackup.eTB_Locale)) Then
			mRis = vGestore.DoBackupLocale(CGestoreBackup.eTipoFileBackupPostgres.eTFB_Compresso, True, True)
		End If
		' The online upload is tried only when the local step succeeded or was not due, because
		' mRis starts as True.
		If (mRis) Then
			Dim vParametroNessunaConferma As CParametroSistema = MainInstaller.GetParametroLocale("Backup", "NessunaConfermaOnline")
			' The third argument is the negation of the local parameter
			' Backup/NessunaConfermaOnline.
			If (vGestore.IsBackUpDaEseguire(CGestoreBackup.eTipoBackup.eTB_Online, False, Not vParametroNessunaConferma.ValoreBooleano)) Then
				Dim mPercorsoFileBackupLocale As String = ""
				If (vGestore.PercorsoFileBackup <> "") Then
					' The local archive is expected next to the backup path with a .zip extension;
					' for example, a PercorsoFileBackup of X gives X.zip. If that file does not
					' exist, an empty path is passed, so the upload does not reuse it.
					mPercorsoFileBackupLocale = vGestore.PercorsoFileBackup & ".zip"
					If (Not My.Computer.FileSystem.FileExists(mPercorsoFileBackupLocale)) Then
						mPercorsoFileBackupLocale = ""
					End If
				End If
				mRis = vGestore.DoBackupOnline(CGestoreBackup.eTipoFileBackupPostgres.eTFB_Compresso, mPercorsoFileBackupLocale, True)
			End If
		End If
		Return mRis
	End Function

    ''' <summary>
    ''' Lists the print templates whose Editor_Testo is 'N', filtered by AssegnaFiltroModelliModuli
    ''' and sorted by Nome_Modello. ModelliDiToolStripMenuItem_Click is the counterpart for 'S'.
    ''' </summary>
    Private Sub ModelliStampaToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ModelliStampaToolStripMenuItem.Click
		Dim lRiferimento As New CPerCollection(True, Nothing, MainDB)
        lRiferimento.CaricaElementi(GetType(CModelloStampa), "Modelli Stampa", False, TipoCaricamentoFigli.Delegato)
        lRiferimento.ListaCondizioni.AggiungiFiltro("", "Editor_Testo", " = ", "'N'", "", True, , , "EditorTesto")
		AssegnaFiltroModelliModuli(lRiferimento)
		lRiferimento.ListaOrdinamenti.Add("Nome_Modello")
        ' Carica is called only after every filter and sort key has been added.
        lRiferimento.Carica()
        Dim lForm As Form = MainController.CreaForm(lRiferimento, Nothing, sender, Application.OpenForms.Item(0))
    End Sub

	''' <summary>
	''' The F24 list allows selecting several rows at once.
	''' </summary>
	Public Sub MostraF24()
		Dim VRigaDiRip As CPerCollection
		VRigaDiRip = New CPerCollection(True, Nothing, MainDB)
		VRigaDiRip.MultiSelezione = True
        VRigaDiRip.CaricaElementi(GetType(CF24), "Elenco F24", False, TipoCaricamentoFigli.Delegato)

		Dim vForm As Form = MainController.CreaForm(VRigaDiRip, Nothing, Nothing, Application.OpenForms.Item(0))
	End Sub

    Private Sub cmdFattureStudio_Click(sender As System.Object, e As System.EventArgs) Handles cmdFattureStudio.Click
		MostraFattureStudio()
    End Sub

	''' <summary>
	''' Opens only for users granted Visione_Fatture_Studio; anyone else gets no window and no
	''' message here.
	''' </summary>
	Public Sub MostraFattureStudio()
		If (Utente_IsAbilitato(eDirittiUtente.Visione_Fatture_Studio)) Then
			Dim lfatture As New CFattureStudio
			' The start date is the string 01/01/ followed by the current year, which points the
			' list at the first day of this year.
			lfatture.DataInizio = "01/01/" & Today.Year
			' The issuer is filled in only when it can be chosen without asking: the studio's
			' single administrator when there is exactly one, otherwise the default fiscal
			' representative if one is set, otherwise it is left empty.
			If (MainInstaller.AnagraficaStudio.Amministratori.Count = 1) Then
				lfatture.LinkEmesseDa = MainInstaller.AnagraficaStudio.Amministratori.Item(0)
			ElseIf (AssignedAndSet(gRappresentanteFiscaleDefault)) Then
				lfatture.LinkEmesseDa = gRappresentanteFiscaleDefault
			End If
			lfatture.RichiamaModifica()
		End If
	End Sub

	''' <summary>
	''' Users who are not admins get an error box and Cancel back, so callers treat them like a user
	''' who declined. Admins get the Yes/No answer.
	''' </summary>
	Private Function MsgBoxAggiornaStrutturaDB() As MsgBoxResult
		Dim mRis As MsgBoxResult = MsgBoxResult.Cancel
		If (Not MainController.LinkUtenteCorrente.IsAdmin) Then
			MSMsgBox("L'utente corrente non ha il diritto di effettuare l'aggiornamento della struttura dell'archivio", Me, MsgBoxStyle.Critical)
		Else
			mRis = MSMsgBox("Si desidera effettuare l'aggiornamento della struttura dell'archivio?", Me, MsgBoxStyle.Question Or MsgBoxStyle.YesNo)
		End If
		Return mRis
	End Function


	Private Sub mnuRitenuteDaContabilizzare_Click(sender As Object, e As System.EventArgs) Handles mnuRitenuteDaContabilizzare.Click
		MostraRitenuteDaContabilizzare()
	End Sub

	Public Sub MostraRitenuteDaContabilizzare()
        Dim lRiferimento As New CPerCollection(True, Nothing, MainDB)
        ' An empty title is passed for the withholdings-to-book list.
        lRiferimento.CaricaElementi(GetType(CRitenutaDaContabilizzare), "", False, TipoCaricamentoFigli.Delegato)
        Dim lForm As Form = MainController.CreaForm(lRiferimento, Nothing, Nothing, Application.OpenForms.Item(0))
	End Sub

	Private Sub mnuRitenuteDaVersare_Click(sender As Object, e As System.EventArgs) Handles mnuRitenuteDaVersare.Click
		MostraRitenuteDaVersare()
	End Sub

	Private Sub mnuListaF24_Click(sender As Object, e As System.EventArgs) Handles mnuListaF24.Click
		MostraF24()
	End Sub

	''' <summary>
	''' Whether to use a minimum amount threshold is read from the saved state of the
	''' chkUtilizzaSogliaMinima checkbox in frmRitenuteDaVersare. If that parameter is missing or
	''' unset, the object's own default is kept.
	''' </summary>
	Public Sub MostraRitenuteDaVersare()
		Dim vParUsaImportoSoglia As CParametroSistema = GetParametroProgramma(GetType(frmRitenuteDaVersare).Name, "chkUtilizzaSogliaMinima", True)
		Dim vRitenuteDaVersare As New CRitenuteDaVersare
		If (AssignedAndSet(vParUsaImportoSoglia)) Then
			vRitenuteDaVersare.UsaImportoSoglia = vParUsaImportoSoglia.ValoreBooleano
		End If
		vRitenuteDaVersare.RichiamaModifica(, Me)
	End Sub

	''' <summary>
	''' Lists the print templates whose Editor_Testo is 'S', narrowed by AssegnaFiltroModelliTesto
	''' and sorted by catalogue description and then by template name.
	''' </summary>
	Private Sub ModelliDiToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ModelliDiToolStripMenuItem.Click
        Dim lRiferimento As New CPerCollection(True, Nothing, MainDB)
        lRiferimento.CaricaElementi(GetType(CModelloStampa), "Modelli Stampa", False, TipoCaricamentoFigli.Delegato)
        lRiferimento.ListaCondizioni.AggiungiFiltro("", "Editor_Testo", " = ", "'S'", "", True, , , "EditorTesto")
        AssegnaFiltroModelliTesto(lRiferimento)
        lRiferimento.ListaOrdinamenti.Add("catalogo.descrizione")
        lRiferimento.ListaOrdinamenti.Add("ModelloModuli.nome_modello")
        lRiferimento.Carica()
        Dim lForm As Form = MainController.CreaForm(lRiferimento, Nothing, sender, Application.OpenForms.Item(0))
    End Sub

	Public Sub MostraIncassoRateBarcode()
		Dim vIncRateBarcode As New CIncassoRateBarcode
		vIncRateBarcode.RichiamaModifica()
	End Sub

	Private Sub mnuIncassoRateBarcode_Click(sender As Object, e As System.EventArgs) Handles mnuIncassoRateBarcode.Click
		MostraIncassoRateBarcode()
	End Sub

	Private Sub mnuMAV_Click(sender As Object, e As System.EventArgs) Handles mnuMAV.Click
		MostraMAV()
	End Sub
	''' <summary>
	''' The payment-slip list and the cash/bank summary below load their types with no title or
	''' loading options, and apply no filter.
	''' </summary>
	Private Sub MostraMAV()
        Dim vRiferimento As New CPerCollection(True, Nothing, MainDB)
		vRiferimento.CaricaElementi(GetType(CMAV_Testa))
		Dim vForm As Form = MainController.CreaForm(vRiferimento, Nothing, Nothing, Application.OpenForms.Item(0))
	End Sub


	Private Sub mnuRiepilogoIstitutiFondi_Click(sender As Object, e As System.EventArgs) Handles mnuRiepilogoIstitutiFondi.Click
		MostraRiepilogoIstitutiFondi()
	End Sub

	Private Sub MostraRiepilogoIstitutiFondi()
        Dim vRiferimento As New CPerCollection(True, Nothing, MainDB)
		vRiferimento.CaricaElementi(GetType(CEstrattoContoCassaBanca))
		Dim vForm As Form = MainController.CreaForm(vRiferimento, Nothing, Nothing, Application.OpenForms.Item(0))
	End Sub

	Private Sub tbrRegistrazioniContabiliRendiconto_Click(sender As Object, e As System.EventArgs) Handles tbrRegistrazioniContabiliRendiconto.Click
		MostraRegistrazioniRendiconto(sender)
	End Sub

	''' <summary>
	''' Lists the payment entries that belong to accounting entries of the catalogue type whose
	''' Valore is MOV. It expects at least one such entry in the TipiRegistrazione collection, since
	''' it takes element 0.
	''' </summary>
	Public Sub MostraRegistrazioniMovimenti(ByVal sender As Object)
        Dim lTipoMovimento As CCatalogo = DirectCast(MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", "MOV")(0), CCatalogo)
		Dim vSqlNumero As String

		' Builds a subquery of entry Ids for that type. If the type's Id were 7, the filter below
		' would read Id_Registrazione_Contabile IN (Select RegistrazioniContabili.Id From
		' RegistrazioniContabili Where (RegistrazioniContabili.Id_Tipo = 7)).
		vSqlNumero = "Select RegistrazioniContabili.Id"
		vSqlNumero = vSqlNumero & " From RegistrazioniContabili"
		vSqlNumero = vSqlNumero & " Where (RegistrazioniContabili.Id_Tipo = " & lTipoMovimento.Id & ")"

		Dim vRigaDiRip As New CPerCollection(True, Me, MainDB)
		' The result cap is turned off so that every matching payment is shown.
		vRigaDiRip.LimitaRecordRisultati = False
		vRigaDiRip.CaricaElementi(GetType(CRegistrazioneContabile_Pagamento))
		vRigaDiRip.ListaCondizioni.AggiungiFiltro("", "Id_Registrazione_Contabile", " IN ", "(" & vSqlNumero & ")", "", True, , , "FiltroIdRegistrazioneContabile")
		Dim VForm As Form = MainController.CreaForm(vRigaDiRip, Nothing, sender, Application.OpenForms.Item(0))
	End Sub

	''' <summary>
	''' The sender is accepted to match the other Mostra methods but is not used.
	''' </summary>
	Public Sub MostraRegistrazioniIncassi(ByVal sender As Object)
		Dim vIncassi As New CRegistrazioniIncassi
		vIncassi.RichiamaModifica()
	End Sub

	Private Sub tbrRegistrazioniContabiliIncassi_Click(sender As Object, e As System.EventArgs) Handles tbrRegistrazioniContabiliIncassi.Click
		MostraRegistrazioniIncassi(sender)
	End Sub

	Public Sub MostraPatrimoniale()
		Dim VBox As New CPatrimoniale
		VBox.RichiamaModifica(Me)
	End Sub

	Public Sub MostraResidui()
		Dim VBox As New CResidui
		' Withholdings are hidden for studios flagged as Fentatix or as a CAF archive.
		If (MainInstaller.AnagraficaStudio.IsFentatix Or MainInstaller.AnagraficaStudio.IsArchivioCAF) Then
			VBox.MostraRitenute = False
		End If
		VBox.RichiamaModifica(Me, Me)
	End Sub

	''' <summary>
	''' The personal statement opens with payments grouped and the end date set to today.
	''' </summary>
	Public Sub MostraSituazionePersonale()
		Dim VBox As New CSituazionePersonale
		VBox.RaggruppaVersamenti = True
		VBox.DataFine = Date.Today

		VBox.RichiamaModifica(Me, Me)
	End Sub

	Private Sub mnuSituazionePersonale_Click(sender As Object, e As System.EventArgs) Handles mnuSituazionePersonale.Click
		MostraSituazionePersonale()
	End Sub

	Private Sub MovimentiFondiToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles MovimentiFondiToolStripMenuItem.Click
		MostraRegistrazioniMovimenti(sender)
	End Sub

    Private Sub mnuPatrimoniale_Click(sender As Object, e As System.EventArgs) Handles mnuPatrimoniale.Click
        MostraPatrimoniale()
    End Sub

    Private Sub mnuResidui_Click(sender As Object, e As System.EventArgs) Handles mnuResidui.Click
        MostraResidui()
    End Sub

    Private Sub FattureDiStudioToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles FattureDiStudioToolStripMenuItem.Click
		MostraFattureStudio()
    End Sub

    Private Sub RegoleDiRipartizioneToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RegoleDiRipartizioneToolStripMenuItem.Click
		MostraRegoleDiRipartizione()
    End Sub

	''' <summary>
	''' The legacy personal-statement window opens on a personal statement of the preventivo kind.
	''' </summary>
	Private Sub EstrattiContoToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles EstrattiContoToolStripMenuItem.Click
		Dim lEstratto As New CEstrattoConto(eAmbitoEstrattoConto.eAEC_Preventivo, eTipoEstrattoConto.eTEC_Personale)
		Dim VBox As New frmSituazionePersonale_old
		VBox.Mostra(lEstratto)
	End Sub

    Private Sub IncassiToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles IncassiToolStripMenuItem.Click
		MostraRegistrazioniIncassi(sender)
    End Sub

    Private Sub PianoDeiContiToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles PianoDeiContiToolStripMenuItem.Click
		MostraPianoDeiConti(sender)
    End Sub


	Private Sub mnuCircolariPostali_Click(sender As Object, e As System.EventArgs) Handles mnuCircolariPostali.Click
		Dim vCircolari As New frmStampeCircolari
		vCircolari.Mostra()
	End Sub

    Private Sub mnuRiepilogoFondi_Click(sender As Object, e As System.EventArgs) Handles mnuRiepilogoFondi.Click
		MostraRegistrazioniFondi(sender)
    End Sub

	Public Sub MostraRegistrazioniFondi(ByVal sender As Object)
		Dim registrazioniFondi As New CRegistrazioniFondi
		registrazioniFondi.RichiamaModifica(sender, Me)
	End Sub

	''' <summary>
	''' Applies the same rule as the text restore: after the notification and log windows are
	''' closed, the update window opens modally only if the main form is the only one left.
	''' </summary>
	Public Sub MostraServicePack(ByVal pServicePack As CServicePack)
		Call ChiudiFormSuperflui()
		If (My.Application.OpenForms.Count > 1) Then
			MSMsgBox("Per poter utilizzare le funzioni di aggiornamento del software è necessario che tutte le schermate del programma siano chiuse", , MsgBoxStyle.Exclamation)
		Else
			pServicePack.RichiamaModificaModale(Me, Me)
		End If
	End Sub

    Private Sub mnuProdotto_Esci_Click(sender As System.Object, e As System.EventArgs) Handles mnuProdotto_Esci.Click
        Close()
    End Sub

    ''' <summary>
    ''' Builds the online-portal address from the studio's customer code. When an online
    ''' administrator can be found, its credentials are appended to the address before it is opened
    ''' in the default browser.
    ''' </summary>
    Private Sub mnuProdotto_Online_Click(sender As System.Object, e As System.EventArgs) Handles mnuProdotto_Online.Click
		Dim vURL As String = MainInstaller.Applicazione_GetURLGestioneOnline(False)
		vURL &= "/index.php?cod=" & MainInstaller.AnagraficaStudio.CodiceCliente
		Dim vAmministratori As New CPerCollection(True, Me, MainDB)
        vAmministratori.CaricaElementi(GetType(CAmministratore), "Elenco amministratori")
        ' The first filter ties each administrator to its personal record, and the second keeps
        ' only records flagged Amministratore_Online = 'S'.
        vAmministratori.ListaCondizioni.AggiungiFiltro("Anagrafica", "Id", " = ", "anagraficaamministratori.id_anagrafica")
        vAmministratori.ListaCondizioni.AggiungiFiltro("Anagrafica", "Amministratore_Online", " = ", MainDB.SqlString("S"))
        vAmministratori.Carica()
        vAmministratori.StatoDiRicerca = True
        Dim vAmministratore As CAmministratore
        ' A single match is used directly. With zero or several matches, CreaForm is called so the
        ' user can pick one. If nothing comes back, the address is opened without credentials.
        If (vAmministratori.Count = 1) Then
            vAmministratore = DirectCast(vAmministratori.Item(0), CAmministratore)
        Else
			vAmministratore = MainController.CreaForm(vAmministratori, Nothing, Nothing, Application.OpenForms.Item(0), , Me, , True, True, False)
        End If
        If (Assigned(vAmministratore)) Then
            ' Uri.EscapeDataString percent-encodes the user name and password, so characters such
            ' as & or = cannot break the query string.
            vURL &= "&username=" & Uri.EscapeDataString(vAmministratore.LinkAnagrafica.UtenteOnline) & "&password=" & Uri.EscapeDataString(vAmministratore.LinkAnagrafica.PasswordOnline)
        End If
        Dim proc As Process = Process.Start(vURL)
    End Sub

    Private Sub mnuProdotto_www_Click(sender As System.Object, e As System.EventArgs) Handles mnuProdotto_www.Click
		Dim proc As Process = Process.Start(gConfigurazioneVersione.File.URL_SitoProdotto)
    End Sub

    Private Sub cmdImporta_Click(sender As System.Object, e As System.EventArgs)


    End Sub

    Private Sub cmdAgenda_Click(sender As System.Object, e As System.EventArgs) Handles cmdAgenda.Click
		MostraAgenda()
    End Sub

	''' <summary>
	''' The agenda opens at today's date with no time part.
	''' </summary>
	Public Sub MostraAgenda()
		Dim VBro As New CMSAgenda
		VBro.DataInizio = Date.Today.Date
		VBro.RichiamaModifica(Me)
	End Sub

	Private Sub mnuRipartizioniGeneriche_Click(sender As Object, e As System.EventArgs) Handles mnuRipartizioniGeneriche.Click
		Dim ripartizioni As New CRipartizioniGeneriche
		ripartizioni.RichiamaModifica()
	End Sub

	Private Sub mnuInformativaPrivacy_Click(sender As Object, e As System.EventArgs) Handles mnuInformativaPrivacy.Click
		Dim vFinestraPrivacy As New frmPrivacyOnline
		vFinestraPrivacy.Show()
	End Sub

	Private Sub cmdSinteg_Click(sender As Object, e As System.EventArgs) Handles cmdSinteg.Click
		Dim vSinteg As New CSinteg
		vSinteg.RichiamaModificaModale(Me, sender)
	End Sub

	Private Sub mnuPagamentiFuoriEsercizio_Click(sender As Object, e As System.EventArgs) Handles mnuPagamentiFuoriEsercizio.Click
		Dim vControlloePagamentiFuoriEsercizio As New CPagamentiFuoriEsercizio
		vControlloePagamentiFuoriEsercizio.RichiamaModifica(Me, Me)
	End Sub

	''' <summary>
	''' Closes every notification and log-thread window. The loop walks the indices from last to
	''' first because closing a form removes it from Application.OpenForms; with three open forms it
	''' visits 2, 1 and 0. A forward loop would skip the form that slides down into a freed index.
	''' </summary>
	Public Sub ChiudiFormSuperflui()
		Dim vForm As Form
		For vIndice As Integer = Application.OpenForms.Count - 1 To 0 Step -1
			vForm = Application.OpenForms.Item(vIndice)
			If (TypeOf (vForm) Is frmNotifiche) Then
				vForm.Close()
			ElseIf (TypeOf (vForm) Is frmLogThread) Then
				vForm.Close()
			End If
		Next
	End Sub

	''' <summary>
	''' Loads the service-pack record and reads the published version before showing the update
	''' window. That window is still subject to the single-open-form rule in MostraServicePack.
	''' </summary>
	Private Sub mnuVerificaAggiornamenti_Click(sender As Object, e As System.EventArgs) Handles mnuVerificaAggiornamenti.Click
		Dim vServicePack As New CServicePack
		vServicePack.Carica(TipoCaricamentoFigli.Delegato, Nothing, Nothing)
		' The check the menu item names: the newest version on the update site, shown by the window.
		vServicePack.LeggiVersioneSuSito(True)
		MostraServicePack(vServicePack)
	End Sub

	Private Sub mnuQuadroAC_Click(sender As Object, e As System.EventArgs) Handles mnuQuadroAC.Click
		MostraFatturePerDitta()
	End Sub

	Private Sub mnuRitenuteVersate_Click(sender As Object, e As System.EventArgs) Handles mnuRitenuteVersate.Click
		' Opens withholdings paid for the previous fiscal year, with one new CCondominio added to
		' its Condomini collection before the window appears.
		Dim vRitenuteVersate As New CRitenutePagate
		vRitenuteVersate.AnnoFiscale = Today.Year - 1
		vRitenuteVersate.Condomini.AggiungiNuovo(New CCondominio)
		vRitenuteVersate.RichiamaModifica(Me)
	End Sub


End Class
